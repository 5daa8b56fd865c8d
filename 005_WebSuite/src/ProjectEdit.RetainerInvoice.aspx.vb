' Handles the project edit page's retainer invoice printing and numbering, report links,
' navigation to tasks, attachments and client contacts, account change propagation, and phase
' custom field updates. Each retainer invoice handler counts child phases to build a report
' selection formula on the current project ID in lblID. It may also record a RetainerHistory row
' through fp_saveRetainerHistory, which takes its number from fp_getRetainerInvNum. The first
' handler saves before printing so it can filter on the new number; the other two print first and
' save afterwards. Shared state is the Session connection "cnGlobal", Session("ReportsPath"), and
' ViewState entries for the last retainer number and the previously saved account and class IDs.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Project_ProjectEdit
    Inherits BasePage


    ''' <summary>
    ''' Prints the standard retainer invoice template; when the hidden confirm flag is "True" it
    ''' first records a new RetainerHistory row, then limits the report to that row's invoice
    ''' number.
    ''' </summary>
    Protected Sub lnkRetainerInvoice1_Click(sender As Object, e As EventArgs) Handles lnkRetainerInvoice1.Click
        Dim fileName, selFormula As String, intCondNum As Short
        Dim strFormulaFields(), strFormulaValues() As String
        Dim strRetainerInvoiceNumber As String = ""

        ' The save comes before the formula is built; if it fails it returns "", and the report
        ' falls back to the project-only filter below.
        If hiddenconfirmRetainerInvoice.Value = "True" Then
            strRetainerInvoiceNumber = fp_saveRetainerHistory(lblID.Text.Trim(), txtClientAjax.Text.Trim())
        End If
        ReDim strFormulaFields(0)
        ReDim strFormulaValues(0)

        intCondNum = 0
        Dim strTransactionID As String = ""
        fileName = ""
        Try
            ' A non-zero count of rows whose ParentProjectID is this project marks it as a parent
            ' with phases; Integer.Parse throws on a non-numeric scalar, which skips printing
            ' through the Catch.
            Dim SQL As String = "SELECT COUNT(*) FROM PROJECT WHERE Project.ParentProjectID='" & Replace(lblID.Text, "'", "''") & "'"
            Dim isProjectWithPhases As Integer = Integer.Parse(gf_ExecuteQueryScalar(SQL, Session("cnGlobal")))

            If isProjectWithPhases > 0 Then
                ' Equal lower and upper bounds make the range an equality test, e.g. lblID "P-100"
                ' selects rows whose ParentProjectID is 'P-100', so every phase under the parent
                ' is printed; quotes in the ID are doubled.
                selFormula = "({Project.ParentProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ParentProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            Else
                selFormula = "({Project.ProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            End If

            If strRetainerInvoiceNumber <> "" Then
                ' Narrows the report to the single invoice just written by fp_saveRetainerHistory.
                selFormula &= " AND {RetainerHistory.TransactionInvNum}='" & Replace(strRetainerInvoiceNumber, "'", "''") & "'"
            End If

            ' The path is the session reports folder plus a fixed template name; the formula
            ' arrays are one empty element each, passed with a condition count of 0.
            fileName = (Session("ReportsPath") & "\Payment\Retainer Invoice.rpt")
            gp_PrintReportNET("PV", fileName, selFormula, intCondNum, strFormulaFields, strFormulaValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Same project filter as the first handler but with the memo template; printing happens before
    ''' any history row exists, so the formula carries no invoice-number filter.
    ''' </summary>
    Protected Sub lnkRetainerInvoice2_Click(sender As Object, e As EventArgs) Handles lnkRetainerInvoice2.Click
        Dim fileName, selFormula As String, intCondNum As Short
        Dim strFormulaFields(0), strFormulaValues(0) As String
        intCondNum = 0
        Dim strTransactionID As String = ""
        fileName = ""
        Try
            Dim SQL As String = "SELECT COUNT(*) FROM PROJECT WHERE Project.ParentProjectID='" & Replace(lblID.Text, "'", "''") & "'"
            Dim isProjectWithPhases As Integer = Integer.Parse(gf_ExecuteQueryScalar(SQL, Session("cnGlobal")))

            If isProjectWithPhases > 0 Then
                selFormula = "({Project.ParentProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ParentProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            Else
                selFormula = "({Project.ProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            End If

            fileName = (Session("ReportsPath") & "\Payment\Retainer Invoice with memo.rpt")
            gp_PrintReportNET("PV", fileName, selFormula, intCondNum, strFormulaFields, strFormulaValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Catch ex As Exception

        End Try
        ' Sits outside the Try, so the history row is saved even when the count query or printing
        ' threw; the returned invoice number is discarded.
        If hiddenconfirmRetainerInvoice.Value = "True" Then
            fp_saveRetainerHistory(lblID.Text.Trim(), txtClientAjax.Text.Trim())
        End If

    End Sub
    ''' <summary>
    ''' Same flow as the memo handler, using the Template-2 report file.
    ''' </summary>
    Protected Sub lnkRetainerInvoice3_Click(sender As Object, e As EventArgs) Handles lnkRetainerInvoice3.Click
        Dim fileName, selFormula As String
        ' lngRecCount fills the same argument position as intCondNum in the other two handlers and
        ' likewise starts at 0.
        Dim lngRecCount As Short
        Dim strFormulaFields(0), strFormulaValues(0) As String
        lngRecCount = 0
        Dim strTransactionID As String = ""
        fileName = ""
        Try
            Dim SQL As String = "SELECT COUNT(*) FROM PROJECT WHERE Project.ParentProjectID='" & Replace(lblID.Text, "'", "''") & "'"
            Dim isProjectWithPhases As Integer = Integer.Parse(gf_ExecuteQueryScalar(SQL, Session("cnGlobal")))

            If isProjectWithPhases > 0 Then
                selFormula = "({Project.ParentProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ParentProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            Else
                selFormula = "({Project.ProjectID} >= '" & Replace(lblID.Text, "'", "''") & "' AND {Project.ProjectID} <= '" & Replace(lblID.Text, "'", "''") & "')"
            End If

            fileName = (Session("ReportsPath") & "\Payment\Retainer Invoice (Template-2).rpt")
            gp_PrintReportNET("PV", fileName, selFormula, lngRecCount, strFormulaFields, strFormulaValues, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        Catch ex As Exception

        End Try
        If hiddenconfirmRetainerInvoice.Value = "True" Then
            fp_saveRetainerHistory(lblID.Text.Trim(), txtClientAjax.Text.Trim())
        End If

    End Sub


    ''' <summary>
    ''' Produces the next unused retainer invoice number. It reads the stored counter (1000 when
    ''' blank), strips braces, adds one, wraps it in the prefix and suffix settings, and keeps
    ''' adding one until no RetainerHistory row has that TransactionInvNum. Example: counter
    ''' "{1005}", prefix "R-", empty suffix gives "R-1006"; if that exists, "R-1007" is tried.
    ''' </summary>
    Private Function fp_getRetainerInvNum(Optional ls_UpdateInvNum As Boolean = True) As String

        Dim strRetainerNumberSuffix As String = ""
        Dim strRetainerNumberPrefix As String = ""
        Dim ls_RetainerInvNumber As String = ""
        Dim strReadCmdSQL As String
        Dim varTranNumAvailable As Object
        Dim strTempRetainerInvoiceNumber As String

        ls_RetainerInvNumber = gf_GetSettings(Session("cnGlobal"), "RETAINER_INV_NUMBER", "", False, "", False)
        If ls_RetainerInvNumber.Trim() = "" Then
            ' Assigning the integer to the String gives "1000", so the first number issued with an
            ' empty setting is 1001.
            ls_RetainerInvNumber = 1000
        End If
        strRetainerNumberPrefix = gf_GetSettings(Session("cnGlobal"), "RETAINER_INV_NUMBER_PREFIX", "", False, "", False)
        strRetainerNumberSuffix = gf_GetSettings(Session("cnGlobal"), "RETAINER_INV_NUMBER_SUFIX", "", False, "", False)
        ls_RetainerInvNumber = ls_RetainerInvNumber.Replace("{", "").Replace("}", "")
        ' CInt throws if the setting is not numeric once braces are removed;
        ' fp_saveRetainerHistory calls this before its Try, so that exception reaches the click
        ' handler.
        ls_RetainerInvNumber = CInt(ls_RetainerInvNumber) + 1
        ' ViewState keeps only the numeric part, refreshed on every retry so it always matches the
        ' returned number.
        ViewState("ls_RetainerNumber") = ls_RetainerInvNumber

        strTempRetainerInvoiceNumber = strRetainerNumberPrefix & ls_RetainerInvNumber & strRetainerNumberSuffix

        Do
            strReadCmdSQL = "SELECT COUNT(TransactionInvNum) FROM RetainerHistory WHERE TransactionInvNum='" & Replace(strTempRetainerInvoiceNumber, "'", "''") & "';"
            varTranNumAvailable = gf_ExecuteQueryScalar(strReadCmdSQL, Session("cnGlobal"))
            ' An empty or "0" count means the candidate is unused; the loop has no upper bound and
            ' ends only on such a result.
            If varTranNumAvailable.ToString() = "" Or varTranNumAvailable.ToString() = "0" Then
                Exit Do
            Else
                ls_RetainerInvNumber = CInt(ls_RetainerInvNumber) + 1
                ViewState("ls_RetainerNumber") = ls_RetainerInvNumber
                strTempRetainerInvoiceNumber = strRetainerNumberPrefix & ls_RetainerInvNumber & strRetainerNumberSuffix
            End If
        Loop

        ' Stores the numeric part actually returned, so the next call starts one above it rather
        ' than above the original setting.
        If ls_UpdateInvNum Then
            gf_WriteSettings(Session("cnGlobal"), "RETAINER_INV_NUMBER", ls_RetainerInvNumber, False, "", False)
        End If
        Return strTempRetainerInvoiceNumber

    End Function


    ''' <summary>
    ''' Writes one RetainerHistory row for the project and client with a blank memo, the amount from
    ''' mskRetainerAmt, a freshly generated invoice number, a new GUID TransactionID and the current
    ''' UTC time in all three date columns. Returns the invoice number, or "" after logging when the
    ''' insert fails; the counter has already advanced by then, so a failed insert still uses up a
    ''' number.
    ''' </summary>
    Private Function fp_saveRetainerHistory(ByVal pProjectID As String, ByVal pClientID As String) As String
        Dim strSQL As String = ""
        Dim strTempRetainerInvoiceNumber As String = ""

        strTempRetainerInvoiceNumber = fp_getRetainerInvNum(True)
        Try
            strSQL = "INSERT INTO RetainerHistory (ProjectID, ClientID, "
            strSQL = strSQL & "TransactionMemo, TransactionInvBillAmt, TransactionInvNum, "
            strSQL = strSQL & "TransactionID, TransactionDate, InvoiceDate, LastUpdated"
            strSQL = strSQL & " ) VALUES ("
            strSQL = strSQL & "'" & Replace(pProjectID, "'", "''") & "', "
            strSQL = strSQL & "'" & Replace(pClientID, "'", "''") & "', "
            strSQL = strSQL & "'', "
            ' The amount is inserted unquoted as a numeric literal, after passing through
            ' gf_ConvertNumToUSDecimal.
            strSQL = strSQL & "" & gf_ConvertNumToUSDecimal(mskRetainerAmt.Text) & ", "
            strSQL = strSQL & "'" & Replace(strTempRetainerInvoiceNumber, "'", "''") & "', "

            ' JET takes the Access-style {guid {...}} literal and #-delimited dates; other
            ' providers get quoted strings. LastUpdated differs from the two date columns only in
            ' the True second argument to MakeUSDATE.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strSQL = strSQL & " {guid {" & System.Guid.NewGuid.ToString() & "}}, "
                strSQL = strSQL & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "#,"
                strSQL = strSQL & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "#,"
                strSQL = strSQL & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#)"
            Else
                strSQL = strSQL & " '{" & System.Guid.NewGuid.ToString() & "}', "
                strSQL = strSQL & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "',"
                strSQL = strSQL & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), False) & "',"
                strSQL = strSQL & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "')"
            End If

            gf_ExecuteQuery(Session("cnGlobal"), strSQL)
            Return strTempRetainerInvoiceNumber
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function


    Protected Sub lnkViewTasks_Click(sender As Object, e As EventArgs) Handles lnkViewTasks.Click
        fp_RedirecttoToDo()
    End Sub

    Private Sub fp_RedirecttoToDo()
        If gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, 0) Then
            Response.Redirect("../ToDo/Tasks.aspx?ProjectID=" & Uri.EscapeDataString(Session("ProjectID") & "") & "&pParticularLinkedRecordID=" & Uri.EscapeDataString(lblID.Text) & "&EntryType=" & 3)
        Else
            Alert.Show("You need a higher level of permissions to access this feature.", "", False, "", Me.Page.Title)
        End If

    End Sub
    ''' <summary>
    ''' Limits phase nesting by walking up to three ParentProjectID links from the project chosen in
    ''' txtProjPhase. For a chain A←B←C←D, choosing D finds C, B and A and is rejected; choosing C
    ''' finds B, A and then "", and is allowed. A missing row (Nothing) compares equal to "" in VB
    ''' string comparison, which ends the walk. Returns True when the box is unchecked or the
    ''' textbox empty.
    ''' </summary>
    Private Function fp_CheckPhasedProject() As Boolean
        Dim rootProjectID As String
        Dim strSQL As String
        Dim blnResult As Boolean = True

        If chkProjectIsPhase.Checked = True AndAlso txtProjPhase.Text <> "" Then
            strSQL = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & Replace(txtProjPhase.Text, "'", "''") & "' ;"
            rootProjectID = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
            If rootProjectID <> "" Then

                strSQL = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & Replace(rootProjectID, "'", "''") & "' ;"
                rootProjectID = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                If rootProjectID <> "" Then

                    strSQL = "SELECT ParentProjectID FROM Project WHERE ProjectID = '" & Replace(rootProjectID, "'", "''") & "' ;"
                    rootProjectID = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                    If rootProjectID <> "" Then
                        ' On rejection the phase checkbox and parent text are cleared, so the
                        ' invalid assignment is not carried forward, and a modal alert built from
                        ' the session's custom project label is registered.
                        chkProjectIsPhase.Checked = False
                        txtProjPhase.Text = ""
                        blnResult = False
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & Session("gs_Project_CusLabels_0") & " cannot be assigned as a Phase at this level.'); </script>")
                    Else
                        blnResult = True
                    End If
                Else
                    blnResult = True
                End If
            Else
                blnResult = True
            End If
        End If
        Return blnResult
    End Function

    Protected Sub chkFilters_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilters.CheckedChanged
        ' Saves the filter switch as a per-user setting, keyed by the session user ID, before
        ' repopulating the table, so the new state is used for the reload.
        gf_WriteSettings(Session("cnGlobal"), "FILTER_SWITCH_PROJECT", chkFilters.Checked.ToString(), True, Session("gs_UserID").ToString(), False)
        fp_PopulateAjaxTable(False)
        Session("dblPostBack") = True
    End Sub

    Protected Sub imgClientContact_Click(sender As Object, e As ImageClickEventArgs) Handles imgClientContact.Click
        ' Passes the trimmed, URL-escaped client ID and identifies this page as the caller.
        Response.Redirect("../Client/ClientContact.aspx?pIsCallingPage=ProjectEdit&cliID=" & Uri.EscapeDataString(txtClientAjax.Text.Trim()))
    End Sub

    Private Sub lnkAttachFiles_Click(sender As Object, e As EventArgs) Handles lnkAttachFiles.Click
        fp_AttachFiles()
    End Sub
    ''' <summary>
    ''' Registers a script that opens the attachment window for this record with type 3; nothing is
    ''' registered when lblID is empty. The window options come from
    ''' Session("FileLinkingWindowsOpenParams") unescaped, and the script key pairs
    ''' GetType(Client_Edit) with "MyWin".
    ''' </summary>
    Private Sub fp_AttachFiles()
        Dim strScript As String
        Dim strID As String = lblID.Text
        Const lngType As Long = 3
        strScript = ""
        strScript = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & Uri.EscapeDataString(strID)
        strScript = strScript & "&Type=" & lngType & "'"

        If (strID <> "") Then
            ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "MyWin", (strScript & "," & "'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>"))
        End If
        Exit Sub
    End Sub
    ''' <summary>
    ''' reportName starts with a backslash and is appended directly to the reports folder; the
    ''' formula string passed is empty and both filter arguments are Nothing.
    ''' </summary>
    Private Sub fp_PrintReport(reportName As String)
        Dim lsRptFileName As String = Session("ReportsPath") & reportName
        Dim lssFormulaField As String = ""
        gp_PrintReportWithFilters(lsRptFileName, lssFormulaField, Nothing, Nothing)
    End Sub
    Private Sub lnkPrintProjectDetailList_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectDetailList.Click
        fp_PrintReport("\Project\Project Master File(detail).rpt")
    End Sub

    Private Sub lnkPrintProjectAcctTranDetails_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectAcctTranDetails.Click
        fp_PrintReport("\Billing\Account Transaction.rpt")
    End Sub

    Private Sub lnkPrintProjectTEAcct_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectTEAcct.Click
        fp_PrintReport("\Project\Project Account Details.rpt")
    End Sub


    Private Sub lnkPrintProjectExpenseByExp_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectExpenseByExp.Click
        fp_PrintReport("\Project\\Project Expense By Expense Code.rpt")
    End Sub

    Private Sub lnkPrintProjectGrps_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectGrps.Click
        fp_PrintReport("\Project\Project Groups.rpt")
    End Sub

    Private Sub lnkPrintProjectMgrBillngAnalys_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectMgrBillngAnalys.Click
        fp_PrintReport("\Project\Project Manager Billing Analysis.rpt")
    End Sub

    Private Sub lnkPrintProjectTE_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectTE.Click
        fp_PrintReport("\Project\Project Time & Expense.rpt")
    End Sub

    Private Sub lnkPrintProjectTimeRecords_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectTimeRecords.Click
        fp_PrintReport("\Project\Project Time Records.rpt")
    End Sub
    Private Sub lnkPrintProjectDueDate_Click(sender As Object, e As EventArgs) Handles lnkPrintProjectDueDate.Click
        fp_PrintReport("\Project\Project Due Date.rpt")
    End Sub

    ''' <summary>
    ''' Fills the receivable, income, expense and retainer liability dropdowns, each with its own
    ''' account-type argument to gp_fillAccountsCombo.
    ''' </summary>
    Private Sub fp_BindAccountCombo()

        gp_fillAccountsCombo(ddAccountsReceivable, 1, "", False, False)
        gp_fillAccountsCombo(ddIncomeAccount, -1, "", False, False)
        gp_fillAccountsCombo(ddExpenseAccount, -1, "", False, False)
        gp_fillAccountsCombo(ddRetLiabilityAcct, 13, "", False, False)

    End Sub

    ''' <summary>
    ''' Applies the user's choices for changed accounts. The input is "key=value" pairs separated by
    ''' Chr(254) and ending with one, e.g. "1=Yes"&amp;Chr(254)&amp;"3=Skip All"&amp;Chr(254) splits
    ''' into three parts and only the first two are read. Keys 1 to 5 map to receivable, income,
    ''' expense, retainer liability and class; "No" or "Skip All" leaves that one unchanged.
    ''' </summary>
    Public Sub fp_UpdateAccounting(trackchangeInAccounts As String)
        Dim vstrArray As String()
        Dim vdictChangesKey As Dictionary(Of String, String)
        Dim intCounter As Integer

        Try
            'Handle changes in AR and Retainer Liability Accounts separately, for others, prompt user
            vstrArray = trackchangeInAccounts.Split(Chr(254))
            vdictChangesKey = New Dictionary(Of String, String)
            ' Stops at Count-2 so the empty piece after the final separator is skipped; a
            ' duplicate key or a pair without "=" throws here and is logged before any update
            ' runs.
            For intCounter = 0 To (vstrArray.Count() - 2)
                vdictChangesKey.Add(vstrArray(intCounter).Split("="c)(0), vstrArray(intCounter).Split("="c)(1))
            Next

            If vdictChangesKey.ContainsKey("1") Then
                If vdictChangesKey("1") <> "No" Then
                    gp_UpdateARAccountID(Session("ProjectID"), ddAccountsReceivable.SelectedValue, vdictChangesKey("1"), ViewState("OldARAccountID"))
                    ' Each applied change resets the stored old ID, so a later save compares
                    ' against the value just applied.
                    ViewState("OldARAccountID") = ddAccountsReceivable.SelectedValue 'Update view state with modified AR after user has selected an action
                End If
            End If
            If vdictChangesKey.ContainsKey("2") Then
                If vdictChangesKey("2") <> "Skip All" Then
                    gp_UpdateProjectIncomeExpenseAccount(Session("ProjectID"), ddIncomeAccount.SelectedValue, vdictChangesKey("2"), ViewState("OldIncomeAccountID"), False)
                    ViewState("OldIncomeAccountID") = ddIncomeAccount.SelectedValue
                End If
            End If

            If vdictChangesKey.ContainsKey("3") Then
                If vdictChangesKey("3") <> "Skip All" Then
                    gp_UpdateProjectIncomeExpenseAccount(Session("ProjectID"), ddExpenseAccount.SelectedValue, vdictChangesKey("3"), ViewState("OldExpenseAccountID"), True)
                    ViewState("OldExpenseAccountID") = ddExpenseAccount.SelectedValue
                    ' Expense changes also rebuild account info for orphan VBs; a class change
                    ' does the same further down.
                    gp_CreateAccountInforForOrphanVBs(Session("ProjectID"))
                End If
            End If

            If vdictChangesKey.ContainsKey("4") Then
                If vdictChangesKey("4") <> "No" Then
                    gp_UpdateProjectLiabilityAccount(Session("ProjectID"), ddRetLiabilityAcct.SelectedValue, vdictChangesKey("4"), ViewState("OldLiabilityAccountID"))
                    ViewState("OldLiabilityAccountID") = ddRetLiabilityAcct.SelectedValue
                End If
            End If
            If vdictChangesKey.ContainsKey("5") Then
                If vdictChangesKey("5") <> "Skip All" Then
                    gp_UpdateProjectClassID(Session("ProjectID"), ddClassList.SelectedValue, vdictChangesKey("5"), ViewState("OldClassID").ToString)
                    ViewState("OldClassID") = ddClassList.SelectedValue
                End If
            End If

            ' Invoices and payments are reprocessed only once, and only if at least one of the
            ' five changes was actually applied.
            If (vdictChangesKey.ContainsKey("1") AndAlso vdictChangesKey("1") <> "No") OrElse
                (vdictChangesKey.ContainsKey("2") AndAlso vdictChangesKey("2") <> "Skip All") OrElse
                (vdictChangesKey.ContainsKey("3") AndAlso vdictChangesKey("3") <> "Skip All") OrElse
                (vdictChangesKey.ContainsKey("4") AndAlso vdictChangesKey("4") <> "No") OrElse
                (vdictChangesKey.ContainsKey("5") AndAlso vdictChangesKey("5") <> "Skip All") Then
                gp_CreateAccountInforForOrphanInvoicesPayments(Session("ProjectID"), False)
            End If

            If vdictChangesKey.ContainsKey("5") Then
                If vdictChangesKey("5") <> "Skip All" Then
                    gp_CreateAccountInforForOrphanVBs(Session("ProjectID"))
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub RetainOldInvTemplateValues()
        ' Saves the four invoice template file names joined without a separator as one string in a
        ' hidden field.
        hdnPrevInvTempVal.Value = txtInvFile.Text & txtJointFile.Text & txtStatFile.Text & txtMIFile.Text
    End Sub
    ''' <summary>
    ''' Asks fp_GetMatchedSubProjects for phases matching the field and value; more than one
    ''' Chr(254)-separated piece sets the hidden list and the match flag, otherwise both hidden
    ''' fields keep their prior values. The Split on the Object result is late-bound.
    ''' </summary>
    Private Sub fp_CheckCustomFieldValueOFPhases(strRootProject As String, customFieldName As String, Customfieldvalue As String)

        Dim vstrArray As String()
        Dim vintCount As Integer
        Dim objCustFldMatchedProjects As Object

        Try

            objCustFldMatchedProjects = fp_GetMatchedSubProjects(strRootProject, customFieldName, Customfieldvalue)
            vstrArray = objCustFldMatchedProjects.Split(Chr(254))
            vintCount = vstrArray.Length
            If vintCount > 1 Then
                strCustomFieldMatchedProjects.Value = objCustFldMatchedProjects
                blnPhaseCustomFieldMatch.Value = "True"
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds one UPDATE over the Chr(254)-separated phase list, skipping piece 0, e.g.
    ''' "X"&amp;Chr(254)&amp;"P1"&amp;Chr(254)&amp;"P2" gives IN ('P1','P2'). customFieldName is
    ''' placed in the SQL as a column name as given, and a one-piece list leaves the statement
    ''' ending in "In ()".
    ''' </summary>
    Private Sub fp_UpdatePhasesCustomField(customFieldName As String, customFieldValue As String, matchedPhases As String)
        Dim arrProjects As String()
        Dim vintCount, intCount As Integer
        Dim vstrSQL As String

        Try
            arrProjects = matchedPhases.Split(Chr(254))
            vintCount = arrProjects.Length
            vstrSQL = "Update Project Set " & customFieldName & " = '" & Replace(customFieldValue, "'", "''") & "' where ProjectID In ("
            For intCount = 1 To vintCount - 1
                vstrSQL = vstrSQL & "'" & Replace(arrProjects(intCount), "'", "''") & "',"
            Next intCount
            vstrSQL = vstrSQL.Trim()
            ' Drops the trailing comma from the last ID so the closing parenthesis completes a
            ' valid list.
            vstrSQL = IIf(vstrSQL.EndsWith(","), vstrSQL.Substring(0, vstrSQL.Length - 1) & " ", vstrSQL)
            vstrSQL = vstrSQL & ")"

            gf_ExecuteQuery(Session("cnGlobal"), vstrSQL)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


End Class
