#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls


#End Region

Partial Public Class CreditCard
    Inherits BasePage

#Region "UserDefined Functions"
    ''' <summary>
    ''' Writes the credit card entry to the AP tables and is called from fp_ReConcile after
    ''' dt_Discount is prepared. Bill-pay or system entries (FromPayVB or a non-empty hdnIsSystem)
    ''' only update the existing header, details and memo. Every other entry is written as either a
    ''' charge or a credit according to rdPurchase: New mode inserts a header, account lines, item
    ''' lines, time or expense entries and a parent journal row, while any other mode deletes
    ''' removed rows, inserts or updates the rest and refreshes the totals. Both charge/credit paths
    ''' end in fp_New.
    ''' </summary>
    Private Sub fp_Save()
        Dim l_APTransaction As APTransaction
        Dim l_Check As mdlAP.APWriteChecks
        Dim l_APTransactionDetails As APTransactionDetails
        Dim l_blnFromReadyToPayBills As Boolean = False
        Dim l_strPayAcctId As String
        Dim l_strAccountId As String = ""
        ' The pay account from the hidden field is the opposite side of every detail row written
        ' below.
        l_strPayAcctId = hdnPayAcctID.Value
        l_Check = New mdlAP.APWriteChecks()
        l_APTransaction = Nothing
        l_APTransactionDetails = Nothing
        Dim strDate As String = String.Empty

        ' Stays 0 except for vendors, where it is -1; it is passed to every time and expense
        ' entry.
        Dim sPaymentType As Short = 0

        ' The hidden field itself is rewritten with the numeric payee code, so later code in this
        ' method and the posted-back page see the code instead of the text; text that is already a
        ' code maps to "-1".
        If hdnPayeeType.Value = "Employee" Then
            hdnPayeeType.Value = PayeeType.EMPLOYEE
        ElseIf hdnPayeeType.Value = "Vendor" Then
            hdnPayeeType.Value = PayeeType.VENDOR
            sPaymentType = -1
        ElseIf hdnPayeeType.Value = "Client" Then
            hdnPayeeType.Value = PayeeType.CLIENT
        Else
            hdnPayeeType.Value = "-1"
        End If

        ' Existing bill-pay or system entries are updated in place here instead of going through
        ' the charge/credit logic below.
        If ViewState("FromPayVB") = True OrElse hdnIsSystem.Value <> String.Empty Then
            ' The discount is applied before any AP rows are written.
            If hdnApplyDiscount.Value = "True" Then
                fp_Discount()
            End If

            ' Builds the date literal for the provider: #...# for JET, quoted text for every other
            ' provider, both from MakeUSDATE.
            Select Case UCase(HttpContext.Current.Session().Item("gs_DataProvider"))
                Case "JET"
                    strDate = "#" & MakeUSDATE(txtPaymentDate.Text) & "#"
                Case Else
                    strDate = "'" & MakeUSDATE(txtPaymentDate.Text) & "'"
            End Select

            ' hdnIsSystem "-1" records the transaction as BillPay; any other non-empty value
            ' records it as CCCHARGE and also processes the paid bills grid.
            If hdnIsSystem.Value = "-1" Then
                l_APTransaction = New APTransaction(hdnAPTransID.Value, TransactionType.BillPay, gf_CleanString(txtCheckNo.Text), hdnPayeeId.Value, hdnPayeeType.Value,
                                        String.Empty, strDate, txtMainMemo.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), hdnPayAcctID.Value)
                l_APTransaction.UpdateAPTransaction()
                l_APTransactionDetails = New APTransactionDetails(hdnAPTransID.Value, strDate, TransactionType.BillPay, txtCheckNo.Text, hdnPayeeType.Value, hdnPayeeId.Value,
                                                                  , , l_strPayAcctId, , gf_ConvertNumToUSDecimal(txtAmount.Text))
                l_APTransactionDetails.UpdateAPTransactionDetails(True, "")
                ' Single quotes are doubled before the memo is passed on.
                l_APTransactionDetails.UpdateApTransactionDetailsMemo(hdnAPTransID.Value, txtMainMemo.Text.Replace("'", "''"))
                Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                ' Only entries not opened from PayVB return to a blank form.
                If ViewState("FromPayVB") = False Then
                    fp_New()
                End If
            Else
                l_APTransaction = New APTransaction(hdnAPTransID.Value, TransactionType.CCCHARGE, gf_CleanString(txtCheckNo.Text), hdnPayeeId.Value, hdnPayeeType.Value,
                                                String.Empty, strDate, txtMainMemo.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), hdnPayAcctID.Value)
                l_APTransaction.UpdateAPTransaction()
                l_APTransactionDetails = New APTransactionDetails(hdnAPTransID.Value, strDate, TransactionType.CCCHARGE, txtCheckNo.Text, hdnPayeeType.Value, hdnPayeeId.Value,
                                                                , , l_strPayAcctId, , gf_ConvertNumToUSDecimal(txtAmount.Text))
                l_APTransactionDetails.UpdateAPTransactionDetails(True, "")
                l_APTransactionDetails.UpdateApTransactionDetailsMemo(hdnAPTransID.Value, txtMainMemo.Text.Replace("'", "''"))
                ' Each grid row supplies its pay amount from the txtPayAmtGrid textbox and its
                ' VendorBillID from the cell located by column name, and produces one detail
                ' update.
                For i As Short = 0 To gridPaidBills.Rows.Count - 1 Step 1
                    Dim PayAmt As String = CType(gridPaidBills.Rows(i).FindControl("txtPayAmtGrid"), TextBox).Text
                    Dim lngVendorBillID As String = gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
                    l_Check.UpdatePaidVBIntoAPTransactionDetails(hdnAPTransID.Value, txtCheckNo.Text.Replace("'", "''"), hdnPayeeId.Value, hdnPayeeType.Value, gf_ConvertNumToUSDecimal(PayAmt), lngVendorBillID.ToString)
                Next i
                ' After the bill rows, the check number and payment date are stamped on the
                ' transaction's details.
                l_APTransactionDetails.UpdateAPTransactionDetailsForCheckNo(hdnAPTransID.Value, txtCheckNo.Text.Replace("'", "''"), txtPaymentDate.Text)
                Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
            End If
            WriteToEventLogFile(Session("gs_UserID").ToString(), "Credit Card", "Modify", "Ref No. :" & txtCheckNo.Text)

        Else
            Dim tbAccountsSource As New DataTable
            Dim tbItemsSource As New DataTable

            Dim strCheckDetailsID As String = ""

            ' Same ordering as fp_ReConcile: these run before the ViewState tables are read.
            AddNewAccountRow(False)
            AddNewItemRow(False)

            If ViewState("fdt_AccountsSource") IsNot Nothing Then tbAccountsSource = ViewState("fdt_AccountsSource")
            If ViewState("fdt_ItemsSource") IsNot Nothing Then tbItemsSource = ViewState("fdt_ItemsSource")

            ' These session flags stay set while the rows below are written and are cleared to
            ' Nothing only after the charge and credit branches finish.
            Session("FromAPWriteChecks") = False
            Session("FromAPCreditCard") = True

            ' Only the CCCHARGE and CCCREDIT purchase values write anything; any other value skips
            ' both branches but still clears the flags and calls fp_New.
            If rdPurchase.SelectedValue = TransactionType.CCCHARGE Then
                ' New mode gets a fresh GUID that becomes the transaction ID for the header and is
                ' the key passed to every account line below.
                If hdnMode.Value = "New" Then
                    Dim l_guid As Guid
                    l_guid = Guid.NewGuid()
                    strCheckDetailsID = l_guid.ToString()
                    l_Check = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text)
                    l_Check.APTransactionFieldsForWriteCheck(strCheckDetailsID, hdnPayAcctID.Value, l_blnFromReadyToPayBills, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, rdPurchase.SelectedValue)
                    l_Check.InsertApTransactionOnly()
                    ' l_strAccountId is updated only when DebitAccountID is non-blank, so a blank
                    ' row reuses the previous row's account ("" for the first). "6100.Supplies"
                    ' yields "6100".
                    For Each drAcc As DataRow In tbAccountsSource.Rows
                        If (drAcc.Item("DebitAccountID").ToString <> "") Then
                            l_strAccountId = (drAcc.Item("DebitAccountID").ToString.Split("."))(0).Trim()
                        End If

                        ' Rows with a zero debit amount are skipped, and their account lines with
                        ' them.
                        If drAcc.Item("DebitAmount") <> 0 Then
                            l_Check.InsertCheckDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId, _
                                        drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0, False, _
                                        True)
                            If drAcc.Item("AccountLineID").ToString <> "" Then
                                fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID"), False, strCheckDetailsID, False)
                            End If
                        End If
                    Next
                    ' Item rows become detail lines and, by ItemType, time or expense entries;
                    ' billable "1" is sent as -1 and any other value as 0.
                    If tbItemsSource.Rows.Count > 0 Then
                        For Each drCheckDetails As DataRow In tbItemsSource.Rows
                            Dim strBillable As Short = 0
                            If drCheckDetails.Item("ItemBillable").ToString = "1" Then
                                strBillable = -1
                            End If
                            If (drCheckDetails.Item("Account").ToString <> "") Then
                                l_strAccountId = (drCheckDetails.Item("Account").ToString.Split("."))(0).Trim()
                            Else
                                l_strAccountId = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If
                            Dim strTotal As String
                            ' Total is cost times quantity rounded to the session's decimal
                            ' places, halves away from zero: 1.125 × 3 = 3.375 becomes 3.38 with
                            ' two places.
                            strTotal = Decimal.Round((drCheckDetails.Item("ItemCost") * drCheckDetails.Item("ItemQuantity")), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), System.MidpointRounding.AwayFromZero)
                            ' The ItemAmount check gates the write, but the amount written is the
                            ' recomputed total. Types other than Activity or Expense get only the
                            ' detail line.
                            If drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertCheckDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, False, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    l_Check.InsertTimeEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, drCheckDetails.Item("ItemCost").ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.InsertExpenseEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, drCheckDetails.Item("ItemCost").ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If
                            End If
                        Next
                    End If
                    ' The parent journal row carries the full form amount with no expense account,
                    ' alongside the individual lines written above.
                    l_Check.InsertCheckDetailsIntoAPTransactionDetails(TransactionType.JRNL_PARENT_ENTRY, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", l_strPayAcctId, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "", False, True, False)

                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Credit Card", "New", "Ref No. :" & txtCheckNo.Text)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                Else
                    l_Check = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text)
                    l_Check.APTransactionFieldsForWriteCheck(hdnAPTransID.Value, hdnPayAcctID.Value, l_blnFromReadyToPayBills, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, TransactionType.BILL)
                    If ViewState("fdt_DeletedAccounts") IsNot Nothing Then
                        dt_DeleteAccount = ViewState("fdt_DeletedAccounts")
                        DeleteAccounts(dt_DeleteAccount, hdnAPTransID.Value)
                    End If

                    If tbAccountsSource.Rows.Count > 0 Then
                        For Each drAcc As DataRow In tbAccountsSource.Rows
                            If (drAcc.Item("DebitAccountID").ToString <> "") Then
                                l_strAccountId = (drAcc.Item("DebitAccountID").ToString.Split("."))(0).Trim()
                            End If

                            ' Mode decides the action: Add rows are inserted, Edit rows are
                            ' updated through their APTransDetailID, and rows with other modes or
                            ' a zero amount are left alone. And evaluates both sides.
                            If drAcc.Item("DebitAmount") <> 0 And drAcc.Item("Mode") = "Add" Then
                                l_Check.InsertCheckDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId,
                                    drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0,
                                    False, True, False)
                                If drAcc.Item("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID"), False, hdnAPTransID.Value, False)
                                End If

                            ElseIf drAcc.Item("DebitAmount") <> 0 And drAcc.Item("Mode") = "Edit" Then

                                l_Check.UpdateAccountIntoAPTransactionDetails(drAcc.Item("APTransDetailID").ToString, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId, _
                                                                            drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0, _
                                                                            , rdPurchase.SelectedValue)

                                If drAcc.Item("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID"), True, drAcc.Item("APTransDetailID").ToString, False)
                                End If
                            End If
                        Next
                    End If

                    ' Deleted item rows are removed before the remaining item rows are processed.
                    If ViewState("fdt_DeletedItems") IsNot Nothing Then
                        dt_DeleteItems = ViewState("fdt_DeletedItems")
                        DeleteItems(dt_DeleteItems, hdnAPTransID.Value)
                    End If

                    ' Existing item detail rows are deleted only when the item table has rows;
                    ' both Add and Edit items are then inserted fresh.
                    If tbItemsSource.Rows.Count > 0 Then
                        ' Delete Existing Item Details ... 
                        Dim APTrans As New APTransactionDetails
                        APTrans.DeleteItemApTransactionDetailsEntries(hdnAPTransID.Value)

                        For Each drCheckDetails As DataRow In tbItemsSource.Rows
                            Dim strBillable As Short = 0
                            If drCheckDetails.Item("ItemBillable").ToString = "1" Then
                                strBillable = -1
                            End If
                            If (drCheckDetails.Item("Account").ToString <> "") Then
                                l_strAccountId = (drCheckDetails.Item("Account").ToString.Split("."))(0).Trim()
                            Else
                                l_strAccountId = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If
                            Dim strTotal As String
                            strTotal = Decimal.Round((drCheckDetails.Item("ItemCost") * drCheckDetails.Item("ItemQuantity")), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), System.MidpointRounding.AwayFromZero)
                            If drCheckDetails.Item("Mode") = "Add" And drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertCheckDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, False, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    l_Check.InsertTimeEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, drCheckDetails.Item("ItemCost").ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.InsertExpenseEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, drCheckDetails.Item("ItemCost").ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If
                            End If

                            ' Edit items get a new detail line but update their existing time or
                            ' expense entry through ItemRecordID instead of adding another.
                            If drCheckDetails.Item("Mode") = "Edit" And drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertCheckDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strAccountId, l_strPayAcctId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, False, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    l_Check.UpdateTimeEntryForItem(drCheckDetails.Item("ItemRecordID").ToString, hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, drCheckDetails.Item("ItemCost").ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.UpdateExpenseEntryForItem(drCheckDetails.Item("ItemRecordID").ToString, hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, drCheckDetails.Item("ItemCost").ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If
                            End If
                        Next
                    End If
                    ' For charges the credit columns are passed with the purchase type and the
                    ' debit columns with the parent entry type; the credit path below passes them
                    ' the other way round.
                    ConvertCreditEntries("CreditAccountID", "CreditAmount", rdPurchase.SelectedValue, hdnAPTransID.Value, rdPurchase.SelectedValue)
                    ConvertCreditEntries("DebitAccountID", "DebitAmount", TransactionType.JRNL_PARENT_ENTRY, hdnAPTransID.Value, rdPurchase.SelectedValue)
                    ' Check details are refreshed with a new GUID, then the check number and date
                    ' are restamped and the parent amount is set from the form total.
                    l_Check.UpdateCheckDetails(Guid.NewGuid().ToString)
                    Dim APTrans2 As New APTransactionDetails
                    APTrans2.UpdateAPTransactionDetailsForCheckNo(hdnAPTransID.Value, txtCheckNo.Text.Replace("'", "''"), txtPaymentDate.Text)
                    l_Check.UpdateCheckDetailsIntoAPTransactionDetails(hdnAPTransID.Value, hdnPayeeType.Value, hdnPayeeId.Value, 0, "", l_strPayAcctId, "", gf_ConvertNumToUSDecimal(txtAmount.Text), "",
                                                                        0, True)
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Credit Card", "Modify", "Ref No. :" & txtCheckNo.Text)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                End If

            ElseIf rdPurchase.SelectedValue = TransactionType.CCCREDIT Then
                If hdnMode.Value = "New" Then
                    Dim l_guid As Guid
                    l_guid = Guid.NewGuid()
                    strCheckDetailsID = l_guid.ToString()
                    l_Check = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text)
                    l_Check.APTransactionFieldsForWriteCheck(strCheckDetailsID, hdnPayAcctID.Value, l_blnFromReadyToPayBills, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, rdPurchase.SelectedValue)
                    l_Check.InsertApTransactionOnly()
                    For Each drAcc As DataRow In tbAccountsSource.Rows
                        If (drAcc.Item("DebitAccountID").ToString <> "") Then
                            l_strAccountId = (drAcc.Item("DebitAccountID").ToString.Split("."))(0).Trim()
                        End If

                        If drAcc.Item("DebitAmount") <> 0 Then
                            l_Check.InsertChargeDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId, _
                                        drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0, _
                                        True, True)
                            If drAcc.Item("AccountLineID").ToString <> "" Then
                                fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID").ToString, False, strCheckDetailsID, False)
                            End If
                        End If
                    Next
                    If tbItemsSource.Rows.Count > 0 Then
                        For Each drCheckDetails As DataRow In tbItemsSource.Rows
                            Dim strBillable As Short = 0
                            If drCheckDetails.Item("ItemBillable").ToString = "1" Then
                                strBillable = -1
                            End If
                            If (drCheckDetails.Item("Account").ToString <> "") Then
                                l_strAccountId = (drCheckDetails.Item("Account").ToString.Split("."))(0).Trim()
                            Else
                                l_strAccountId = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If
                            Dim strTotal As String
                            strTotal = Decimal.Round((drCheckDetails.Item("ItemCost") * drCheckDetails.Item("ItemQuantity")), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), System.MidpointRounding.AwayFromZero)
                            If drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertChargeDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, True, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    ' Item cost is negated for credits, so time and expense
                                    ' entries carry a negative cost: 12.5 is sent as "-12.5".
                                    l_Check.InsertTimeEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, (-drCheckDetails.Item("ItemCost")).ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.InsertExpenseEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, (-drCheckDetails.Item("ItemCost")).ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If
                            End If
                        Next
                    End If
                    ' The parent row receives txtAmount.Text as typed, without
                    ' gf_ConvertNumToUSDecimal.
                    l_Check.InsertChargeDetailsIntoAPTransactionDetails(TransactionType.JRNL_PARENT_ENTRY, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, "", "", _
                                                                        txtAmount.Text, "", 0, False)

                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Credit Card", "New", "Ref No. :" & txtCheckNo.Text)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                Else
                    l_Check = New mdlAP.APWriteChecks(txtCheckNo.Text, txtPaymentDate.Text, gf_ConvertNumToUSDecimal(txtAmount.Text), txtPayee.Text)
                    l_Check.APTransactionFieldsForWriteCheck(hdnAPTransID.Value, hdnPayAcctID.Value, l_blnFromReadyToPayBills, hdnPayeeId.Value, hdnPayeeType.Value, txtMainMemo.Text, TransactionType.BILL)
                    If ViewState("fdt_DeletedAccounts") IsNot Nothing Then
                        dt_DeleteAccount = ViewState("fdt_DeletedAccounts")
                        DeleteAccounts(dt_DeleteAccount, hdnAPTransID.Value)
                    End If

                    If tbAccountsSource.Rows.Count > 0 Then
                        For Each drAcc As DataRow In tbAccountsSource.Rows
                            If (drAcc.Item("DebitAccountID").ToString <> "") Then
                                l_strAccountId = (drAcc.Item("DebitAccountID").ToString.Split("."))(0).Trim()
                            End If

                            If drAcc.Item("DebitAmount") <> 0 And drAcc.Item("Mode") = "Add" Then
                                l_Check.InsertChargeDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId,
                                    drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0,
                                    True, True, False)
                                If drAcc.Item("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID").ToString, False, hdnAPTransID.Value, False)
                                End If

                            ElseIf drAcc.Item("DebitAmount") <> 0 And drAcc.Item("Mode") = "Edit" Then

                                l_Check.UpdateChargeAccountIntoAPTransactionDetails(drAcc.Item("APTransDetailID").ToString, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId, _
                                                                            drAcc.Item("TransactionMemo").ToString.Replace("'", "''"), gf_ConvertNumToUSDecimal(drAcc.Item("DebitAmount").ToString), drAcc.Item("CLassID").ToString, 0, _
                                                                            False, rdPurchase.SelectedValue)

                                If drAcc.Item("AccountLineID").ToString <> "" Then
                                    fp_PutAccountLineDetails(l_strAccountId, drAcc.Item("AccountLineID").ToString, True, drAcc.Item("APTransDetailID").ToString, False)
                                End If
                            End If
                        Next
                    End If

                    If ViewState("fdt_DeletedItems") IsNot Nothing Then
                        dt_DeleteItems = ViewState("fdt_DeletedItems")
                        ' Credit edits remove deleted items through DeleteItemsCredit instead of
                        ' DeleteItems.
                        DeleteItemsCredit(dt_DeleteItems, hdnAPTransID.Value)
                    End If

                    If tbItemsSource.Rows.Count > 0 Then
                        ' Delete Existing Item Details ... 
                        Dim APTrans As New APTransactionDetails
                        APTrans.DeleteItemApTransactionDetailsEntries(hdnAPTransID.Value)

                        For Each drCheckDetails As DataRow In tbItemsSource.Rows
                            Dim strBillable As Short = 0
                            If drCheckDetails.Item("ItemBillable").ToString = "1" Then
                                strBillable = -1
                            End If
                            If (drCheckDetails.Item("Account").ToString <> "") Then
                                l_strAccountId = (drCheckDetails.Item("Account").ToString.Split("."))(0).Trim()
                            Else
                                l_strAccountId = HttpContext.Current.Session("cDefaultExpenseAccount")
                            End If
                            Dim strTotal As String
                            strTotal = Decimal.Round((drCheckDetails.Item("ItemCost") * drCheckDetails.Item("ItemQuantity")), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), System.MidpointRounding.AwayFromZero)
                            If drCheckDetails.Item("Mode") = "Add" And drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertChargeDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, True, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    l_Check.InsertTimeEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, (-drCheckDetails.Item("ItemCost")).ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.InsertExpenseEntryForItem(hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, (-drCheckDetails.Item("ItemCost")).ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If

                            End If

                            If drCheckDetails.Item("Mode") = "Edit" And drCheckDetails.Item("ItemAmount") <> 0 Then
                                l_Check.InsertChargeDetailsIntoAPTransactionDetails(rdPurchase.SelectedValue, hdnPayeeType.Value, hdnPayeeId.Value, 0, l_strPayAcctId, l_strAccountId, _
                                            "", gf_ConvertNumToUSDecimal(strTotal), drCheckDetails.Item("CLassID").ToString, True, True, False)

                                If drCheckDetails.Item("ItemType").ToString = "Activity" Then
                                    l_Check.UpdateTimeEntryForItem(drCheckDetails.Item("ItemRecordID").ToString, hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString, drCheckDetails.Item("ItemQuantity").ToString,
                                                                   drCheckDetails.Item("ItemDescription").ToString, txtPaymentDate.Text, strBillable, (-drCheckDetails.Item("ItemCost")).ToString, sPaymentType,
                                                                   l_strAccountId, drCheckDetails.Item("CLassID").ToString)
                                ElseIf drCheckDetails.Item("ItemType").ToString = "Expense" Then
                                    l_Check.UpdateExpenseEntryForItem(drCheckDetails.Item("ItemRecordID").ToString, hdnPayeeId.Value, drCheckDetails.Item("ProjectID").ToString, drCheckDetails.Item("ItemID").ToString,
                                        drCheckDetails.Item("ItemDescription").ToString, (-drCheckDetails.Item("ItemCost")).ToString, strBillable, txtPaymentDate.Text, drCheckDetails.Item("ItemQuantity").ToString,
                                        sPaymentType, txtPaymentDate.Text, l_strAccountId, drCheckDetails.Item("CLassID").ToString, True)
                                End If
                            End If
                        Next
                    End If
                    l_Check.UpdateCheckDetails(Guid.NewGuid().ToString)
                    Dim APTrans2 As New APTransactionDetails
                    APTrans2.UpdateAPTransactionDetailsForCheckNo(hdnAPTransID.Value, txtCheckNo.Text.Replace("'", "''"), txtPaymentDate.Text)
                    ' Rebuilt as a BILL detail with the pay account and the l_strAccountId left by
                    ' the last loop iteration, then written after the ConvertCreditEntries calls.
                    APTrans2 = New APTransactionDetails(hdnAPTransID.Value, strDate, TransactionType.BILL, txtCheckNo.Text, hdnPayeeType.Value, hdnPayeeId.Value,
                                                                , l_strPayAcctId, l_strAccountId, String.Empty, gf_ConvertNumToUSDecimal(txtAmount.Text), String.Empty)
                    ConvertCreditEntries("DebitAccountID", "DebitAmount", rdPurchase.SelectedValue, hdnAPTransID.Value, rdPurchase.SelectedValue)
                    ConvertCreditEntries("CreditAccountID", "CreditAmount", TransactionType.JRNL_PARENT_ENTRY, hdnAPTransID.Value, rdPurchase.SelectedValue)
                    APTrans2.UpdateChargeAPTransactionDetails(False, "")
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Credit Card", "Modify", "Ref No. :" & txtCheckNo.Text)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(CreditCard), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                End If
            End If
            ' Clearing these flags and resetting the form happen only on the charge/credit path;
            ' the bill-pay path handles its own reset above.
            Session("FromAPWriteChecks") = Nothing
            Session("FromAPCreditCard") = Nothing
            fp_New()
        End If

    End Sub
#End Region

End Class
