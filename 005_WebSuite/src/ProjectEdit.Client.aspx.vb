Imports System.Data.OleDb
Imports BQVersionMgmt
Imports CrystalDecisions.Shared
Imports System.IO
Imports System.Globalization

Partial Public Class Project_ProjectEdit
	Inherits BasePage


    
#Region "Base_Page "

#End Region 'Base_Page 
    ''' <summary>
    ''' Runs when the client box changes, then refreshes the manager and the invoice template
    ''' settings for the newly chosen client. The PO count below uses hdnPrevClient, the client held
    ''' before this change, so it counts purchase-order lines that tie the previous client to the
    ''' current session project.
    ''' </summary>
    Protected Sub txtClientAjax_TextChanged(sender As Object, e As EventArgs) Handles txtClientAjax.TextChanged

        Dim sSQL$ = ""
        Dim sValue$ = ""

        sSQL = "Select COUNT(PurchaseOrder.PONumber) " & _
                            "FROM PurchaseOrder " & _
                            "INNER JOIN PurchaseOrderDetail " & _
                            "ON PurchaseOrder.POID=PurchaseOrderDetail.POID "

        sSQL += "WHERE PurchaseOrder.ClientID='" + Replace(hdnPrevClient.Value, "'", "''") + "' AND " + _
                "PurchaseOrderDetail.ProjectID='" + Session("ProjectID") + "';"

        ' Make sure the project mode is in edit mode
        txtTemp.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
        ' In Edit mode a count of "0" is stored as "1", so txtTemp can hold "0" only outside Edit
        ' mode. Any other count is left as returned.
        If Session("ProjectMode") = "Edit" AndAlso txtTemp.Text = "0" Then
            txtTemp.Text = "1"
        End If

        ' The manager is refreshed before the template lookup, and both read the new value in
        ' txtClientAjax.
        fp_checkClientManager()

        'Alert about change of client
        If HiddenField1.Text <> "" Then
            sValue = "You have associated a new client to an existing project. "
            sValue &= "would you like to update previous invoices and payments  "
            sValue &= "and assigned to this new client? "
        End If

        ' The hidden field is compared with the number 3 through VB's implicit conversion; only
        ' that value moves focus to the manager box.
        If hdnSetFocus.Value = 3 Then
            txtMangr.Focus()
        End If

        'Get Invoice Templates from client
        fp_GetClientInvoiceTemplates()

    End Sub

    ''' <summary>
    ''' Copies the client's four document settings (joint invoice, invoice, MI, statement) onto the
    ''' project form. It reads the first row returned for the ClientID in txtClientAjax.
    ''' </summary>
    Private Sub fp_GetClientInvoiceTemplates()

        Dim dt As DataTable
        Try
            dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT ClientJointInvType,ClientJointInvFile,ClientInvoiceType,ClientInvoiceFile,ClientMIType,ClientMIFile,ClientStatementType,ClientStatementFile" & _
                                     " FROM Client WHERE ClientID = '" & Replace(txtClientAjax.Text.Trim(), "'", "''") & "';", True)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                ' Each type check box is set only when the client value is non-empty. "Custom"
                ' checks it, and any other non-empty value unchecks it. An empty or NULL value
                ' (Convert.ToString gives "") leaves the box as it was.
                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientJointInvType"))) Then
                    If Convert.ToString(dt.Rows(0)("ClientJointInvType")) = "Custom" Then
                        ddJointType.Checked = True
                    Else
                        ddJointType.Checked = False
                    End If
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientInvoiceType"))) Then
                    If Convert.ToString(dt.Rows(0)("ClientInvoiceType")) = "Custom" Then
                        ddInvType.Checked = True
                    Else
                        ddInvType.Checked = False
                    End If
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientMIType"))) Then
                    If Convert.ToString(dt.Rows(0)("ClientMIType")) = "Custom" Then
                        ddMIType.Checked = True
                    Else
                        ddMIType.Checked = False
                    End If
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientStatementType"))) Then
                    If Convert.ToString(dt.Rows(0)("ClientStatementType")) = "Custom" Then
                        ddStatType.Checked = True
                    Else
                        ddStatType.Checked = False
                    End If
                End If

                ' File boxes are overwritten only with a non-empty client value, so a client with
                ' no file keeps whatever the project form already shows.
                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientJointInvFile"))) Then
                    txtJointFile.Text = Convert.ToString(dt.Rows(0)("ClientJointInvFile"))
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientInvoiceFile"))) Then
                    txtInvFile.Text = Convert.ToString(dt.Rows(0)("ClientInvoiceFile"))
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientMIFile"))) Then
                    txtMIFile.Text = Convert.ToString(dt.Rows(0)("ClientMIFile"))
                End If

                If Not String.IsNullOrEmpty(Convert.ToString(dt.Rows(0)("ClientStatementFile"))) Then
                    txtStatFile.Text = Convert.ToString(dt.Rows(0)("ClientStatementFile"))
                End If

            End If
        Catch ex As Exception
            ' Errors are logged rather than raised, so a failed lookup leaves the form partly
            ' updated and the postback continues.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the manager box from the EmployeeID stored on the selected client.
    ''' </summary>
    Sub fp_checkClientManager()

        Dim sSQL As String = ""
        Dim sClientID As String

        Try

            sSQL = "SELECT EmployeeID FROM Client WHERE ClientID = '" & Replace(txtClientAjax.Text, "'", "''") & "';"
            sClientID = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            ' The project key is built as code and phase joined by a colon, for example "ACME" and
            ' "01" give "ACME:01".
            Dim sProjCode = txtCode.Text & ":" & txtPhase.Text
            ' When ff_IsDuplicateProjectID reports true, a client with no manager leaves the
            ' current manager text alone. Otherwise the box is always overwritten, even with an
            ' empty result.
            If ff_IsDuplicateProjectID(sProjCode, False) Then
                'If client manager
                If sClientID <> "" Then
                    txtMangr.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
                End If
            Else
                txtMangr.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            End If

        Catch ex As Exception
            ' Do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Copies the client's fee schedule, expense fee schedule and terms onto the project
    ''' drop-downs. It runs three separate scalar queries against the same client row.
    ''' </summary>
    Private Sub fp_SetClientFeeSchedule()

        'Set Client Fee Schedule
        Dim strClientFS As String
        Dim strClientFSExp As String
        Dim strClientTerm As String

        strClientFS = gf_ExecuteQueryScalar("SELECT FSID FROM Client WHERE ClientID = '" & Replace(txtClientAjax.Text.Trim(), "'", "''") & "';", Session("cnGlobal"))
        ' An empty result leaves the current drop-down selection unchanged. This holds for each of
        ' the three values.
        If strClientFS <> "" Then
            cmbFS2.SelectedValue = strClientFS

        End If
        strClientFSExp = gf_ExecuteQueryScalar("SELECT FSExpID FROM Client WHERE ClientID = '" & Replace(txtClientAjax.Text.Trim(), "'", "''") & "';", Session("cnGlobal"))
        If strClientFSExp <> "" Then
            cmbFSExp2.SelectedValue = strClientFSExp

        End If
        strClientTerm = gf_ExecuteQueryScalar("SELECT TermID FROM Client WHERE ClientID = '" & Replace(txtClientAjax.Text.Trim(), "'", "''") & "';", Session("cnGlobal"))
        If strClientTerm <> "" Then
            ' TermID is used as a GUID. For the "SQL" provider it is wrapped in braces and quoted,
            ' and for any other provider it is sent as a {guid {...}} literal. The term's Name,
            ' not its ID, is then selected, so the drop-down values are term names.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ddProjectTerm.SelectedValue = gf_ExecuteQueryScalar("Select Name from TermsTable where TermID = '" + "{" + strClientTerm + "}" + "'", Session("cnGlobal"))
            Else
                ddProjectTerm.SelectedValue = gf_ExecuteQueryScalar("Select Name from TermsTable where TermID = " + "{guid " + "{" + strClientTerm + "}}", Session("cnGlobal"))

            End If
        End If
    End Sub

    'Assign code to textbox from AutoIncrement Procedure
    Private Sub Chk_Auto_Inc()

        ' Runs only when auto-increment project codes are enabled and the page is creating a new
        ' project.
        Dim strIncrProjCode As String

        If Session("chk_Auto_Inc_Proj_Code") = True AndAlso Session("ProjectMode") = "New" Then
            gs_LastProjectID = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "LAST_PROJECTID", "", False, Session("gs_UserID") & "".ToUpper, False)
            strIncrProjCode = gf_AutoIncrement(Session, gs_LastProjectID, "LAST_PROJECTID", False, "PROJ")
            If strIncrProjCode <> "" Then

                txtCode.Focus()
                ' Braces are stripped from the generated code. The full, untruncated value is kept
                ' in Session("IncrProjectCode"), while the textbox gets at most 54 characters; a
                ' 60-character code keeps its first 54.
                strIncrProjCode = Replace(Replace(strIncrProjCode, "{", ""), "}", "")
                Session("IncrProjectCode") = strIncrProjCode
                'check the length of the prorject code
                If strIncrProjCode.Length > 54 Then

                    'truncate the project code to a length of 54
                    txtCode.Text = strIncrProjCode.Substring(0, 54)

                Else

                    'use the original since the length is OK
                    txtCode.Text = strIncrProjCode

                End If

            End If
        End If

    End Sub

#Region "Menu_Routine"

    Protected Sub lnkPrintAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAccount.Click
        fp_PrintAccount()
    End Sub
    ''' <summary>
    ''' Prints the Project Account Tab report for the project in lblID, limited to the From/To
    ''' dates. With the cumulative option it covers the whole set of sub-projects.
    ''' </summary>
    Private Sub fp_PrintAccount()

        Dim sReportToLaunch As String = ""
        Dim sRptName As String
        Dim numParams As Int16 = 0
        Dim aParamArray(2) As String
        Dim aValueArray(2) As String

        Dim strSelectionFormula As String = ""
        Dim strWhere As String
        Dim dt As DataTable
        Dim aTemp() As String

        Try

            ' The report path is Session("ReportsPath") plus a fixed relative path, so that
            ' session value must be set before printing.
            sReportToLaunch = Session("ReportsPath") & "\Project\Project Account Tab.rpt"

            sRptName = IO.Path.GetFileNameWithoutExtension(sReportToLaunch)
            ' Set up the parameter list   
            Dim sError As String
            sError = "" : sError = gf_CleanReportFilePathName(sRptName)

            ' The three parameter slots (indices 0 to 2) match the count of 3 passed to
            ' gp_PrintReportNET. String values are wrapped in double quotes before being passed.
            aParamArray(0) = "BRINOMEX_Account_Tab_ProjectID"
            aValueArray(0) = """" & lblID.Text.Trim & """"

            aParamArray(1) = "DateFrom"
            aValueArray(1) = """" & txtFromDate.Text & """"

            aParamArray(2) = "DateTo"
            aValueArray(2) = """" & txtToDate.Text & """"

            Dim sWhereCriteria As String
            Dim iloop As Integer
            Dim sSelFormula As String
            Dim sFileName As String
            Dim ds As DataSet
            ' The cumulative path is taken only when the check box is both checked and visible.
            If chkCumulativeData.Checked AndAlso chkCumulativeData.Visible Then
                'Get the proj ids of the entire cumulative
                Dim sProjs As String = fp_GetAllSubProjects(lblID.Text.Trim).ToString

                ' The sub-project list is split on Chr(254). Each ID becomes one equality test
                ' joined by OR, and the final " OR " is removed. IDs "A" and "B" give
                ' "Project.ProjectID ='A' OR Project.ProjectID ='B'".
                aTemp = sProjs.Split(Chr(254))

                For iloop = 0 To aTemp.Length - 1
                    sWhereCriteria = sWhereCriteria & "Project.ProjectID ='" & Replace(aTemp(iloop), "'", "''") & "' OR "
                Next
                sWhereCriteria = sWhereCriteria.Remove(sWhereCriteria.LastIndexOf(" OR "))

                strWhere = "SELECT ProjectID AS [Project ID] "
                ' The extra constant columns (Sel, ComboOrder, CustomValues, IsNumericValue) shape
                ' each row into the list layout that is stored below.
                strWhere = strWhere & ",1 As Sel, 1 as ComboOrder, 0 as CustomValues, 0 as IsNumericValue "
                strWhere = strWhere & " FROM Project WHERE "
                strWhere = strWhere & sWhereCriteria
                ds = New DataSet

                dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strWhere, False)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ds.Tables.Add(dt)
                    ' The project list is serialised as DataSet XML and saved in settings under a
                    ' key that includes Session("ID"). The key name is then passed to the report,
                    ' whose formula matches ProjectID against {?PARAM1}.
                    sFileName = "BRINOMEX_Account_Tab_ProjectID_List_" & Session("ID")
                    Dim strxml As String = ds.GetXml()
                    gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), sFileName, strxml, False, "", False)
                    ds = Nothing

                    sSelFormula = "{Project.ProjectID} IN {?PARAM1}"
                    ' ds is set to Nothing first, so the project list reaches the report only
                    ' through the settings key in sFileName. If the query returns no rows, nothing
                    ' is printed.
                    gp_PrintReportNET("PV", sReportToLaunch, sSelFormula, 3, aParamArray, aValueArray, "", True, "", False, ds, "", False, False, "", Nothing, "", "", sFileName)

                End If

            Else

                Dim sFormulaProjectID As String = Replace(lblID.Text.Trim, "'", "''")
                ' Using the same ID as both lower and upper bound limits the selection to that
                ' single project.
                sSelFormula = "({Project.ProjectID} >= '" & sFormulaProjectID & "' AND {Project.ProjectID} <= '" & sFormulaProjectID & "')"
                gp_PrintReportNET("PV", sReportToLaunch, sSelFormula, 3, aParamArray, aValueArray, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try

    End Sub

    Protected Sub cmbStatus_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStatus.TextChanged
        Validate_cmbStatus()
    End Sub

    ''' <summary>
    ''' Checks a status change. It returns False only for "Archived", which also puts focus back on
    ''' the status box.
    ''' </summary>
    Private Function Validate_cmbStatus() As Boolean

        Dim bStatus As Boolean
        Dim sMessage As String

        If cmbStatus.Text = "Active" Then
            bStatus = True
        ElseIf cmbStatus.Text = "Archived" Then

            sMessage = "Cannot change status to archive manually. This is automatically done by Archive utility."
            bStatus = False
        ElseIf cmbStatus.Text.Trim = "Completed" Or cmbStatus.Text.Trim = "Hold" Or cmbStatus.Text.Trim = "Inactive" Or cmbStatus.Text.Trim = "Canceled" Then
            sMessage = "WebSuite has detected unbilled " & Session("TECustomLabel") & " entries or "
            sMessage = sMessage & Session("ELCustomLabel") & " entries associated with this " & Session("gs_Project_CusLabels_0") & "."

            ' The message is built before the check so the alert can use the current custom labels
            ' for time entries, expenses and projects.
            bStatus = cmdChageStatus(lblID.Text)

            If Not bStatus Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & sMessage & "'); </script>")
            End If
            bStatus = True
        Else
            bStatus = True
        End If

        If Not bStatus Then cmbStatus.Focus()
        Return bStatus


    End Function

    ''' <summary>
    ''' Returns False when the project has any time entry whose TEBillStatus is 'L' or NULL. Only
    ''' when there is none does it check for any expense with ELBilled 'L' or NULL.
    ''' </summary>
    Private Function cmdChageStatus(ByVal sProjectID As String) As Boolean
        Try

            Dim sSQL = "" : sSQL = "SELECT TimeEntry.ProjectID" & _
                                " FROM TimeEntry" & _
                                " WHERE TimeEntry.ProjectID = '" & Replace(sProjectID, "'", "''") & "' AND (TimeEntry.TEBillStatus='L' OR TimeEntry.TEBillStatus is NULL);"

            Dim sTmpValue As String = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            ' Any returned ProjectID, meaning a matching row exists, counts as unbilled work.
            If sTmpValue <> "" Then
                Return False
            Else
                sSQL = "" : sSQL = "SELECT ExpenseLog.ProjectID" & _
                                " FROM ExpenseLog" & _
                                " WHERE ExpenseLog.ProjectID = '" & Replace(sProjectID, "'", "''") & "' AND (ExpenseLog.ELBilled='L' OR ExpenseLog.ELBilled is NULL);"

                sTmpValue = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
                If sTmpValue <> "" Then
                    Return False
                End If
            End If
            ' If a query throws, the empty Catch falls through and the function returns the
            ' Boolean default, False.
            Return True

        Catch ex As Exception

        End Try

    End Function

    Protected Sub lnkAssign_Click(sender As Object, e As EventArgs) Handles lnkAssign.Click
        ' Stores the project label under ViewBYAssign so the session records that the assignment
        ' view is by project.
        Session("ViewBYAssign") = Session("gs_Project_CusLabels_0")
    End Sub

#End Region 'Menu Routine

    ''' <summary>
    ''' Walks the project hierarchy breadth-first from the given ID. It returns that ID and every
    ''' descendant as a comma-separated list of quoted, quote-escaped values.
    ''' </summary>
    Public Function ff_GetAllChildNodes(ByVal pSelectedAccID As String) As String

        Dim iBase As Integer
        Dim sTmp As String
        Dim dr As IDataReader = Nothing
        Dim sHierarchyLoc As String = String.Empty

        sTmp = pSelectedAccID.Trim
        Dim strBuilder As New Text.StringBuilder
        iBase = 1
        Dim sList As New ArrayList
        sList.Add(sTmp)
        strBuilder.Append("'" & Replace(sTmp, "'", "''") & "',")

        Try
            ' sList works as a queue and iBase as a 1-based read position. Children are appended
            ' as each parent is read, so the loop ends when no unread entries remain. For P1 with
            ' children P2 and P3, and P2 with child P4, the result is "'P1','P2','P3','P4'".
            While sList.Count >= iBase

                sHierarchyLoc = "SELECT ProjectID from Project WHERE ParentProjectID = '" & Replace(CStr(sList(iBase - 1)), "'", "''") & "';"

                dr = gf_ExecuteReader(sHierarchyLoc, Session("cnGlobal"))

                While dr.Read = True
                    sList.Add(dr.Item("ProjectID"))
                    strBuilder.Append("'" & Replace(CStr(dr.Item("ProjectID")), "'", "''") & "',")
                End While

                iBase = iBase + 1
                ' Each reader is closed before the next level is queried. The Finally block closes
                ' the last one again on exit.
                gp_CloseReader(dr)

            End While

            ' A non-zero length counts as True. The builder always holds at least the starting ID,
            ' so the trailing comma is always removed.
            If strBuilder.Length Then
                strBuilder.Remove(strBuilder.Length - 1, 1)
            End If

            ff_GetAllChildNodes = strBuilder.ToString

        Catch ex As Exception
            ' On failure, the IDs gathered so far are still returned, minus the trailing comma.
            ff_GetAllChildNodes = strBuilder.ToString.TrimEnd(","c)


        Finally
            gp_CloseReader(dr)
        End Try

    End Function

    Protected Sub chkCumulativeData_CheckedChanged(sender As Object, e As EventArgs) Handles chkCumulativeData.CheckedChanged
        ' Toggling the cumulative option recalculates the totals, so they reflect either the
        ' single project or its sub-projects.
        fp_RefreshProjectTotals()
    End Sub

    Protected Sub txtInvFile_TextChanged(sender As Object, e As EventArgs) Handles txtInvFile.TextChanged
        ' Entering an invoice file marks the invoice type as custom. Clearing the box does not
        ' uncheck it.
        If txtInvFile.Text <> "" Then
            ddInvType.Checked = True
        End If
    End Sub

    Protected Sub txtProjPhase_TextChanged(sender As Object, e As EventArgs) Handles txtProjPhase.TextChanged
        ' A project cannot be its own parent phase. The entry is cleared, the phase flag is
        ' unchecked, and focus returns to the box.
        If lblID.Text = txtProjPhase.Text Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You can not assign phase to itself, please select the right Project'); </script>")
            txtProjPhase.Text = ""
            chkProjectIsPhase.Checked = False
            txtProjPhase.Focus()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Checks the project "other" fields against parallel arrays, where othertype(i) gives the type
    ''' of txtOther(i). It stops at the first invalid field, shows an alert, and returns False.
    ''' </summary>
    Private Function fp_ValidateProjectOther(ByVal txtOther() As TextBox, ByVal othertype() As String) As Boolean
        Try
            For i As Int16 = 0 To txtOther.Length - 1
                ' Empty fields are skipped. Type names are compared in upper case, and any type
                ' other than NUMERIC, DATE or CURRENCY is accepted as is.
                If (txtOther(i).Text <> "") Then
                    Select Case othertype(i).ToUpper
                        Case "NUMERIC"
                            If IsNumeric(txtOther(i).Text.Trim()) Then

                            Else
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "Please enter a valid Numeric Value." & "'); </script>")
                                txtOther(i).Focus()
                                Return False
                            End If

                        Case "DATE"
                            If IsDate(txtOther(i).Text.Trim()) Then

                            Else
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "Please enter a valid Date." & "'); </script>")
                                txtOther(i).Focus()
                                Return False
                            End If

                        Case "CURRENCY"
                            Try
                                ' The value is normalised by parsing with currency style and then
                                ' re-formatting. For example, "$1,234.5" parses to 1234.5 and,
                                ' with a US culture, is shown as "$1,234.50". A value that will
                                ' not parse clears the field.
                                txtOther(i).Text = Convert.ToString(Double.Parse(txtOther(i).Text.Trim(), System.Globalization.NumberStyles.Currency))
                                txtOther(i).Text = Format(txtOther(i).Text.Trim(), "Currency")
                            Catch ex As Exception
                                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "Please enter a valid Currency Value. " & "'); </script>")
                                txtOther(i).Text = ""
                                Return False
                            End Try

                    End Select
                End If
            Next
            Return True
        Catch ex As Exception
            ' Unexpected errors, such as othertype being shorter than txtOther, are rethrown to
            ' the caller.
            Throw ex
        End Try

    End Function

    Protected Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        fp_Refresh()
    End Sub

    ''' <summary>Tab numbers the tab buttons pass to setTextValue (fp_ControlAttributes).</summary>
    Private Enum Tab
        Account = 3
    End Enum

    Private Sub fp_Refresh()

        fp_RefreshProjectTotals()

        ' Setting txtpnl to the Account tab number keeps that tab selected after the refresh.
        txtpnl.Text = Tab.Account

        Dim sSelectionCriteria As String = ""
        ' A Custom range is saved as "Custom|from|to", for example "Custom|01/01/2020|01/31/2020".
        ' Other ranges are saved by name alone.
        If String.Equals(ddDateRange.SelectedItem.Text, "Custom") Then
            sSelectionCriteria = ddDateRange.SelectedItem.Text & "|" & txtFromDate.Text & "|" & txtToDate.Text
        Else
            sSelectionCriteria = ddDateRange.SelectedItem.Text
        End If
        ' The filter is written to the user's stored settings and also cached in the session.
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "LAST_FILTER_PROJECT_ACCOUNT", sSelectionCriteria, True, Session("gs_UserID").ToString, False)
        Session("LAST_FILTER_PROJECT_ACCOUNT") = sSelectionCriteria

    End Sub

    Protected Sub LnkEmpProjFilters_Click(sender As Object, e As EventArgs) Handles lnkEmpProjFilters.Click
        Session("ReturnURL") = "" ' Filters.aspx should go back to calling page, not itself (using ReturnRL) after completion.
        gp_OpenFilterWindow("Employee", Me.Page, "txtMangr")
    End Sub

    Protected Sub lnkClientFilters_Click(sender As Object, e As EventArgs) Handles lnkClientFilters.Click
        ' Clears the return URL for the same reason as the employee filter above, then opens the
        ' client filter for txtClientAjax.
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Client", Me.Page, "txtClientAjax")
    End Sub

End Class
