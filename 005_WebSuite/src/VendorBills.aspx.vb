' Drives a vendor bill page: it resets the form for a new bill, saves a bill with its line item
' and account rows, and runs the checks that can stop a save. lnkNew_Click calls fp_New, which
' runs fp_ClearControls and then fp_ClickNew. lnkSave_Click may first call lnkUpdateVB_Click, then
' checks the project start date and applied payments, then calls fp_SaveVendorBill, which calls
' fp_SaveChanges and refills the grids. fp_SaveChanges calls fp_AccountPayableInsert to validate
' and to write the AP rows. The methods share Session keys (NewMode, ls_GridGuid, permission
' flags, gs_DataProvider) and ViewState keys (VendorBillGuidID, fdt_AccountsSource, BlankVB,
' blnExitSave, AllAccountLineItemsDeleted).
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BQTimeLock2017Netx64
Imports System.Math
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Web
Imports System.Data.OleDb

Partial Class frmVendorBills
    Inherits BasePage
    ''' <summary>
    ''' VBill_Date fills this with a quoted date that ends in a comma, ready to go before another
    ''' value in a SQL value list.
    ''' </summary>
    Dim ls_VBdate As String
    ''' <summary>
    ''' When True, fp_SaveChanges returns right after the vendor and bill number check, so nothing
    ''' is written and pExitSave stays False.
    ''' </summary>
    Dim blnIsClosed As Boolean
    ''' <summary>
    ''' Passed to ff_getVBNum in fp_ClickNew to get the bill number proposed for a new bill.
    ''' </summary>
    Dim fs_VBInvNumFull As String

    ''' <summary>
    ''' lnkSave_Click sets this to "True" and skips the save when fp_CheckIsPaymentAppliedVB finds
    ''' other AP transactions on the bill.
    ''' </summary>
    Protected WithEvents hdnIsPaymentAplied As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lnklistProjJournal As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUpdateVB As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkClose As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Puts the page into new-bill mode and sets its defaults. fp_New runs fp_ClearControls before
    ''' it, so this only sets values and enables or hides controls.
    ''' </summary>
    Private Sub fp_ClickNew()
        Session("NewMode") = True
        ViewState("CheckPreviousTab_IsClickedFirstTime") = 0
        gridVendorBillsItems.CurrentPageIndex = 0
        gridPreviousVBs.SelectedIndex = -1
        txtVendorID.Enabled = True
        imgListVendorID.Visible = True
        lnkSave.Enabled = True
        lnkCancel.Enabled = True
        lnkDelete.Enabled = False
        lnkSubmit.Enabled = False
        imgSubmitVB.Visible = False
        lnkAttachFiles.Visible = False

        lnkPrint.Enabled = False
        lnkPrint.Visible = False

        txtVendorID.Focus()
        ' Import is allowed only when adding is allowed. With add-new denied, lnkTD is disabled
        ' whatever giVB_AllowImport holds.
        If Session("giVB_AllowAddNew") = False Then
            lnkTD.Enabled = False
        Else
            lnkTD.Enabled = Session("giVB_AllowImport")
        End If

        txtBillNo.Text = ff_getVBNum(fs_VBInvNumFull, False)
        txtDate.Text = Today.ToShortDateString
        ' The due date defaults to today plus 30 calendar days and uses the same short date format
        ' as txtDate.
        Dim ldt_date As Date = DateAdd(DateInterval.Day, 30, Today)
        txtDueDate.Text = ldt_date.ToShortDateString
        lnklistProjJournal.Enabled = False
        gridVendorBillsItems.SelectedIndex = -1
        ' Clearing the selected row GUIDs keeps fp_SaveChanges from deleting the ExpenseLog or
        ' TimeEntry row of a line item selected earlier.
        Session("ls_GridGuid") = Nothing
        Session("ls_GridVBGuid") = Nothing

        fp_AllowApprovedEdit(True)

        HideControls("Hide Grid")
        lnkClose.Text = "Close"
        pnlVBItemDetails.Style.Add("display", "none")
        LblDetails.Visible = False
        hrDetails.Style.Add("visibility", "hidden")
        txtChangeBillNo.Visible = False
        chkChangeBillNo.Visible = False
        chkChangeBillNo.Checked = False
        txtBillNo.Visible = True
        Call fp_GetVendorBillIDJetSql("")
        lblRows.Style.Add("display", "none")
        ddRows.Style.Add("display", "none")
        lnkAttachFiles.Enabled = False
        lnkAttachFiles.Visible = False
        lblBalanceValue.Visible = False
        lblBalanceDisplay.Visible = False
        lnkUpdateVB.Visible = False
        lnkUpdateVB.Enabled = False
        lblTotalVBAmount.Text = ""


        mdlWebUI.SetVisibilityCssStyle(gridVBAccounts, False)

        ' The class table is loaded only once and is then carried in ViewState through later
        ' postbacks.
        If ViewState("ClassIDTable") Is Nothing Then
            ViewState("ClassIDTable") = mdlGProc.gf_GetClassTable(False)
        End If

    End Sub

#Region "Save"

    Protected Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        fp_New()
    End Sub

    ''' <summary>
    ''' Order matters: clear, then apply the new-mode defaults, then drop the bill number box
    ''' attributes, then refill the lists and reset the account grid.
    ''' </summary>
    Private Sub fp_New()

        Session("NewMode") = True
        lnkAttachmentItems.Visible = False
        fp_ClearControls()
        fp_ClickNew()

        ' Strips client key, blur and autocomplete attributes from the bill number box so a new
        ' bill starts without them.
        txtBillNo.Attributes.Remove("onkeyup")
        txtBillNo.Attributes.Remove("autocomplete")
        txtBillNo.Attributes.Remove("onblur")
        txtVendorID.Enabled = True
        imgListVendorID.Visible = True
        fp_isAddNewMode("E")

        lnkNew.Enabled = Session("giVB_AllowAddNew")
        fp_FillList()
        fp_FillActExpItems()
        ' Resets the account rows and hides their section, so a new bill starts with no visible
        ' account lines.
        ResetVBAccountGrid()
        mdlWebUI.SetVisibilityCssStyle(divVBAccount, False)

    End Sub

    ''' <summary>
    ''' Saves the current bill and its selected line. pExitSave is set True only for a missing
    ''' vendor or bill number, or when lblnIsActi comes back True. The other early exits (closed,
    ''' blank bill, closing date, no permission) leave it False, so fp_SaveVendorBill goes on and
    ''' clears the line.
    ''' </summary>
    Private Sub fp_SaveChanges(Optional ByRef pExitSave As Boolean = False)

        Dim lblnIsEmp As Boolean
        Dim lblnIsActi As Boolean
        Dim ls_DeleteLog As String = String.Empty
        Dim lrsDelete As String = String.Empty
        Dim lblnIsDel As Boolean = False
        Dim lblnExists As Boolean = False
        Dim ls_VendorLabel As String = ""
        Dim ls_Vendor_Label As String = ""

        Dim ls_ProjLabel As String = ""
        Dim ls_Proj_Label As String = ""

        lblnIsEmp = False
        lblnIsActi = False

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Check whether Proj and Activ are valid or not. If valid (or not blank) then load the associated currency for the projact.
        ' It is possible that Proj and Activ values are blank but still they will have associated currency.
        ' Return true if Proj or activ are invalid
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If (txtVendorID.Text.Trim = "" Or txtBillNo.Text.Trim = "") Then
            ' IIf evaluates both branches. With no custom label the text is "Vendor Id"; with a
            ' custom label such as "Supplier" it becomes "Supplier Id".
            ls_Vendor_Label = IIf(Session("VNDRCustonLabel") = "", "Vendor Id", Session("VNDRCustonLabel") & " Id")
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','Please Enter " & ls_Vendor_Label & " and Bill No '); </script>")
            pExitSave = True
            ' Kept in ViewState so that lnkSave_Click leaves NewMode True after this early exit.
            ViewState("blnExitSave") = pExitSave
            hdnInnerTabSel.Value = "ItemsNew"
            Exit Sub
        End If

        If blnIsClosed Then Exit Sub

        If lblnIsEmp Then
            pExitSave = True
            Exit Sub
        End If

        ' A blank project or activity makes this an account-only bill. It is validated first, the
        ' bill header is written, the AP rows are inserted, and the whole bill is deleted when
        ' every account row turned out to be deleted.
        If txtProj.Text = "" Or txtActivity.Text = "" Then
            ls_Proj_Label = IIf(Session("gs_Project_CusLabels_0") = "", "Project Id", Session("gs_Project_CusLabels_0") & " Id")
            ls_ProjLabel = IIf(Session("Activity_CustomLabel") = "", "Activity Id", Session("Activity_CustomLabel") & " Id")

            ' Cleared first so that only the validation pass below can set BlankVB.
            ViewState("BlankVB") = Nothing
            fp_AccountPayableInsert(True)
            ' Stops here when validation found a blank bill, before any header or AP row is
            ' written.
            If ViewState("BlankVB") = True Then Exit Sub
            fp_AddinVendorBillTable(lblnIsActi)
            fp_AccountPayableInsert(False)

            If ViewState("AllAccountLineItemsDeleted") = True Then
                fp_DeleteWholeBill()
            End If
            ViewState("BlankVB") = Nothing
            Exit Sub
        End If

        fp_AddinVendorBillTable(lblnIsActi)

        If lblnIsActi Then
            pExitSave = True
            Exit Sub
        End If

        ' If the selected line's date is on or before the session closing date, the AP rows are
        ' still written, but the line item is not saved and an alert is shown.
        If gridVendorBillsItems.SelectedIndex <> -1 Then
            Dim lintColIndex As Integer = mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "dDate")

            If CDate((gridVendorBillsItems.SelectedItem.Cells(lintColIndex).Text).Trim) <= Session("gs_ClosingDate") Then
                fp_AccountPayableInsert(False)
                Page.ClientScript.RegisterStartupScript(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','Cannot Update! ,Line item date cannot be older than the closing date.'); </script>")
                Exit Sub
            End If
        End If

        Dim lintPrincipalStatusIndex As Integer
        Dim pblnIsPrincipal As Boolean
        pblnIsPrincipal = False
        Dim ls_Guid As String
        'New assignment grid checking

        If gridVendorBillsItems.SelectedIndex <> -1 Then
            ' A selected line with status "P" or "L" counts as principal. Its old ExpenseLog or
            ' TimeEntry row is then not deleted before the line is added again. Only the "P"
            ' comparison trims the cell text.
            lintPrincipalStatusIndex = mdlWebUI.GetDataGridBoundColumnIndexByName(gridVendorBillsItems, "BillStatus")
            If Not IsNothing(gridVendorBillsItems.SelectedItem.Cells(lintPrincipalStatusIndex).Text.Replace("&nbsp;", "")) Then
                If gridVendorBillsItems.SelectedItem.Cells(lintPrincipalStatusIndex).Text.Trim = "P" Or gridVendorBillsItems.SelectedItem.Cells(lintPrincipalStatusIndex).Text = "L" Then
                    pblnIsPrincipal = True
                End If
            End If
        End If


        ' A non-empty result is the condition used below for deleting the previously stored row of
        ' the selected line.
        ls_Guid = mdlGProc.gf_IsGuidMalformed(Session("ls_GridGuid"))

        ' Checked lines go through fp_AddNew2TE, unchecked ones through fp_AddNew2EL. When the
        ' edited line came from the other table (fs_isService says so), its old row is deleted
        ' first by ls_GridGuid.
        If chkdServiceOrExp.Checked = True Then
            If Session("fs_isService") = "False" Then   ' Need to insert into expenselog for edit row only

                Try

                    'Delete statement is updated to execute queries in Jet as well as SQL.
                    If IsNothing(Session("ls_GridGuid")) Then
                        Session("ls_GridGuid") = ""
                    End If
                    ' Under JET the GUID is written inside braces in the string literal; other
                    ' providers get the bare GUID text.
                    If Session("gs_DataProvider") = "JET" Then
                        ls_DeleteLog = "DELETE FROM ExpenseLog WHERE ELID='{" & Session("ls_GridGuid").ToString & "}'"
                    Else
                        ls_DeleteLog = "DELETE FROM ExpenseLog WHERE ELID='" & Session("ls_GridGuid").ToString & "'"
                    End If

                    If Not pblnIsPrincipal = True Then

                        If Not ls_Guid = "" Then
                            ' The update permission is checked only when an existing row would be
                            ' deleted. Denial stops the save before anything is written.
                            If Session("giVB_AllowUpdate") = False Then
                                Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You don\'t have permission to Update Record, Please contact your System Administrator.'); </script>")
                                Exit Sub
                            Else
                                lrsDelete = gf_ExecuteQuery(Session("CnGlobal"), ls_DeleteLog)
                                ' A non-empty result from gf_ExecuteQuery clears ls_GridVBGuid.
                                If lrsDelete <> "" Then
                                    Session("ls_GridVBGuid") = ""
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The error is logged and not rethrown, so the line is still added below.
                    mdlGProc.gp_LogExceptionHandler(ex, False, "")
                End Try
            End If

            Dim con As System.Data.OleDb.OleDbConnection
            con = System.Web.HttpContext.Current.Session("cnGlobal")
            ' The setting defaults to "0", so CBool gives False and the line is added
            ' unconditionally. When the setting is on, the line is added only when
            ' gf_AllowTimeExpAfterProjectStartDate returns False, the same result that
            ' lnkSave_Click treats as allowed.
            Dim settingsName As String = "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD"
            Dim sval As String = mdlGProc.gf_GetSettings(con, settingsName, "0", False, "", False)
            If CBool(sval) Then
                Dim projId As String = txtProj.Text
                Dim entrydate = txtDate.Text
                If (Not mdlGProc.gf_AllowTimeExpAfterProjectStartDate(projId, entrydate)) Then
                    fp_AddNew2TE(pblnIsPrincipal)
                End If
            Else
                fp_AddNew2TE(pblnIsPrincipal)
            End If
        Else

            If Session("fs_isService") = "True" Then
                Try
                    'Delete statement is updated to execute queries in Jet as well as SQL.
                    If IsNothing(Session("ls_GridGuid")) Then
                        Session("ls_GridGuid") = ""
                    End If
                    If Session("gs_DataProvider") = "JET" Then
                        ls_DeleteLog = "DELETE FROM TimeEntry WHERE TEID='{" & Session("ls_GridGuid").ToString & "}'"
                    Else
                        ls_DeleteLog = "DELETE FROM TimeEntry WHERE TEID='" & Session("ls_GridGuid").ToString & "'"
                    End If
                    If Not pblnIsPrincipal = True Then
                        If Not ls_Guid = "" Then
                            ' Unlike the expense branch, this permission check is skipped in new
                            ' mode.
                            If Session("giVB_AllowUpdate") = False AndAlso Not Session("NewMode") = True Then
                                Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You don\'t have permission to Update Record, Please contact your System Administrator.'); </script>")
                                Exit Sub
                            Else
                                lrsDelete = gf_ExecuteQuery(Session("CnGlobal"), ls_DeleteLog)
                                If lrsDelete <> "" Then
                                    Session("ls_GridVBGuid") = ""
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    mdlGProc.gp_LogExceptionHandler(ex, False, "")
                End Try
            End If

            Dim con As System.Data.OleDb.OleDbConnection
            con = System.Web.HttpContext.Current.Session("cnGlobal")
            Dim settingsName As String = "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD"
            Dim sval As String = mdlGProc.gf_GetSettings(con, settingsName, "0", False, "", False)
            If CBool(sval) Then
                Dim projId As String = txtProj.Text
                Dim entrydate = txtDate.Text
                If (Not mdlGProc.gf_AllowTimeExpAfterProjectStartDate(projId, entrydate)) Then
                    fp_AddNew2EL(pblnIsPrincipal)
                End If
            Else
                fp_AddNew2EL(pblnIsPrincipal)
            End If

        End If

        ' Once saved, the vendor can't be changed: the box is disabled and the picker's click
        ' returns false.
        txtVendorID.Enabled = False
        imgListVendorID.Attributes.Add("onclick", "javascript:return false;")
        ' The AP rows are written again after the line item, using the current account table in
        ' ViewState.
        fp_AccountPayableInsert(False)

        Try
            ' A failure to write the event log is ignored, so it never fails a save that already
            ' happened.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Vendor Bills", "New", txtVendorID.Text)
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' With validateOnly True it only detects a blank bill, setting BlankVB and blnExitSave and
    ''' showing an alert, and then returns. Otherwise it also writes the account rows to the AP
    ''' tables and records whether all of them were deleted. The ENT flavor adds an account row
    ''' first.
    ''' </summary>
    Private Sub fp_AccountPayableInsert(Optional validateOnly As Boolean = False)

        If hdnProdFlavor.Value = "ENT" Then
            AddNewAccountRow(False, False)
        End If

        Dim dtSource As DataTable
        dtSource = ViewState("fdt_AccountsSource")

        ' Null columns are removed only when editing an existing bill that has at least one
        ' account row.
        If dtSource.Rows.Count >= 1 And Session("NewMode") = False Then
            RemoveNullColumnFromDataTable(dtSource)
        End If

        If validateOnly OrElse Session("NewMode") = True Then
            ' One row whose AccountID is empty (& "" turns DBNull into "") marks a blank bill when
            ' project or activity is blank, the page is in new mode and no line items exist. In
            ' any other case that blank row is only deleted, so it is not saved.
            If dtSource.Rows.Count = 1 Then
                'Do not try to delete a row that is already deleted.
                'If user just clicks new and hits the save button, then blank row should not be saved
                If dtSource.Rows(0).RowState <> Data.DataRowState.Deleted AndAlso dtSource.Rows(0)("AccountID") & "" = "" AndAlso (txtProj.Text = "" Or txtActivity.Text = "") AndAlso Session("NewMode") = True AndAlso gridVendorBillsItems.Items.Count = 0 Then
                    hdnInnerTabSel.Value = "ItemsNew"
                    ViewState("BlankVB") = True

                    fp_VisibleItemPanel(True, "ItemsEdit")

                    Session("NewMode") = True
                    ViewState("blnExitSave") = True
                    Alert.Show("Cannot save a blank Vendor Bill", "alert", False, "MID", "Information")
                ElseIf dtSource.Rows(0).RowState <> Data.DataRowState.Deleted AndAlso dtSource.Rows(0)("AccountID") & "" = "" Then
                    dtSource.Rows(0).Delete()
                End If
            ElseIf dtSource.Rows.Count = 0 Then
                ' With no account rows, the bill is blank only when the item grid is empty too.
                If gridVendorBillsItems.Items.Count = 0 Then
                    hdnInnerTabSel.Value = "ItemsNew"
                    ViewState("BlankVB") = True
                    fp_VisibleItemPanel(True, "ItemsEdit")
                    Session("NewMode") = True
                    ViewState("blnExitSave") = True
                    Alert.Show("Cannot save a blank Vendor Bill", "alert", False, "MID", "Information")
                End If
            End If

            ' In new mode with validateOnly False these checks still run, and execution goes on to
            ' the insert below.
            If validateOnly Then Return

        End If


        ' Rows in the Deleted state are passed along with the rest, so the insert step receives
        ' deletions as well as new and changed rows.
        gp_InsertVBIntoAPTables(ViewState("VendorBillGuidID"), PayeeType.VENDOR, dtSource)

        'Deleting a blank row in accounts should be treated as all the account items deleted
        If dtSource.Rows.Count = 1 AndAlso dtSource.Rows(0).RowState = DataRowState.Deleted AndAlso gridVendorBillsItems.Items.Count = 0 Then
            ViewState("AllAccountLineItemsDeleted") = True
        Else
            ViewState("AllAccountLineItemsDeleted") = False
        End If

    End Sub

#End Region
    ''' <summary>
    ''' For an existing bill, lnkUpdateVB_Click runs first with null arguments, before any of the
    ''' checks below.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click


        If Not ViewState("VendorBillGuidID") Is Nothing AndAlso ViewState("VendorBillGuidID") <> "" Then
            lnkUpdateVB_Click(Nothing, Nothing)
        End If

        Dim con As System.Data.OleDb.OleDbConnection
        con = System.Web.HttpContext.Current.Session("cnGlobal")
        Dim settingsName As String = "FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD"
        Dim sval As String = mdlGProc.gf_GetSettings(con, settingsName, "0", False, "", False)
        If CBool(sval) Then
            Dim projId As String = txtProj.Text
            Dim entrydate = txtDate.Text
            ' True from this function means the entry date is before the project start date, so
            ' the save is blocked.
            If (mdlGProc.gf_AllowTimeExpAfterProjectStartDate(projId, entrydate)) Then
                Alert.Show("You cannot enter date before Project start date.", "alert", False, "MID", "Information")
                Exit Sub
            End If
        End If

        If fp_CheckIsPaymentAppliedVB() = True Then
            hdnIsPaymentAplied.Value = "True"
            Exit Sub
        Else
            hdnInnerTabSel.Value = "Items"
            fp_SaveVendorBill()
            ' NewMode follows blnExitSave, so a save that stopped early keeps the page in new
            ' mode.
            If ViewState("blnExitSave") = True Then
                Session("NewMode") = True
            Else
                Session("NewMode") = False
            End If
            ' The bill details are reloaded even when the save stopped early.
            fp_VBDetails(ViewState("VendorBillGuidID"))
            lnkSave.Enabled = True
        End If


    End Sub

    ''' <summary>
    ''' Returns True when the count query returns anything other than the text "0", for example "2".
    ''' </summary>
    Protected Function fp_CheckIsPaymentAppliedVB() As Boolean

        Dim strSQLEventLog As String
        Dim lstrCnt As String
        ' This counts every AP transaction on this bill other than the bill's own rows (as the
        ' delete's check does). Any such row blocks the save.
        strSQLEventLog = "SELECT COUNT(*) FROM APTransactionDetails WHERE TransactionType<>" & enumTransactionType.VBPaymentAmount & _
            "  AND TransactionType<>" & enumTransactionType.ERDebitOrCreditVB & "  AND   TransactionType<>" & enumTransactionType.APCreditsClaimed & _
            "  AND VendorBillID = "

        ' SQL Server gets the GUID as a braced string literal; other providers get the ODBC {guid
        ' {...}} escape form.
        If (Session("gs_DataProvider") = "SQL") Then
            strSQLEventLog = strSQLEventLog + ("'{" & ViewState("VendorBillGuidID_AsString") & "}' ")
        Else
            strSQLEventLog = strSQLEventLog + ("{guid {" & ViewState("VendorBillGuidID_AsString") & "}} ")
        End If
        strSQLEventLog = strSQLEventLog & ";"
        lstrCnt = gf_ExecuteQueryScalar(strSQLEventLog, Session("cnGlobal"))
        If lstrCnt <> "0" Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Stops only when fp_SaveChanges sets the exit flag. VendorBillGuidID_AsString must hold a
    ''' valid GUID, because Guid.Parse throws on Nothing or malformed text. An empty GUID skips the
    ''' grid refills.
    ''' </summary>
    Private Sub fp_SaveVendorBill()

        Dim lblnExitSave As Boolean = False
        fp_SaveChanges(lblnExitSave)

        If lblnExitSave Then
            Exit Sub
        End If

        'Clear the current line item values in vendor bill item grid
        fp_ClearLineItem()

        lnkNew.Enabled = Session("giVB_AllowAddNew")
        lnkSubmit.Enabled = Session("giVB_AllowSubmit")
        Dim ls_DetailesGuidID As String = Nothing

        ls_DetailesGuidID = ViewState("VendorBillGuidID_AsString")
        If Not System.Guid.Parse(ls_DetailesGuidID) = Guid.Empty Then

            Call fp_fillGridVendorBillItems(ls_DetailesGuidID, 0)
            'Filling the Previous VB consolidated grid. 
            Call fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, "", ddRows.SelectedItem.Value)
            Call fp_fillAccountsGrid(ls_DetailesGuidID)

        End If
    End Sub

    ''' <summary>
    ''' Counts bills that have the same BillNumber, doubling single quotes so that O'Neil is matched
    ''' as O''Neil. A count above zero shows a duplicate alert and returns True.
    ''' </summary>
    Private Function ff_IsDuplicateVBID(ByVal NewEmpID As String) As Boolean

        Dim lstrCnt As Double
        Dim lsSQL As String

        lsSQL = "SELECT COUNT(*) FROM VendorBill WHERE BillNumber='" & Replace(NewEmpID, "'", "''") & "';"
        lstrCnt = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"), "Double")
        If lstrCnt > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You have entered a duplicate Bill ID. Bill ID must be a unique value.'); </script>")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' CDate parses the entered text, which throws if it is not a date, and concatenation turns it
    ''' back into text in the current culture's format. JET gets " #date#, " and other providers get
    ''' "'date',".
    ''' </summary>
    Private Function VBill_Date() As String
        ls_VBdate = txtDate.Text.Trim
        If UCase(Session("gs_DataProvider")) = "JET" Then

            ls_VBdate = " #" & CDate(ls_VBdate) & "#, "
        Else
            ls_VBdate = "'" & CDate(ls_VBdate) & "',"
        End If
        Return ls_VBdate
    End Function
End Class
