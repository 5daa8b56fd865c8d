Imports System.Data
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic

Partial Public Class APWriteChecks
    Inherits BasePage

#Region "Save Function"
    ''' <summary>
    ''' Saves the check by one of three paths. The reimbursable path inserts a new transaction with
    ''' item lines tied to vendor bills. The pay-bills path updates an existing check. The manual
    ''' path inserts or edits a check from the account and item grids. Every path then runs the
    ''' memorize popup step, SaveDisplaySettings and fp_New.
    ''' </summary>
    Private Sub fp_Save()

        ' Never changed in this method, so every call below passes False.
        Dim lb_IsNewEntry As Boolean = False
        Dim ls_DefaultExpenseAccount As String = ""
        Dim ls_PayAcctID As String
        ' Only the new manual branch sets this, from InsertCheckDetails.
        Dim ls_APTransactionID As String = ""

        ' The pay account is passed to every detail insert and update below.
        ls_PayAcctID = hdnPayAcctID.Value

        Dim lo_Transaction As mdlAP.APWriteChecks = Nothing
        ' Stays 0 unless the payee is a vendor; it is later handed to the time and expense entry
        ' inserts.
        Dim lo_ToPrint As Short = 0


        ' The posted payee text is replaced by the mdlAP.PayeeType value before any path reads it,
        ' and an unrecognised type becomes "-1". Only Vendor sets lo_ToPrint to -1.
        If (hdnPayeeType.Value = "Employee") Then
            hdnPayeeType.Value = mdlAP.PayeeType.EMPLOYEE
        ElseIf (hdnPayeeType.Value = "Vendor") Then
            hdnPayeeType.Value = mdlAP.PayeeType.VENDOR
            lo_ToPrint = -1
        ElseIf (hdnPayeeType.Value = "Client") Then
            hdnPayeeType.Value = mdlAP.PayeeType.CLIENT
        Else
            hdnPayeeType.Value = "-1"
        End If

        Try
            ' Either flag routes to the paths for bill payment and existing checks; everything
            ' else takes the manual path in the Else below.
            If Me.ViewState("FromPayVB") = True OrElse hdnIsSystem.Value <> String.Empty Then


                ' With To Print ticked, the literal "To Print" replaces the check number before it
                ' is stored, logged or put in the memorize URL.
                If chkToPrint.Checked = True Then
                    txtCheckNo.Text = "To Print"
                End If
                If hdnApplyDiscount.Value = "True" Then
                    fp_Discount()
                End If
                fp_AssignAddress()

                ' The reimbursable path always builds a fresh transaction rather than updating
                ' hdnAPTransID.
                If hdnReImbursable.Value = "True" Then

                    Dim ldt_ItemsSource As New DataTable

                    ' Items come from the table fp_APItemTable kept in ViewState. Without it the
                    ' table is empty and no item lines post.
                    If Not Me.ViewState("fdt_ItemsSource") Is Nothing Then
                        ldt_ItemsSource = CType(Me.ViewState("fdt_ItemsSource"), DataTable)
                    End If

                    fs_ExcludeArrayList = New ArrayList
                    ' The exclude list drives two gp_InsertReimbursableVB calls that bracket the
                    ' posting: one passes True before the lines, the other False after.
                    If Not Me.ViewState("fs_ExcludeArrayList") Is Nothing Then
                        fs_ExcludeArrayList = CType(Me.ViewState("fs_ExcludeArrayList"), ArrayList)
                    End If

                    If fs_ExcludeArrayList IsNot Nothing AndAlso fs_ExcludeArrayList.Count > 0 Then
                        gp_InsertReimbursableVB(fs_ExcludeArrayList, False, True)
                    End If

                    lo_Transaction = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text, lblAPCompany.Text,
                                                                                                         lblStreet1.Text, lblStreet2.Text, lblCity.Text, lblState.Text, lblZip.Text,
                                                                                                         lblCountry.Text, CShort(chkToPrint.Checked))

                    ' Transaction type -4 is cast to mdlAP.TransactionType. InsertCheckDetails
                    ' then writes the check header from the constructor fields.
                    lo_Transaction.APTransactionFieldsForWriteCheck(CType(-4, mdlAP.TransactionType), hdnPayAcctID.Value, lb_IsNewEntry, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text)
                    lo_Transaction.InsertCheckDetails()

                    If ldt_ItemsSource.Rows.Count > 0 Then
                        For Each ldr_Row As DataRow In ldt_ItemsSource.Rows
                            Dim ls_ItemAmount As String
                            Dim ls_VBID As String
                            Dim ls_ExpID As String
                            Dim ls_APAccountID As String
                            Dim li_ReimbBillable As Short = 0

                            ' ItemBillable "1" maps to -1, VB's True as a Short; anything else
                            ' stays 0.
                            If ldr_Row("ItemBillable").ToString = "1" Then
                                li_ReimbBillable = -1
                            End If
                            ' Only the text before the first dot is kept, so "6100.Travel" gives
                            ' "6100". An empty account falls back to the session default.
                            If ldr_Row("Account").ToString <> "" Then
                                ls_DefaultExpenseAccount = ldr_Row("Account").ToString.Split(".")(0).Trim
                            Else
                                ls_DefaultExpenseAccount = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If

                            ' The posted amount is recomputed as ItemCost times ItemQuantity,
                            ' rounded away from zero to the session's decimal places. For example,
                            ' 1.25 times 0.5 is 0.625, which becomes 0.63 at 2 places where
                            ' banker's rounding would give 0.62. The stored ItemAmount only
                            ' decides whether the row posts.
                            ls_ItemAmount = Decimal.Round(CDec(ldr_Row("ItemCost") * ldr_Row("ItemQuantity")), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)
                            ' Rows whose ItemAmount is 0 are skipped, including rows loaded while
                            ' fbIsVoid was set.
                            If ldr_Row("ItemAmount") <> 0 Then
                                ls_ExpID = ""
                                ' Looks up the vendor bill of this ExpenseLog entry by ELID, then
                                ' that bill's APAccountID, which the PayExpense line uses as its
                                ' account. A non-GUID ItemRecordID throws at New Guid; the outer
                                ' Catch logs it and the save stops at that row.
                                ls_VBID = "select VendorBillID from ExpenseLog where ELID="
                                '****** 05-SEP-2008 ISSUE MMS# 001250 Added braces {} to GUID
                                Dim ls_ItemRecordID As String = New Guid(ldr_Row("ItemRecordID").ToString).ToString()
                                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                    ls_VBID = ls_VBID & " {guid {" & ls_ItemRecordID & "}" & "}"
                                Else
                                    ls_VBID = ls_VBID & " '{" & ls_ItemRecordID & "}'"
                                End If
                                '****** End of 05-SEP-2008
                                ls_ExpID = gf_ExecuteQueryScalar(ls_VBID, HttpContext.Current.Session("cnGlobal"))
                                '****** 05-SEP-2008 ISSUE MMS# 001250 Added braces {} to GUID
                                ls_APAccountID = gf_ExecuteQueryScalar("SELECT APAccountID  FROM VendorBill WHERE VendorBillID=" & IIf(HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET", "{guid {" & ls_ExpID & "}" & "}", "'" & ls_ExpID & "'"), HttpContext.Current.Session("cnGlobal"))

                                ' The vendor bill ID and payee go with the line, and the expense
                                ' entry is then updated with the payment date.
                                lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(TransactionType.PayExpense, _
                                                                                          hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                          0, ls_APAccountID, ls_PayAcctID, "", gf_ConvertNumToUSDecimal(ls_ItemAmount), ldr_Row("CLassID").ToString, _
                                                                                                              -1, _
                                                                                          False, False, True, _
                                                                                          ls_ExpID, hdnPayeeId.Value, hdnPayeeType.Value)
                                lo_Transaction.UpdateExpenseEntryForItem(ldr_Row("ItemRecordID").ToString, txtPaymentDate.Text)
                            End If
                        Next

                    End If
                    ' The parent line carries the full txtAmount, not the sum of the item lines.
                    ' The bank journal number is updated after it.
                    lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(TransactionType.JRNL_PARENT_ENTRY, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", ls_PayAcctID, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", 0, True, False, False, "", "", "")
                    lo_Transaction.UpdateBankJournalNo(ls_PayAcctID, txtCheckNo.Text)
                    If fs_ExcludeArrayList IsNot Nothing AndAlso fs_ExcludeArrayList.Count > 0 Then
                        gp_InsertReimbursableVB(fs_ExcludeArrayList, False, False)
                    End If


                Else ' BELOW CODE OF WRITE CHECK SAVE FOR PayVB
                    ' The pay-bills path reuses the transaction in hdnAPTransID instead of
                    ' inserting a new one.
                    lo_Transaction = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text, lblAPCompany.Text,
                                                                                                    lblStreet1.Text, lblStreet2.Text, lblCity.Text, lblState.Text, lblZip.Text,
                                                                                                                                        lblCountry.Text, CShort(chkToPrint.Checked))


                    lo_Transaction.APTransactionFieldsForWriteCheck(hdnAPTransID.Value, hdnPayAcctID.Value, lb_IsNewEntry, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, CType(0, mdlAP.TransactionType))

                    lo_Transaction.UpdateCheckDetails(hdnCheckId.Value)

                    ' The total line is rewritten before the memo and the check number are
                    ' updated.
                    lo_Transaction.UpdateCheckDetailsIntoAPTransactionDetails(hdnAPTransID.Value, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", ls_PayAcctID, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", 0, True)
                    Dim lo_APTranDtl As New mdlAP.APTransactionDetails
                    ' Single quotes in the memo are doubled before the call.
                    lo_APTranDtl.UpdateApTransactionDetailsMemo(hdnAPTransID.Value, txtMainMemo.Text.Replace("'", "''"))
                    lo_APTranDtl.UpdateAPTransactionDetailsForCheckNo(hdnAPTransID.Value, txtCheckNo.Text, txtPaymentDate.Text)
                    ''Added on 21-Jan-2010 for MITS 17634
                    If hdnIsSystem.Value <> "-1" Then
                        For Int As Short = 0 To gridPaidBills.Rows.Count - 1
                            Dim ls_PayAmount As String = DirectCast(gridPaidBills.Rows(Int).FindControl("txtPayAmtGrid"), TextBox).Text
                            ' The bill column is found by the name "VendorBillID" rather than by a
                            ' fixed index.
                            Dim ls_VBID As String = gridPaidBills.Rows(Int).Cells(gp_GetCellIndex(Me.gridPaidBills, "VendorBillID")).Text
                            lo_Transaction.UpdatePaidVBIntoAPTransactionDetails(hdnAPTransID.Value, txtCheckNo.Text, hdnPayeeId.Value, hdnPayeeType.Value, gf_ConvertNumToUSDecimal(ls_PayAmount), ls_VBID)
                        Next
                        lo_Transaction.UpdateCheckDetailsIntoAPTransactionDetails(hdnAPTransID.Value, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", ls_PayAcctID, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", 0, True)
                        ''End Here.  
                    End If
                End If
                ' Both existing-check paths log the save as Modify.
                WriteToEventLogFile(Session("gs_UserID").ToString, "Write Checks", "Modify", "Check No :" & txtCheckNo.Text)
            Else ' BELOW CODE OF WRITE CHECKS SAVE FOR MANUALLY CREATED CHECKS
                ' The manual path: hdnMode "New" inserts a transaction, and any other value edits
                ' the one in hdnAPTransID.
                Dim ldt_AccountsSource As New DataTable
                Dim ldt_ItemsSource As New DataTable

                ' Both calls run before the ViewState reads below, so the tables read are the ones
                ' left after these calls.
                Call AddNewAccountRow(False)
                Call AddNewItemRow(False)
                If Not Me.ViewState("fdt_AccountsSource") Is Nothing Then
                    ldt_AccountsSource = CType(Me.ViewState("fdt_AccountsSource"), DataTable)
                End If
                If Not Me.ViewState("fdt_ItemsSource") Is Nothing Then
                    ldt_ItemsSource = CType(Me.ViewState("fdt_ItemsSource"), DataTable)
                End If
                fp_AssignAddress()
                ' Set True for the rest of this path and cleared after the save at the end.
                Session("FromAPWriteChecks") = True
                If chkToPrint.Checked = True Then
                    txtCheckNo.Text = "To Print"
                End If
                If hdnMode.Value = "New" Then
                    lo_Transaction = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text, lblAPCompany.Text,
                                                                                            lblStreet1.Text, lblStreet2.Text, lblCity.Text, lblState.Text, lblZip.Text,
                                                                                                                             lblCountry.Text, CShort(chkToPrint.Checked))
                    lo_Transaction.APTransactionFieldsForWriteCheck(CType(0, mdlAP.TransactionType), hdnPayAcctID.Value, lb_IsNewEntry, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text)
                    ' InsertCheckDetails returns the new APTransactionID. It is used for the
                    ' account-line details, the payment link and the memorize URL.
                    ls_APTransactionID = lo_Transaction.InsertCheckDetails()

                    ' An empty DebitAccountID keeps the account from the previous row, or "" for
                    ' the first row. Rows with DebitAmount 0 post nothing.
                    For Each ldr_Row As DataRow In ldt_AccountsSource.Rows
                        If ldr_Row("DebitAccountID").ToString <> "" Then
                            ls_DefaultExpenseAccount = ldr_Row("DebitAccountID").ToString.Split(".")(0).Trim
                        End If
                        If ldr_Row("DebitAmount") <> 0 Then
                            lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(mdlAP.TransactionType.Check, _
                                                                                      hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                      0, ls_DefaultExpenseAccount, ls_PayAcctID, ldr_Row("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(ldr_Row("DebitAmount").ToString), ldr_Row("CLassID").ToString, _
                                                                                                          0, _
                                                                                      False, True, False, "", "", "")
                            ' For Account
                            If ldr_Row("AccountLineID").ToString <> "" Then
                                ' Account-line details are filed under the new transaction ID with
                                ' the update flag False.
                                fp_PutAccountLineDetails(ls_DefaultExpenseAccount, ldr_Row("AccountLineID"), False, ls_APTransactionID, False)
                            End If
                        End If

                    Next

                    ' Item rules match the reimbursable path: the account prefix before the dot,
                    ' the amount recomputed and rounded away from zero, and rows with ItemAmount 0
                    ' skipped.
                    If ldt_ItemsSource.Rows.Count > 0 Then
                        For Each ldr_Row As DataRow In ldt_ItemsSource.Rows
                            Dim ls_ItemAmount As String
                            Dim li_Billable As Short = 0
                            If ldr_Row("ItemBillable").ToString = "1" Then
                                li_Billable = -1
                            End If
                            If ldr_Row("Account").ToString <> "" Then
                                ls_DefaultExpenseAccount = ldr_Row("Account").ToString.Split(".")(0).Trim
                            Else
                                ls_DefaultExpenseAccount = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If

                            ls_ItemAmount = Decimal.Round(CDec(ldr_Row("ItemCost") * ldr_Row("ItemQuantity")), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)

                            If ldr_Row("ItemAmount") <> 0 Then
                                lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(mdlAP.TransactionType.Check, _
                                                                                          hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                          0, ls_DefaultExpenseAccount, ls_PayAcctID, "", gf_ConvertNumToUSDecimal(ls_ItemAmount), ldr_Row("CLassID").ToString, _
                                                                                                              -1, _
                                                                                          False, False, False, "", "", "")

                                ' Activity rows also create a time entry and Expense rows an
                                ' expense entry. Any other ItemType gets only the detail line.
                                If ldr_Row("ItemType").ToString = "Activity" Then
                                    lo_Transaction.InsertTimeEntryForItem(hdnPayeeId.Value, ldr_Row("ProjectID").ToString, _
                                                                          ldr_Row("ItemID").ToString, ldr_Row("ItemQuantity").ToString, ldr_Row("ItemDescription").ToString, _
                                                                          txtPaymentDate.Text, li_Billable, ldr_Row("ItemCost").ToString, lo_ToPrint, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString)

                                ElseIf ldr_Row("ItemType").ToString = "Expense" Then
                                    lo_Transaction.InsertExpenseEntryForItem(hdnPayeeId.Value, ldr_Row("ProjectID").ToString, ldr_Row("ItemID").ToString, ldr_Row("ItemDescription").ToString, _
                                                                             ldr_Row("ItemCost").ToString, li_Billable, txtPaymentDate.Text, ldr_Row("ItemQuantity").ToString, _
                                                                             lo_ToPrint, txtPaymentDate.Text, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString, False)
                                End If
                            End If
                        Next

                    End If
                    ' The parent line for the full txtAmount is written after all account and item
                    ' lines.
                    lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(TransactionType.JRNL_PARENT_ENTRY, hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                      0, "", ls_PayAcctID, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", 0, True, False, False, "", "", "")



                    ' A pending payment is pointed at the new transaction, its TransactionTable ID
                    ' is looked up, and the ARTransactionDetails rows linked to that ID are
                    ' deleted. New Guid normalises the ID and throws on malformed text. hdnPayID
                    ' is cleared so a later save does not repeat this.
                    If hdnPayID.Value <> "" Then
                        Dim ls_PayID As String = New Guid(hdnPayID.Value).ToString()
                        Dim ls_UPDApStr As String = "UPDATE Payment SET APTransactionID=" & IIf(HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET", "{guid {" & ls_APTransactionID & "}" & "}", "'" & ls_APTransactionID & "'") & " WHERE "
                        If Session("gs_DataProvider").ToUpper = "SQL" Then
                            ls_UPDApStr &= " PayID='" & ls_PayID & "'"
                        Else
                            ls_UPDApStr &= " PayID={guid {" & ls_PayID & "}}"
                        End If
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_UPDApStr)
                        Dim ls_PayTranID As String = gf_ExecuteQueryScalar("SELECT TransactionID FROM TransactionTable WHERE PayID=" & If(Session("gs_DataProvider").ToUpper = "SQL", "'" & ls_PayID & "'", "{guid {" & ls_PayID & "}" & "}"), CType(HttpContext.Current.Session.Item("cnGlobal"), OleDb.OleDbConnection)).ToString
                        Dim ls_PayDelStr As String = "Delete From ARTransactionDetails WHERE  LinkedRecordID=" & If(Session("gs_DataProvider").ToUpper = "SQL", "'" & ls_PayTranID & "'", "{guid {" & ls_PayTranID & "}" & "}")
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_PayDelStr)
                        hdnPayID.Value = ""
                    End If


                    WriteToEventLogFile(Session("gs_UserID").ToString, "Write Checks", "New", "Check No :" & txtCheckNo.Text)
                    ' Registers the client-side success message for a new check.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(APWriteChecks), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                Else

                    ' In the edit branch ls_APTransactionID stays "", so the memorize URL below
                    ' carries an empty ApTransID.
                    lo_Transaction = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text, lblAPCompany.Text,
                                                                                            lblStreet1.Text, lblStreet2.Text, lblCity.Text, lblState.Text, lblZip.Text,
                                                                                            lblCountry.Text, CShort(chkToPrint.Checked))

                    lo_Transaction.APTransactionFieldsForWriteCheck(hdnAPTransID.Value, hdnPayAcctID.Value, lb_IsNewEntry, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, CType(0, mdlAP.TransactionType))

                    ' Accounts removed in the grid are kept in ViewState and deleted before the
                    ' remaining rows are saved.
                    If Not Me.ViewState("fdt_DeletedAccounts") Is Nothing Then
                        dt_DeleteAccount = CType(Me.ViewState("fdt_DeletedAccounts"), DataTable)
                        Call DeleteAccounts(dt_DeleteAccount, hdnAPTransID.Value)
                    End If
                    ' txtAccountID seeds the account, so a first row without DebitAccountID still
                    ' has one.
                    If txtAccountID.Text <> "" Then
                        ls_DefaultExpenseAccount = txtAccountID.Text.Split(".")(0).Trim
                    End If
                    If ldt_AccountsSource.Rows.Count > 0 Then
                        For Each ldr_Row As DataRow In ldt_AccountsSource.Rows
                            If ldr_Row("DebitAccountID").ToString <> "" Then
                                ls_DefaultExpenseAccount = ldr_Row("DebitAccountID").ToString.Split(".")(0).Trim
                            End If
                            ' Add rows insert a new detail line. Edit rows first pass through
                            ' fp_DeleteVendorCreditOnSave and then update their existing line by
                            ' APTransDetailID. Rows in any other mode, or with DebitAmount 0, are
                            ' left alone; And evaluates both sides.
                            If ldr_Row("DebitAmount") <> 0 And ldr_Row("Mode") = "Add" Then

                                lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(mdlAP.TransactionType.Check, _
                                                                                          hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                          0, ls_DefaultExpenseAccount, ls_PayAcctID, ldr_Row("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(ldr_Row("DebitAmount").ToString), ldr_Row("CLassID").ToString, _
                                                                                                          0, _
                                                                                          False, True, False, "", "", "")
                                ' For Account
                                If ldr_Row("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(ls_DefaultExpenseAccount, ldr_Row("AccountLineID"), False, hdnAPTransID.Value, False)
                                End If
                            ElseIf ldr_Row("DebitAmount") <> 0 And ldr_Row("Mode") = "Edit" Then
                                fp_DeleteVendorCreditOnSave(ls_DefaultExpenseAccount, hdnAPTransID.Value, ldr_Row("APTransDetailID").ToString, ldr_Row("AccountLineID"))
                                lo_Transaction.UpdateAccountIntoAPTransactionDetails(ldr_Row("APTransDetailID").ToString, hdnPayeeType.Value, hdnPayeeId.Value, 0, ls_DefaultExpenseAccount, ls_PayAcctID, ldr_Row("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(ldr_Row("DebitAmount").ToString), ldr_Row("CLassID").ToString, 0, False, 0)
                                ' For Account
                                If ldr_Row("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(ls_DefaultExpenseAccount, ldr_Row("AccountLineID"), True, ldr_Row("APTransDetailID").ToString, False)
                                End If

                            End If
                        Next

                    End If
                    ' Deleted items held in ViewState are removed before the remaining items post.
                    If Not Me.ViewState("fdt_DeletedItems") Is Nothing Then
                        dt_DeleteItems = CType(Me.ViewState("fdt_DeletedItems"), DataTable)
                        Call DeleteItems(dt_DeleteItems, hdnAPTransID.Value)
                    End If
                    ' DeleteItemApTransactionDetailsEntries runs first for the transaction, and
                    ' Edit rows below then post a fresh detail line just as Add rows do. Only the
                    ' time or expense entry differs: it is inserted for Add and updated by
                    ' ItemRecordID for Edit. An empty items table skips all of this.
                    If ldt_ItemsSource.Rows.Count > 0 Then
                        Dim lo_APTranDtlForExpenseLog = New mdlAP.APTransactionDetails
                        lo_APTranDtlForExpenseLog.DeleteItemApTransactionDetailsEntries(hdnAPTransID.Value)
                        For Each ldr_Row As DataRow In ldt_Itemssource.Rows
                            Dim ls_ItemAmount As String
                            Dim li_Billable As Short = 0
                            If ldr_Row("ItemBillable").ToString = "1" Then
                                li_Billable = -1
                            End If
                            If ldr_Row("Account").ToString <> "" Then
                                ls_DefaultExpenseAccount = ldr_Row("Account").ToString.Split(".")(0).Trim
                            Else
                                ls_DefaultExpenseAccount = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If

                            ' Uses the same rounding as the new-check branch.
                            ls_ItemAmount = Decimal.Round(CDec(ldr_Row("ItemCost") * ldr_Row("ItemQuantity")), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)

                            If ldr_Row("Mode") = "Add" And ldr_Row("ItemAmount") <> 0 Then

                                lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(mdlAP.TransactionType.Check, _
                                                                                          hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                          0, ls_DefaultExpenseAccount, ls_PayAcctID, "", gf_ConvertNumToUSDecimal(ls_ItemAmount), ldr_Row("CLassID").ToString, _
                                                                                                              -1, _
                                                                                          False, False, False, "", "", "")

                                If ldr_Row("ItemType").ToString = "Activity" Then
                                    lo_Transaction.InsertTimeEntryForItem(hdnPayeeId.Value, ldr_Row("ProjectID").ToString, _
                                                                          ldr_Row("ItemID").ToString, ldr_Row("ItemQuantity").ToString, ldr_Row("ItemDescription").ToString, _
                                                                          txtPaymentDate.Text, li_Billable, ldr_Row("ItemCost").ToString, lo_ToPrint, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString)

                                ElseIf ldr_Row("ItemType").ToString = "Expense" Then
                                    lo_Transaction.InsertExpenseEntryForItem(hdnPayeeId.Value, ldr_Row("ProjectID").ToString, ldr_Row("ItemID").ToString, ldr_Row("ItemDescription").ToString, _
                                                                             ldr_Row("ItemCost").ToString, li_Billable, txtPaymentDate.Text, ldr_Row("ItemQuantity").ToString, _
                                                                             lo_ToPrint, txtPaymentDate.Text, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString, False)

                                End If

                            End If


                            ' Edit rows keep their ItemRecordID, so their time or expense entry is
                            ' updated in place rather than recreated.
                            If ldr_Row("Mode") = "Edit" And ldr_Row("ItemAmount") <> 0 Then

                                lo_Transaction.InsertCheckDetailsIntoAPTransactionDetails(mdlAP.TransactionType.Check, _
                                                                                          hdnPayeeType.Value, hdnPayeeId.Value, _
                                                                                          0, ls_DefaultExpenseAccount, ls_PayAcctID, "", gf_ConvertNumToUSDecimal(ls_ItemAmount), ldr_Row("CLassID").ToString, _
                                                                                                              -1, _
                                                                                          False, False, False, "", "", "")

                                If ldr_Row("ItemType").ToString = "Activity" Then
                                    lo_Transaction.UpdateTimeEntryForItem(ldr_Row("ItemRecordID").ToString, hdnPayeeId.Value, ldr_Row("ProjectID").ToString, _
                                                                          ldr_Row("ItemID").ToString, ldr_Row("ItemQuantity").ToString, ldr_Row("ItemDescription").ToString, _
                                                                          txtPaymentDate.Text, li_Billable, ldr_Row("ItemCost").ToString, lo_ToPrint, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString)

                                ElseIf ldr_Row("ItemType").ToString = "Expense" Then
                                    lo_Transaction.UpdateExpenseEntryForItem(ldr_Row("ItemRecordID").ToString, hdnPayeeId.Value, ldr_Row("ProjectID").ToString, ldr_Row("ItemID").ToString, ldr_Row("ItemDescription").ToString, _
                                                                             ldr_Row("ItemCost").ToString, li_Billable, txtPaymentDate.Text, ldr_Row("ItemQuantity").ToString, _
                                                                             lo_ToPrint, txtPaymentDate.Text, ls_DefaultExpenseAccount, ldr_Row("CLassID").ToString, False)

                                End If
                            End If


                        Next
                    End If

                    ' The header is updated first, then the check number and date, then the total
                    ' line for the full txtAmount.
                    lo_Transaction.UpdateCheckDetails(hdnCheckId.Value)
                    Dim lo_APTranDtl As New mdlAP.APTransactionDetails
                    lo_APTranDtl.UpdateAPTransactionDetailsForCheckNo(hdnAPTransID.Value, txtCheckNo.Text, txtPaymentDate.Text)
                    lo_Transaction.UpdateCheckDetailsIntoAPTransactionDetails(hdnAPTransID.Value, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", ls_PayAcctID, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", 0, True)
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Write Checks", "Modify", "Check No :" & txtCheckNo.Text)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(APWriteChecks), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                End If
                ' Runs for both manual branches. The pay-bills path does not call it, and the
                ' reimbursable path calls it itself.
                lo_Transaction.UpdateBankJournalNo(ls_PayAcctID, txtCheckNo.Text)
            End If
            Session("FromAPWriteChecks") = Nothing
            ' Opens the memorize page in a popup, passing the trimmed check number and the
            ' transaction ID from a new save.
            If chkMemorizeOnSave.Checked Then
                Dim UrlPath As String = "../Billing/MemorizedInvoicesMain.aspx?CalledFrom=WriteChecks&CheckNo=" & txtCheckNo.Text.Trim & "&ApTransID=" & ls_APTransactionID
                Dim Splitstring = "window.open('" & UrlPath & "', 'Memorized Check', 'width=960,height=700,left=100,top=200,resizable=yes');"
                ClientScript.RegisterStartupScript(Me.GetType(), "script", Splitstring, True)
            End If
            ' Display settings are saved and fp_New runs last, after every path.
            SaveDisplaySettings()  ''Added for MITS 11354
            Session("FromAPWriteChecks") = Nothing
            Call fp_New()

        Catch ex As Exception
            ' Any failure is logged and not rethrown, so the remaining steps, including fp_New,
            ' are skipped.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region
End Class
