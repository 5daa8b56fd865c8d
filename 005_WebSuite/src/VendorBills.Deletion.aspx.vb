' Deletes vendor bills and their line items, and supports the vendor bill page with report
' printing, resetting the line-item editor and setting defaults when the vendor changes.
' btnDel_Click checks session permissions and then calls fp_DeleteLineItem. That method deletes
' the whole bill through fp_DeleteBill when the grid holds its only item and no real account row
' exists; otherwise it deletes just the selected TimeEntry or ExpenseLog row. The bill and the
' selected row are identified by ViewState("VendorBillGuidID_AsString") and by the session keys
' ls_GridGuid and ls_GridVBGuid, which must be set before these handlers run. Statements that
' filter by GUID are built in two syntaxes, chosen from Session("gs_DataProvider").
Imports System.Web.UI
Imports BQAccounting2017
Imports BQTimeLock2017Netx64
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Configuration.ConfigurationManager
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.HttpContext
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class frmVendorBills
    Inherits BasePage

#Region " Subs & Functions "
    ''' <summary>
    ''' Deletes the bill whose GUID is in ViewState, working from children to parent. Time and
    ''' expense entries are deleted or unlinked, received purchase-order rows are unlinked, detail
    ''' rows are deleted, and only then the VendorBill header. AP-table cleanup, workflow removal
    ''' and the ID-history record run only when the header delete reports affected rows. Any
    ''' exception is logged and swallowed, so the caller gets no signal of success or failure.
    ''' </summary>
    Protected Sub fp_DeleteBill()
        Dim lsSQL As String = ""
        Dim lsID As String
        Dim rowCount As Integer
        Dim blnTE As Boolean
        Dim blnEL As Boolean
        Dim strLogFileLocation As String = ""

        Try
            ' Having GUID for selected Vend Bill, Delete Bill
            lsID = ViewState("VendorBillGuidID_AsString")
            ' The GUID check returns a string, and an empty result ends the method before any
            ' statement is executed.
            If gf_IsGuidMalformed(ViewState("VendorBillGuidID_AsString")) = "" Then Exit Sub

            ' If either permission lookup throws, its flag stays False, and the matching entries
            ' are then only unlinked, never deleted, even when the checkbox asks for deletion.
            Try
                blnTE = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 2)
                blnEL = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 2)
            Catch oExcept3 As Exception

            End Try

            ' This branch writes the GUID as quoted '{guid}' text and dates in quotes. The Else
            ' branch uses the {guid {...}} literal and #date# delimiters of the other provider.
            If Session("gs_DataProvider") = "SQL" Then
                ' When checked and permitted, unposted entries are deleted. The unconditional
                ' update that follows unlinks whatever survived, so no remaining entry keeps
                ' pointing at the removed bill.
                If chk_DeleteTEndEXP_OnVendorBillDelelete.Checked = True Then
                    ' Delete all T&E line items from a selected bill
                    ' This deletion is independent of billStatus (uninvoice
                    ' bills cannot be posted)
                    If blnTE = True Then
                        lsSQL = "DELETE FROM TimeEntry "
                        lsSQL = lsSQL & "WHERE VendorBillID = "
                        lsSQL = lsSQL & "'{" & lsID & "}' "
                        ' Only entries with a null, 'L' or 'N' status and no TransactionID are
                        ' deleted. For example, an entry with TEBillStatus 'P' or a non-null
                        ' TransactionID survives here and is only unlinked by the next statement.
                        lsSQL = lsSQL & "AND (TEBillStatus IS NULL OR TEBillStatus = 'L' OR TEBillStatus = 'N') "
                        lsSQL = lsSQL & " AND (TransactionID IS NULL);"
                        gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                    End If
                    ' Runs whether or not the delete above ran, clearing the bill link on every
                    ' remaining time entry.
                    lsSQL = "UPDATE TimeEntry SET VendorBillID=NULL WHERE VendorBillID ='{" & lsID & "}';"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                    ' Delete all T&E line items from a selected bill
                    ' This deletion is independent of billStatus (uninvoice
                    ' bills cannot be posted)

                    If blnEL = True Then
                        lsSQL = "DELETE FROM ExpenseLog "
                        lsSQL = lsSQL & "WHERE VendorBillID = "
                        lsSQL = lsSQL & "'{" & lsID & "}' "
                        lsSQL = lsSQL & "AND (ELBilled IS NULL OR ELBilled = 'L' OR ELBilled = 'N') "
                        lsSQL = lsSQL & " AND (TransactionID IS NULL);"
                        gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                    End If
                    ' Surviving expense rows are also set to Reimbursable=0 in this branch, while
                    ' the other provider's branch clears APTransactionID instead.
                    lsSQL = "UPDATE ExpenseLog SET Reimbursable=0, VendorBillID=NULL WHERE VendorBillID ='{" & lsID & "}';"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                Else
                    ' just Update the associated T&E /Exp list Items. Do not permanently  Delete them.
                    ' Delete all T&E line items from a selected bill
                    ' This deletion is independent of billStatus (uninvoice
                    ' bills cannot be posted)
                    lsSQL = "UPDATE TimeEntry SET VendorBillID=NULL WHERE VendorBillID ='{" & lsID & "}';"
                    ' With the checkbox cleared, nothing is deleted; time entries only lose their
                    ' bill link.
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                    lsSQL = "UPDATE ExpenseLog SET Reimbursable=0, VendorBillID=NULL WHERE VendorBillID ='{" & lsID & "}';"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                End If

                ' LastUpdated is stamped with the current UTC time formatted by MakeUSDATE, quoted
                ' as a string for this provider.
                lsSQL = "UPDATE PurchaseOrderReceived SET VendorBillID=NULL, LastUpdated='" & MakeUSDATE(DateTime.UtcNow, True) & "' WHERE VendorBillID ='{" & lsID & "}';"
                gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                ' Detail rows are removed before the header so that no detail row is left
                ' referring to a missing bill.
                gf_ExecuteQuery(Session("cnGlobal"), "Delete FROM VendorBillDetails WHERE VendorBillID ='{" & lsID & "}';")
                ' To delete the Bill header  
                lsSQL = "DELETE FROM VendorBill "
                lsSQL = lsSQL & "WHERE VendorBillID = "
                lsSQL = lsSQL & "'{" & lsID & "}' "

                ' The result is treated as an affected-row count. Zero means no header matched, so
                ' AP, workflow and history cleanup are skipped.
                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL) > 0 Then
                    gp_DeleteVBFromAPTables(lsID)
                    gf_DeleteFromWorkFlow(lsID, True, Nothing, "11")
                    gp_ChangeIDHistoryAddRecord(1, "VendorBill", lsID, lsID, Session("gs_UserID").ToString)
                End If

            Else
                ' The same sequence as the SQL branch, with the other provider's literal syntax.
                If chk_DeleteTEndEXP_OnVendorBillDelelete.Checked = True Then
                    'Delete all T&E line items from a selected bill
                    'This deletion is independent of billStatus (uninvoice
                    'bills cannot be posted)
                    If blnTE = True Then
                        lsSQL = "DELETE FROM TimeEntry "
                        lsSQL = lsSQL & "WHERE VendorBillID = "
                        lsSQL = lsSQL & "{guid {" & lsID & "}} "
                        lsSQL = lsSQL & "AND (TEBillStatus IS NULL OR TEBillStatus = 'L' OR TEBillStatus = 'N') "
                        lsSQL = lsSQL & " AND (TransactionID IS NULL);"
                        gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                    End If

                    lsSQL = "UPDATE TimeEntry SET VendorBillID=NULL WHERE VendorBillID = {guid {" & lsID & "}};"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)


                    'Delete all T&E line items from a selected bill
                    'This deletion is independent of billStatus (uninvoice
                    'bills cannot be posted)

                    If blnEL = True Then
                        lsSQL = "DELETE FROM ExpenseLog "
                        lsSQL = lsSQL & "WHERE VendorBillID = "
                        lsSQL = lsSQL & "{guid {" & lsID & "}} "
                        lsSQL = lsSQL & "AND (ELBilled IS NULL OR ELBilled = 'L' OR ELBilled = 'N') "
                        lsSQL = lsSQL & " AND (TransactionID IS NULL);"
                        gf_ExecuteQuery(Session("cnGlobal"), lsSQL)
                    End If

                    ' In this branch surviving expense rows have APTransactionID cleared, and
                    ' Reimbursable is left as it is.
                    lsSQL = "UPDATE ExpenseLog SET VendorBillID=NULL,APTransactionID=NULL WHERE VendorBillID ={guid {" & lsID & "}};"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                Else

                    'just Update the associated T&E /Exp list Items. Do not permanently  Delete them.
                    'Delete all T&E line items from a selected bill
                    'This deletion is independent of billStatus (uninvoice
                    'bills cannot be posted)
                    lsSQL = "UPDATE TimeEntry SET VendorBillID=NULL,APTransactionID=NULL WHERE VendorBillID = {guid {" & lsID & "}};"
                    ' Unlike the SQL branch, unlinking here also clears APTransactionID on time
                    ' entries.
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                    lsSQL = "UPDATE ExpenseLog SET VendorBillID=NULL,APTransactionID=NULL WHERE VendorBillID ={guid {" & lsID & "}};"
                    gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                End If

                ' The #...# delimiters mark the date literal for this provider, where the SQL
                ' branch uses quotes.
                lsSQL = "UPDATE PurchaseOrderReceived SET VendorBillID=NULL, LastUpdated=#" & MakeUSDATE(DateTime.UtcNow, True) & "#  WHERE VendorBillID = {guid {" & lsID & "}};"
                gf_ExecuteQuery(Session("cnGlobal"), lsSQL)

                ' Detail rows go before the header, as in the SQL branch.
                gf_ExecuteQuery(Session("cnGlobal"), "Delete FROM VendorBillDetails WHERE VendorBillID = {guid {" & lsID & "}};")
                ' To delete the Bill header  
                lsSQL = "DELETE FROM VendorBill "
                lsSQL = lsSQL & "WHERE VendorBillID = "
                lsSQL = lsSQL & "{guid {" & lsID & "}} "

                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL) > 0 Then
                    gp_DeleteVBFromAPTables(lsID)
                    gf_DeleteFromWorkFlow(lsID, True, Nothing, "11")
                    gp_ChangeIDHistoryAddRecord(1, "VendorBill", lsID, lsID, Session("gs_UserID").ToString)
                End If
            End If

            ' Stores the bill GUID, not its bill number, under this key.
            ViewState("VBNumberDeletd") = lsID

            ' rowCount is filled by reference. When linked files exist, a client-side confirm is
            ' queued telling the user that the links will be removed.
            gf_GetLinkFilesCount(7, lsID, rowCount)
            If rowCount > 0 Then
                BQJavaScriptGlobalLib.Confirm("There are one or more files linked." + "\n" + _
                "The links to the file(s) will be removed. ", "hid_f", CStr(Session("VNDRCustonLabel") & "Bill"), "Ok", "Cancel", "false")
            End If


        Catch ex As Exception
            ' The exception is logged and not rethrown, so the calling code continues as though
            ' the delete had finished.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Picks the page mode after a delete. The first BillNumber returned is concatenated with "" so
    ''' that a null or missing value becomes an empty string. A non-empty value moves to
    ''' previous-mode navigation; otherwise the New link handler is invoked with null arguments to
    ''' start a new bill.
    ''' </summary>
    Private Sub fp_setPreviousOrNewModeOnBillNODelete()
        If gf_ExecuteQueryScalar("select top 1 BillNumber from VendorBill ", Session("cnGlobal")) & "" <> "" Then
            fp_SetPreviousMode()
        Else
            lnkNew_Click(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Two gates run in order. Without edit-approved rights, a bill whose ApprovalStatusVB is "2"
    ''' cannot be changed. Update rights are then required before fp_DeleteLineItem runs. Both
    ''' refusals show the same modal alert.
    ''' </summary>
    Protected Sub btnDel_Click(sender As Object, e As ImageClickEventArgs)
        If Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have permission to delete items, please contact your Administrator'); </script>")
            Exit Sub
        End If

        If Session("giVB_AllowUpdate") = True Then
            fp_DeleteLineItem()
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have permission to delete items, please contact your Administrator'); </script>")
        End If
    End Sub
    ''' <summary>
    ''' Chooses between deleting the whole bill and deleting one item. The whole bill is deleted
    ''' when the first grid page shows exactly one item and fp_VBAssociatedAccount returns False;
    ''' otherwise only the selected row's record is deleted. Both paths refuse dates on or before
    ''' the session closing date.
    ''' </summary>
    Protected Sub fp_DeleteLineItem()
        'This Delete event will delete the T&E or Exp entry if only one Item in the bill else Delete the LineItem

        Dim strSql As String
        Dim sType As String
        Dim lsID As String
        Dim blnBilled As Boolean
        Dim s_warning As String
        Try
            ' ls_GridGuid identifies the selected line item; when it is absent, neither path runs.
            If Session("ls_GridGuid") Is Nothing Then Exit Sub
            strSql = ""

            'Having only One GridItem available, then Delete the header record(Bill details)
            If gridVendorBillsItems.Items.Count = 1 AndAlso gridVendorBillsItems.CurrentPageIndex = 0 AndAlso fp_VBAssociatedAccount() = False Then

                ' The bill date comes from the session and is compared with the closing date; an
                ' equal date is also refused.
                If CDate(Session("ls_VbDate")) <= Session("gs_ClosingDate") Then
                    Page.ClientScript.RegisterStartupScript(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','Vendor Bill with date prior to the closing date cannot be deleted..'); </script>")
                    Exit Sub
                End If

                ' Missing delete rights end the method here without any alert.
                If Session("giVB_AllowDelete") = False Then Exit Sub

                ' fp_DeleteBill reads the bill GUID from ViewState, not from the grid.
                fp_DeleteBill()

                ' The GUID is read again after the delete, so the grid refill shows the bill's
                ' now-empty item list.
                lsID = CStr(ViewState("VendorBillGuidID_AsString"))
                ' Refresh the Grid, After deleting the THE or Exp Entry from the Bill
                fp_fillGridVendorBillItems(lsID, gridVendorBillsItems.CurrentPageIndex)
                fp_ClearLineItem()

                ' Header fields are cleared, since the bill they described was deleted.
                txtBillNo.Text = ""
                txtVendorID.Text = ""
                txtMemo.Text = ""
                txtReference.Text = ""
                txtBillNo.Enabled = False
                Exit Sub

            Else 'If more than One Bill Item is there, Then Delete only the Item.

                ' If selected item period has been closed, do not delete this item
                Dim pCell As TableCellCollection = gridVendorBillsItems.SelectedItem.Cells

                ' The date is taken from the selected row's dDate cell, which gp_GetCellIndex
                ' locates by column name. Text that is not a date makes CDate throw, and the outer
                ' Catch logs it.
                If CDate(pCell(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "dDate")).Text.Trim) <= Session("gs_ClosingDate") Then
                    Page.ClientScript.RegisterStartupScript(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','Line item with date prior to the closing date cannot be deleted..'); </script>")
                    Exit Sub
                End If

                Try
                    blnBilled = False
                    ' The user ID SUPERVISOR skips the status check. For other users, a BillStatus
                    ' of 'P' or 'L' blocks the delete, while an empty or any other status allows
                    ' it.
                    If Session("gs_UserID") <> "SUPERVISOR" Then
                        If gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text.Trim <> "" Then
                            'If selected item bill status is P or L (Locked), then do not allow to delete the item.
                            If gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text.Trim = "P" Or _
                                gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text.Trim = "L" Then
                                blnBilled = True
                            End If
                        End If
                        If blnBilled = True Then
                            Dim s_Message As String
                            s_Message = "You cannot delete billed Line Item,Please! contact administrator."
                            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript>BRINOMEXShowModalAlert('Vendor Bill','" + s_Message + "'); </script>")
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    ' An error while reading the status cells is logged, and execution continues
                    ' to the delete below.
                    gp_LogExceptionHandler(ex, False, "")
                End Try

                'Delete all child records
                s_warning = gf_IsGuidMalformed(Session("ls_GridGuid"))
                ' The delete runs only when the GUID check returns a non-empty string. The
                ' checkbox picks the table: checked means TimeEntry, unchecked means ExpenseLog.
                If s_warning <> "" Then
                    sType = ""
                    If chkdServiceOrExp.Checked = True Then 'if Service
                        sType = "TimeEntry"
                        ' This test is against "JET", so any other provider value gets the
                        ' quoted-string GUID form.
                        If Session("gs_DataProvider") = "JET" Then
                            strSql = "DELETE FROM TimeEntry WHERE TEID="
                            strSql = strSql & "{guid {" & Session("ls_GridGuid").ToString & "}} "
                            ' The TransactionID IS NULL filter leaves posted entries in place;
                            ' such a row yields zero affected rows.
                            strSql = strSql & " AND (TransactionID IS NULL);"
                        Else
                            strSql = "DELETE FROM TimeEntry WHERE TEID="
                            strSql = strSql & "'{" & Session("ls_GridGuid").ToString & "}'"
                            strSql = strSql & " AND (TransactionID IS NULL);"
                        End If
                    ElseIf chkdServiceOrExp.Checked = False Then 'if Expense 
                        sType = "ExpenseLog"
                        If Session("gs_DataProvider") = "JET" Then
                            strSql = "DELETE FROM ExpenseLog WHERE ELID="
                            strSql = strSql & "{guid {" & Session("ls_GridGuid").ToString & "}} "
                            strSql = strSql & " AND (TransactionID IS NULL);"
                        Else
                            strSql = "DELETE FROM ExpenseLog WHERE ELID="
                            strSql = strSql & "'{" & Session("ls_GridGuid").ToString & "}'"
                            strSql = strSql & " AND (TransactionID IS NULL);"
                        End If
                    End If
                    Dim LVendBillGridGuid As String
                    ' The bill's AP entries are rebuilt through gp_InsertVBIntoAPTables only when
                    ' a row was actually deleted, using the parent bill GUID from ls_GridVBGuid.
                    If gf_ExecuteQuery(Session("CnGlobal"), strSql) > 0 Then
                        gp_InsertVBIntoAPTables(CStr(Session("ls_GridVBGuid")), PayeeType.VENDOR, Nothing)
                    End If
                    ' The history record is written even when the delete affected no rows.
                    gp_ChangeIDHistoryAddRecord(1, sType, Session("ls_GridGuid").ToString, Session("ls_GridGuid").ToString, Session("gs_UserID").ToString)

                    LVendBillGridGuid = CStr(Session("ls_GridVBGuid"))
                    ' The grid is refilled for the parent bill at the current page index.
                    fp_fillGridVendorBillItems(LVendBillGridGuid, gridVendorBillsItems.CurrentPageIndex)
                    fp_ClearLineItem()
                    txtBillNo.Enabled = False

                    ' The event log records the bill number text from the header field.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Vendor Bills", "Delete", txtBillNo.Text)

                End If

            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the account table holds a single row whose AccountID and Amount are
    ''' both empty, that is, a placeholder row. More than one row, one filled row, or zero rows all
    ''' return True, and True blocks the whole-bill delete. For example, one row with AccountID ""
    ''' and Amount "" gives False.
    ''' </summary>
    Private Function fp_VBAssociatedAccount() As Boolean        'false:vend bill has header -0 acct lieitm ,true:vend bill header with acct item 
        ' ViewState must hold a DataTable under this key; Nothing would throw at the Rows access
        ' below.
        Dim vendbillaccount As DataTable = ViewState("fdt_AccountsSource")
        If vendbillaccount.Rows.Count > 1 Then
            Return True
        ElseIf vendbillaccount.Rows.Count = 1 Then
            If vendbillaccount.Rows(0)("AccountID") & "" = "" AndAlso vendbillaccount.Rows(0)("Amount") & "" = "" Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Prepares the editor for a new line item. It clears the item fields and ls_GridVBGuid, hides
    ''' the grid, and shows the details panel with the inner tab set to ItemsNew.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs)

        Session("fs_isService") = ""
        txtProj.Focus()
        fp_ClearLineItem()
        Session("ls_GridVBGuid") = ""

        HideControls("Hide Grid")

        ' The bill number box is editable only when ViewState("blnExitSave") is True.
        If ViewState("blnExitSave") = True Then
            txtBillNo.Enabled = True
        Else
            txtBillNo.Enabled = False
        End If
        ' The update link is hidden and disabled while a new item is being entered.
        lnkUpdateVB.Visible = False
        lnkUpdateVB.Enabled = False

        hdnInnerTabSel.Value = "ItemsNew"
        pnlVBItemDetails.Visible = True
        SetVisibilityCssStyle(pnlVBItemDetails, True)

    End Sub

    Protected Sub lnkPrintVendorBills_Click(sender As Object, e As EventArgs) Handles lnkPrintVendorBills.Click
        ' Report paths are passed to fp_PrintReport as relative names.
        fp_PrintReport("Accounting\VendorBills.rpt")
    End Sub

    Protected Sub lnkPrintUnPaidVendorBills_Click(sender As Object, e As EventArgs) Handles lnkPrintUnPaidVendorBills.Click
        fp_PrintReport("Accounts Payable\Unpaid Vendor Bills.rpt")
    End Sub

    Protected Sub lnkPrintVendorBalDetail_Click(sender As Object, e As EventArgs) Handles lnkPrintVendorBalDetail.Click
        fp_PrintReport("Accounts Payable\Vendor Balance Detail.rpt")
    End Sub

    Protected Sub lnkPrintVendorBalSummary_Click(sender As Object, e As EventArgs) Handles lnkPrintVendorBalSummary.Click
        fp_PrintReport("Accounts Payable\Vendor Balance(Summary)(dd).rpt")
    End Sub

    Protected Sub lnkJournalReport_Click(sender As Object, e As EventArgs) Handles lnkJournalReport.Click
        fp_printJournal()
    End Sub

    ''' <summary>
    ''' Prints the journal report for the current bill. It gathers the distinct APTransactionID
    ''' values recorded for the bill with TransactionType 20, joins them into a report selection
    ''' formula, and prints only when at least one ID was found.
    ''' </summary>
    Private Sub fp_printJournal()
        Dim sSQL As String = String.Empty
        Dim ldt_APtrans As DataTable
        Dim mlist As Short
        Dim rowAPTID As DataRow

        Dim s_SelectionFormula As String = String.Empty

        Dim sGroups(0) As String
        Dim sSortFields(0) As String
        Dim sReportName As String = "Accounts Payable\Journal.rpl"
        mlist = 1
        sSQL = "SELECT Distinct APTransactionID FROM APTransactionDetails WHERE TransactionType=" & CStr(20) & " AND  VendorBillID="
        ' This reads ViewState("VendorBillGuidID"), not the _AsString key that the delete code
        ' uses.
        sSQL = sSQL & If(Session("gs_DataProvider").ToUpper() = "SQL", "'" & ViewState("VendorBillGuidID") & "'", "{guid {" & ViewState("VendorBillGuidID") & "}}")

        ldt_APtrans = gf_GetDataTable2(Session("cnGlobal"), sSQL, True)

        'Selection Formula 
        For Each rowAPTID In ldt_APtrans.Rows
            ' mlist counts the terms already written, so OR is placed between terms but not after
            ' the last. With three IDs A, B and C the formula becomes
            ' {TransactionDetail.AcTransactionID} = '{A}' OR ... = '{B}' OR ... = '{C}'.
            s_SelectionFormula = s_SelectionFormula & "{TransactionDetail.AcTransactionID} = '{" & Convert.ToString(rowAPTID("APTransactionID")) & "}' "
            If mlist < ldt_APtrans.Rows.Count Then
                s_SelectionFormula = s_SelectionFormula & " OR "
                mlist = CShort(mlist + 1)
            End If
        Next
        ' When no AP transactions exist for the bill, nothing is printed and no message is shown.
        If s_SelectionFormula <> String.Empty Then
            gp_PrintReportNET("PV", sReportName, s_SelectionFormula, 0, sGroups, sSortFields, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
        End If


    End Sub



    ''' <summary>
    ''' Resets the line-item editor. Units default to 1 and the service checkbox is cleared, which
    ''' fp_DeleteLineItem reads as an expense item.
    ''' </summary>
    Protected Sub fp_ClearLineItem()
        txtProj.Text = ""
        txtActivity.Text = ""
        TxtDescription.Text = ""
        txtUnits.Text = "1"
        txtrate.Text = ""
        txtAmount.Text = ""
        txtNewMemo.Text = ""
        txtClassification.Text = ""
        chkdServiceOrExp.Checked = False
        chkXtra.Checked = False
        chkBillable.Checked = False
    End Sub

    ''' <summary>
    ''' Runs after a vendor is entered. It may show one of two prompts: received items without a
    ''' bill (Panel3), or approved but unbilled time and expense entries (PnlUnbilledTes). It then
    ''' fills the vendor defaults: lists, payment term and due date, grace days, and payable
    ''' account.
    ''' </summary>
    Protected Sub txtVendorID_TextChanged(sender As Object, e As EventArgs) Handles txtVendorID.TextChanged

        ' Clearing the approval status means the approved-bill check in btnDel_Click no longer
        ' blocks this bill.
        Session("ApprovalStatusVB") = ""

        ' Without add-new rights the method exits before any prompt or default is set.
        If Session("giVB_AllowAddNew") = False Then Exit Sub

        If fp_ItemReceivedWithoutBill(txtVendorID.Text) Then
            ' When hdnCancel is 0, the received-items panel is shown and the rest of the form is
            ' disabled; otherwise hdnCancel is set to 1.
            If hdnCancel.Value = 0 Then
                Panel3.Style.Add("top", "170px")
                Panel3.Style.Add("left", "246px")
                Panel3.Visible = True
                Panel1.Enabled = False
                pnlVBItemDetails.Enabled = False
                pnlBottom.Enabled = False
                PnlUnbilledTes.Visible = False
            Else
                hdnCancel.Value = 1
            End If
        Else
            txtBillNo.Focus()
        End If
        ' The unbilled-entries prompt is considered only when Panel3 is not showing.
        If Panel3.Visible = False Then
            If ff_unbilledTE(txtVendorID.Text) Then
                Dim strMessage As String
                strMessage = ""

                strMessage = "There are approved and unbilled " & Session("TECustomLabel") & " and " & Session("ELCustomLabel") & " Entries for this " & Session("VNDRCustonLabel") & "."
                strMessage = strMessage & " Would you like to review and include them?"
                LblMsgUnbilledTendEl.Text = strMessage

                ' hdnCancel2 follows the same pattern: 0 shows the prompt and hides Panel3, any
                ' other value sets it to 1.
                If hdnCancel2.Value = 0 Then

                    PnlUnbilledTes.Style.Add("top", "170px")
                    PnlUnbilledTes.Style.Add("left", "270px")
                    PnlUnbilledTes.Visible = True
                    Panel1.Enabled = False
                    If gridVendorBillsItems.Style("display") = "none" Then
                        pnlVBItemDetails.Style.Add("display", "block")
                    End If
                    pnlVBItemDetails.Enabled = False
                    pnlBottom.Enabled = False
                    Panel3.Visible = False

                Else
                    hdnCancel2.Value = 1
                End If
            Else
                txtBillNo.Focus()
            End If

        End If
        ' With neither prompt visible, the details panel and its label are shown if the item grid
        ' is hidden.
        If Panel3.Visible = False And PnlUnbilledTes.Visible = False Then
            If gridVendorBillsItems.Style("display") = "none" Then
                pnlVBItemDetails.Style.Add("display", "block")
                LblDetails.Visible = True
                hrDetails.Style.Add("visibility", "visible")
            End If
        End If
        Dim vvbActID As String
        Dim sVendorTerm As String
        fp_FillList()

        ' The project ID is cleared because fp_FillList has just reloaded the lists for the new
        ' vendor.
        txtProj.Text = "" 'Clear the Proj ID value if There is no Projs associated with the Vendor
        sVendorTerm = fp_GetTermAssociatedWithVendor()
        ' A term missing from the drop-down, or an unparsable txtDate, throws. The empty Catch
        ' then leaves the term and due date as they stood at that point.
        Try
            If sVendorTerm <> String.Empty Then
                ddVBTerm.SelectedValue = sVendorTerm
                ' The due date is the bill date plus the term's grace days; for example, 15 grace
                ' days gives a due date 15 days after txtDate. With no term, the first term is
                ' selected and the due date is today plus 30 days.
                txtDueDate.Text = DateAdd(DateInterval.Day, gf_GetGraceDays(sVendorTerm), CDate(txtDate.Text))
            Else
                ddVBTerm.SelectedIndex = 0
                txtDueDate.Text = DateAdd(DateInterval.Day, 30, Today())
            End If
        Catch ex As Exception
        End Try
        fp_SetGraceDays()

        ' The vendor's payable account is selected when one is returned; otherwise the first entry
        ' is selected.
        vvbActID = gf_GetAccountsPayableAssociatedWithVendor(txtVendorID.Text)
        If vvbActID <> String.Empty Then
            ddAcctPayable.SelectedValue = vvbActID
        Else
            ddAcctPayable.SelectedIndex = 0
        End If

        ' Shows the details panel and queues the client script that selects the default tab.
        fp_VisibleItemPanel(True, "ItemsEdit")
        Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "DefaultTab", "<script language=Javascript> SelDefaultTab(); </script>")
    End Sub

    ''' <summary>
    ''' newPanel True hides the item grid and shows the details panel and the account grid; False
    ''' shows the grid and hides the details. The tabs and divGrid are shown in both cases, using
    ''' both server visibility and CSS.
    ''' </summary>
    Private Sub fp_VisibleItemPanel(Optional newPanel As Boolean = True, Optional diplayValue As String = "ItemsEdit")
        pnlVBTabs.Visible = True
        hdnInnerTabSel.Value = diplayValue
        divGrid.Visible = True
        SetVisibilityCssStyle(divGrid, True)
        If newPanel = True Then
            SetVisibilityCssStyle(gridVendorBillsItems, False)
            pnlVBItemDetails.Visible = True
            SetVisibilityCssStyle(pnlVBItemDetails, True)

            gridVBAccounts.Visible = True
        Else
            SetVisibilityCssStyle(gridVendorBillsItems, True)
            pnlVBItemDetails.Visible = False
            SetVisibilityCssStyle(pnlVBItemDetails, False)
        End If
    End Sub

    Private Function fp_GetTermAssociatedWithVendor() As String
        Dim lsSQL As String = String.Empty
        ' Single quotes in the vendor ID are doubled before it is embedded in the statement, and
        ' only rows whose IsSub is -1 match.
        lsSQL = "SELECT TermID FROM Employee WHERE EmployeeID='" & Replace(txtVendorID.Text.Trim, "'", "''") & "' AND IsSub=-1;"
        Return gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
    End Function
#End Region

End Class
