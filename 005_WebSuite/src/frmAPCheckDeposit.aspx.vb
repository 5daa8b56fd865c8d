' Loads an already-paid vendor bill payment into the check-writing form, either for display or for
' discount edits. fp_APPayVendorBillMode copies the check and transaction GUIDs from the query
' string into hidden fields, then picks the reimbursable or non-reimbursable path. Both paths call
' fp_GetPaidBillDetails to fill the bank, check-number, payee and amount fields. The
' non-reimbursable path also fills the paid-bills grid with a computed amount due per bill.
' fp_UpateDiscountTransaction records a discount in a discount table kept in ViewState and adjusts
' the matching grid row. Hidden fields and ViewState carry IDs and discount state between
' postbacks.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class APWriteChecks
    Inherits BasePage

    ''' <summary>
    ''' Any IsReimbusreVB value other than "0" selects the reimbursable path; IsWriteChecks is only
    ''' passed on to fp_APReImbursableItems. A query-string ID is kept only if it parses as a GUID,
    ''' otherwise the hidden field keeps its earlier value. Later calls read the hidden fields, not
    ''' the locals.
    ''' </summary>
    Private Sub fp_APPayVendorBillMode(Optional ByVal IsReimbusreVB As String = "0", Optional ByVal IsWriteChecks As Boolean = False)
        Dim ls_Sql, ls_CheckNumber As String
        Dim lg_ParsedId As Guid
        ls_CheckNumber = "" : ls_Sql = ""
        If Me.ViewState("FromPayVB") = True Then
            If Request.QueryString("checkID") IsNot Nothing Then
                If Request.QueryString("checkID") <> "" AndAlso Guid.TryParse(Request.QueryString("checkID"), lg_ParsedId) Then
                    ls_CheckNumber = Request.QueryString("checkID")
                    hdnCheckId.Value = ls_CheckNumber
                End If
            End If
        End If
        If Me.ViewState("FromPayVB") = True Then
            If Request.QueryString("apTransID") IsNot Nothing Then
                If Request.QueryString("apTransID") <> "" AndAlso Guid.TryParse(Request.QueryString("apTransID"), lg_ParsedId) Then
                    ' ls_Sql is reused here to hold the transaction ID text, not a query.
                    ls_Sql = Request.QueryString("apTransID")
                    hdnAPTransID.Value = ls_Sql
                End If
            End If
        End If
        txtPayee.Enabled = False : hdnAccountsOnly.Value = ""
        If IsReimbusreVB <> "0" Then
            fp_ShowHidePayVB_Rem()
            fp_GetPaidBillDetails(hdnAPTransID.Value, hdnCheckId.Value)
            ' Must follow fp_GetPaidBillDetails, which sets txtAmount from the loaded row; before
            ' that call the box holds whatever was there earlier.
            hdnReImbursableAmount.Value = txtAmount.Text
            fp_APReimbTable(hdnAPTransID.Value, txtAmount.Text)
            fp_APReImbursableItems(IsWriteChecks)
        Else
            fp_ShowHidePayVB_NonRem()
            fp_GetPaidBillDetails(hdnAPTransID.Value, hdnCheckId.Value)
            fp_FillgridPaidBills(False, hdnAPTransID.Value)
        End If
    End Sub
    ''' <summary>
    ''' Fills the header, payee and bank controls from the first row of the check and transaction
    ''' query. It returns without touching any control unless both IDs parse as GUIDs. Exceptions
    ''' are logged and not rethrown, so the form can be left partly filled.
    ''' </summary>
    Private Sub fp_GetPaidBillDetails(ByVal APTransactionID As String, ByVal chkID As String)
        Dim ldt_BillDetails As DataTable
        Dim ls_Checknumber As String = ""
        Dim ls_Sql As String
        Dim lg_TransId, lg_CheckId As Guid
        Try
            ldt_BillDetails = Nothing
            If Not Guid.TryParse(APTransactionID, lg_TransId) OrElse Not Guid.TryParse(chkID, lg_CheckId) Then
                Exit Sub
            End If
            ls_Sql = "SELECT *  FROM [APTransactionTable], [CheckDetails]"
            ls_Sql += "WHERE [APTransactionTable].APTransactionID"
            ' GUID literal syntax differs by provider: JET gets {guid {...}}, any other provider
            ' gets a quoted braced string. Only the re-formatted parsed GUIDs are put into the
            ' text.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_Sql += " = {guid {" & lg_TransId.ToString() & "}}"
                ls_Sql += " AND [CheckDetails].CheckID = {guid {" & lg_CheckId.ToString() & "}}"
            Else
                ls_Sql += " = '{" & lg_TransId.ToString() & "}'"
                ls_Sql += " AND [CheckDetails].CheckID = '{" & lg_CheckId.ToString() & "}'"
            End If
            ldt_BillDetails = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Sql)
            If ldt_BillDetails.Rows.Count > 0 Then
                txtBankAccount.Text = ldt_BillDetails.Rows(0)("ParentAccountID") & ""
                ls_Checknumber = ldt_BillDetails.Rows(0)("CheckNumber") & ""
                ' The stored check number is classified by its text. Text containing "To Print"
                ' means a pending print: the box is ticked, the text moves to txtPreviousChecks
                ' and the number box is cleared and locked. Text containing "EFT" locks both the
                ' print option and the number. Any other non-empty text becomes an editable check
                ' number.
                If Not ls_Checknumber.ToString.Contains("To Print") Then
                    chkToPrint.Checked = False
                    If ls_Checknumber.ToString.Contains("EFT") Then
                        chkToPrint.Enabled = False
                        txtCheckNo.Text = ls_Checknumber
                        txtCheckNo.Enabled = False
                    ElseIf ls_Checknumber <> String.Empty Then
                        txtCheckNo.Text = ldt_BillDetails.Rows(0)("CheckNumber") & ""
                    End If
                Else
                    chkToPrint.Checked = True
                    txtPreviousChecks.Text = ls_Checknumber
                    txtCheckNo.Text = "" : txtCheckNo.Enabled = False
                End If
                ' Keeps the raw account text from the row before SetBankAccountForVendorBills runs
                ' and before the display name replaces it further down.
                hdnPrevBankAccount.Value = txtBankAccount.Text
                SetBankAccountForVendorBills()
                txtPaymentDate.Text = ldt_BillDetails.Rows(0)("TransactionDate") & ""
                txtAmount.Text = FormatNumber(ldt_BillDetails.Rows(0)("Amount"), HttpContext.Current.Session("DecimalPlacesForAmounts")) & ""
                ' SpellNumber reads the already formatted amount text, so it sees the session's
                ' decimal places.
                lblAmountInWords.Text = SpellNumber(txtAmount.Text)
                txtPayee.Text = ldt_BillDetails.Rows(0)("PayeeFullName") & ""
                lblAPCompany.Text = ldt_BillDetails.Rows(0)("PayeeCompany") & ""
                lblAPPayeeName.Text = ldt_BillDetails.Rows(0)("PayeeFullName") & ""
                lblStreet1.Text = ldt_BillDetails.Rows(0)("PayeeStreet1") & ""
                lblStreet2.Text = ldt_BillDetails.Rows(0)("PayeeStreet2") & ""
                lblCity.Text = ldt_BillDetails.Rows(0)("PayeeCity") & ""
                lblState.Text = ldt_BillDetails.Rows(0)("PayeeState") & ""
                lblZip.Text = ldt_BillDetails.Rows(0)("PayeeZip") & ""
                lblCountry.Text = ldt_BillDetails.Rows(0)("PayeeCountry") & ""
                txtMainMemo.Text = ldt_BillDetails.Rows(0)("TransactionMemo") & ""
                hdnAPTransID.Value = APTransactionID
                hdnCheckId.Value = chkID

                hdnPayeeId.Value = ldt_BillDetails.Rows(0)("PayeeID") & ""
                ' Payee type codes 0, 1 and 2 become Vendor, Employee and Client; any other value
                ' is stored as it stands.
                If (ldt_BillDetails.Rows(0)("PayeeType") & "") = "0" Then
                    hdnPayeeType.Value = "Vendor"
                ElseIf (ldt_BillDetails.Rows(0)("PayeeType") & "") = "1" Then
                    hdnPayeeType.Value = "Employee"
                ElseIf (ldt_BillDetails.Rows(0)("PayeeType") & "") = "2" Then
                    hdnPayeeType.Value = "Client"
                Else
                    hdnPayeeType.Value = ldt_BillDetails.Rows(0)("PayeeType") & ""
                End If

                ' The part before the first '.' is taken as the account ID. For example
                ' "1010.Checking" gives "1010", which is stored and then replaced in the box by
                ' its display name. The display-name step must come second because it overwrites
                ' the text being split.
                hdnPayAcctID.Value = txtBankAccount.Text.Split("."c)(0)
                txtBankAccount.Text = GetAccountDisplayName(txtBankAccount.Text.Split("."c)(0))
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Binds gridPaidBills with one row per bill detail of the given AP transaction. lb_SchemaOnly
    ''' appends WHERE 1=2, so only the columns come back. A non-empty ID that fails to parse as a
    ''' GUID exits before anything is bound.
    ''' </summary>
    Private Sub fp_FillgridPaidBills(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")
        Dim dt_Bills As DataTable
        Dim ls_Sql, ls_PaidAmount, ls_AppliedCredit, ls_CreditMemoNo As String
        Dim i As Integer
        Dim lg_TransId As Guid
        Try
            If APTransactionID <> "" Then
                If Not Guid.TryParse(APTransactionID, lg_TransId) Then
                    Exit Sub
                End If
                APTransactionID = lg_TransId.ToString()
            End If
            ' The TimeExpense derived table sums the Bill and JRNL_PARENT_ENTRY debit amounts per
            ' vendor bill to give the bill total. The outer join returns every detail row of those
            ' bills. Grouping on DebitAmount, TransactionType and the IDs keeps each distinct
            ' detail line apart, while the bill fields come through Max.
            ls_Sql = "SELECT Max(VendorBill.BillNumber) AS [Bill Number], Max(VendorBill.BillDueDate) AS [Due Date], Max(VendorBill.VendorID) AS Vendor," &
                     "Max(VendorBill.BillRef) AS [Ref No], " &
                     " MAX(TimeExpense.BillAmount) AS [Bill Amount],MAX(BillDate) AS [BillDate], " &
                     " MAX(APTransactionDetails.TransactionType) AS Type," &
                     "APTransactionDetails.DebitAmount AS [Pay Amount],APTransactionDetails.VendorBillID AS VendorBillID,APTransactionDetails.ApTransactionID AS ApTransactionID " &
                     " FROM (VendorBill INNER JOIN " &
                     " (     SELECT SUM(APTD.DebitAmount) as BillAmount,APTD.VendorBillID from ( VendorBill VB Inner JOIN APTransactionDetails APTD on VB.VendorBillID = APTD.VendorBillID ) " &
                     " WHERE APTD.TransactionType = " & mdlAP.TransactionType.Bill & " OR APTD.TransactionType = " & mdlAP.TransactionType.JRNL_PARENT_ENTRY &
                     "   GROUP by APTD.VendorBillID " &
                     " ) TimeExpense   ON VendorBill.VendorBillID = TimeExpense.VendorBillID " &
                     " ) INNER JOIN APTransactionDetails ON VendorBill.VendorBillID = APTransactionDetails.VendorBillID"
            If lb_SchemaOnly Then
                ls_Sql += " WHERE 1=2 "
            Else
                ls_Sql += " WHERE 1=1"
                If APTransactionID <> "" Then
                    ls_Sql += " AND APTransactionDetails.APTransactionID = "
                    ' This test compares to "SQL" without UCase, so any other provider text gets
                    ' the JET literal form.
                    If Session("gs_DataProvider") = "SQL" Then
                        ls_Sql = ls_Sql & "'" & APTransactionID & "'"
                    Else
                        ls_Sql = ls_Sql & "{guid {" & APTransactionID & "}}"
                    End If
                End If
            End If
            ls_Sql += " GROUP BY VendorBill.VendorBillID, APTransactionDetails.VendorBillID, APTransactionDetails.DebitAmount,APTransactionDetails.ApTransactionID,APTransactionDetails.TransactionType"
            dt_Bills = New DataTable
            dt_Bills = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Sql)
            ' Amount Due is added untyped and filled below as formatted text, not as a number.
            dt_Bills.Columns.Add("Amount Due")
            For i = 0 To dt_Bills.Rows.Count - 1
                ' Sum of BillPay and Discount debits on this bill from other AP transactions, that
                ' is, everything except the one being shown.
                ls_Sql = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE ( TransactionType=" & mdlAP.TransactionType.BillPay &
                            " OR TransactionType=" & mdlAP.TransactionType.Discount & ")" &
                            " AND VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_Sql = ls_Sql & "{guid {" & dt_Bills.Rows(i)("VendorBillID").ToString & "}} AND APTransactionID<>{guid {" & APTransactionID & "}};"
                Else
                    ls_Sql = ls_Sql & "'{" & dt_Bills.Rows(i)("VendorBillID").ToString & "}' AND APTransactionID<>'{" & APTransactionID & "}';"
                End If
                ls_AppliedCredit = gf_ExecuteQueryScalar(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))

                ' Same sum over every transaction, this one included: the bill's total paid
                ' amount.
                ls_Sql = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE ( TransactionType=" & mdlAP.TransactionType.BillPay &
                            " OR TransactionType=" & mdlAP.TransactionType.Discount & ")" &
                            " AND VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_Sql = ls_Sql & "{guid {" & dt_Bills.Rows(i)("VendorBillID").ToString & "}};"
                Else
                    ls_Sql = ls_Sql & "'{" & dt_Bills.Rows(i)("VendorBillID").ToString & "}'"
                End If
                ls_PaidAmount = gf_ExecuteQueryScalar(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))   'Claculates Paid Amount

                ' ls_CreditMemoNo holds the sum of credits applied to the bill, not a memo number.
                ls_Sql = "SELECT SUM(Amount) FROM APCreditUsed WHERE VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_Sql = ls_Sql & " {guid {" & dt_Bills.Rows(i)("VendorBillID").ToString & "}}"
                Else
                    ls_Sql = ls_Sql & "'{" & dt_Bills.Rows(i)("VendorBillID").ToString & "}'"
                End If
                ls_CreditMemoNo = gf_ExecuteQueryScalar(ls_Sql, CType(Session("cnGlobal"), OleDbConnection)) & ""
                ' Worked case: bill 500, total paid 300 (200 here, 100 elsewhere), credits 50. The
                ' first test fails because 300 is not over 500, and the bill is not below the paid
                ' total, so due = 500 − 300 = 200, then 200 − 50 = 150. When overpaid and other
                ' transactions are below this row's pay amount, due becomes 0 and the pay amount
                ' is cut to bill minus other payments.
                If ls_PaidAmount <> "" And dt_Bills.Rows(i)("Pay Amount") IsNot DBNull.Value Then
                    If (Val(ls_AppliedCredit) < dt_Bills.Rows(i)("Pay Amount") And ls_AppliedCredit <> "" _
                        And ls_PaidAmount > dt_Bills.Rows(i)("Bill Amount")) Then
                        dt_Bills.Rows(i)("Amount Due") = 0
                        dt_Bills.Rows(i)("Pay Amount") = dt_Bills.Rows(i)("Bill Amount") - Val(ls_AppliedCredit)
                    ElseIf dt_Bills.Rows(i)("Bill Amount") < Val(ls_PaidAmount) Then
                        dt_Bills.Rows(i)("Amount Due") = 0
                    Else
                        dt_Bills.Rows(i)("Amount Due") = dt_Bills.Rows(i)("Bill Amount") - gf_ConvertUSNumToGlobalDecimal(ls_PaidAmount)
                    End If
                    dt_Bills.Rows(i)("Amount Due") = dt_Bills.Rows(i)("Amount Due") - Val(ls_CreditMemoNo)
                End If
                ' Rows skipped by the test above still hold DBNull here and show a zero due.
                If dt_Bills.Rows(i)("Amount Due") Is DBNull.Value Then
                    dt_Bills.Rows(i)("Amount Due") = 0
                End If
                ' Formatted as currency with the session's decimal places; later code parses this
                ' text back into a number.
                dt_Bills.Rows(i)("Amount Due") = FormatCurrency(CDbl(dt_Bills.Rows(i)("Amount Due")), HttpContext.Current.Session("DecimalPlacesForAmounts"))

            Next i
            If dt_Bills.Rows.Count > 0 Then
                ' Discount-type detail rows are removed only after every row's amount due is
                ' computed, so they do not show as their own grid lines.
                dt_Bills = dt_Bills.Select("Type <>" & mdlAP.TransactionType.Discount).CopyToDataTable
            End If
            gridPaidBills.DataSource = dt_Bills
            gridPaidBills.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the discount panel. SelectedIndex 0 needs at least one item in ddDiscountAcct.
    ''' </summary>
    Private Sub fp_ClearDiscountDetails()
        lblVendor.Text = ""
        lblBillNo.Text = ""
        lblAmtDue.Text = ""
        lblDDate.Text = ""
        lblDiscount.Text = ""
        lblOriginalAmt.Text = ""
        lblAmtToPay.Text = ""
        txtDiscountAmt.Text = ""
        ddDiscountAcct.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Records a discount for one vendor bill, falling back to hdnDiscountVendorBillID when none is
    ''' passed. ViewState("ApplyDiscountWC") is reset to False and set True only when both a
    ''' discount amount and a discount account are present.
    ''' </summary>
    Private Sub fp_UpateDiscountTransaction(Optional ByVal discountVendorBillID As String = "", Optional ByVal discountApTransID As String = "")
        Dim lo_APDiscount As APDiscount
        Dim i As Int16
        Dim ls_VendorBillID, ls_AmountDue As String
        Dim ldbl_Discount, ldbl_NewAmountDue As Double
        Dim pt_PayAmount As TextBox
        Try
            If discountVendorBillID = "" Then discountVendorBillID = hdnDiscountVendorBillID.Value
            Me.ViewState("ApplyDiscountWC") = False
            If hdnDiscountAmt.Value <> String.Empty And hdnDiscountAcct.Value <> "" Then
                lo_APDiscount = New APDiscount
                lo_APDiscount.VendorBillID = discountVendorBillID
                lo_APDiscount.DiscountAmt = gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)
                lo_APDiscount.DiscountAccount = hdnDiscountAcct.Value
                Me.ViewState("ApplyDiscountWC") = True

                ' The structure is built only when the field is empty. A table already in
                ' ViewState then replaces it, otherwise fp_FillDiscountTable loads it for the
                ' current check.
                If dt_Discount Is Nothing Then
                    lo_APDiscount.DiscountTableStructure()
                    dt_Discount = lo_APDiscount.GetDiscountTable
                End If
                If Me.ViewState("DiscountTableWC") IsNot Nothing Then
                    dt_Discount = Me.ViewState("DiscountTableWC")
                    lo_APDiscount.DiscountTable = dt_Discount
                Else
                    fp_FillDiscountTable(False, hdnCheckId.Value, False)
                End If

                ' One entry per vendor bill: a new bill ID adds an entry, an existing one edits
                ' it. Quotes are doubled so the ID fits inside the filter literal. The table is
                ' saved back to ViewState so the next postback sees the change.
                If dt_Discount.Select("VendorBillID='" & discountVendorBillID.Replace("'", "''") & "'").Length = 0 Then
                    lo_APDiscount.AddNewDiscountEntry()
                Else
                    lo_APDiscount.EditDiscountEntry()
                End If
                Me.ViewState("DiscountTableWC") = dt_Discount


                ' Only grid rows whose VendorBillID cell equals the discount's bill are changed.
                For i = 0 To gridPaidBills.Rows.Count - 1
                    ls_VendorBillID = gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
                    If ls_VendorBillID = discountVendorBillID Then
                        ls_AmountDue = gf_ConvertUSNumToGlobalDecimal(gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text)
                        pt_PayAmount = gridPaidBills.Rows(i).FindControl("txtPayAmtGrid")
                        ldbl_Discount = 0
                        If CType(gridPaidBills.Rows(i).FindControl("hdnPrevDiscountAmt"), HiddenField).Value <> "" Then
                            ldbl_Discount = gf_ConvertUSNumToGlobalDecimal(CType(gridPaidBills.Rows(i).FindControl("hdnPrevDiscountAmt"), HiddenField).Value)
                        End If
                        CType(gridPaidBills.Rows(i).FindControl("hdnPrevAmountDue"), HiddenField).Value = gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
                        ldbl_NewAmountDue = 0
                        ' The previous discount is added back before the new one is taken off, so
                        ' repeated edits do not add up. Example: due 150, earlier discount 10, new
                        ' 25 gives 150 + 10 − 25 = 135.
                        ldbl_NewAmountDue = ls_AmountDue + (ldbl_Discount - gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value))
                        gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text = gf_ConvertUSNumToGlobalDecimal(ldbl_NewAmountDue)
                        ' hdnPrevAmountDue keeps the text from before this change,
                        ' hdnAmountDueUpdated the new value, and hdnIsAmountDueUpdated flags the
                        ' row as changed.
                        CType(gridPaidBills.Rows(i).FindControl("hdnAmountDueUpdated"), HiddenField).Value = gridPaidBills.Rows(i).Cells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
                        CType(gridPaidBills.Rows(i).FindControl("hdnIsAmountDueUpdated"), HiddenField).Value = "True"
                        pt_PayAmount.Enabled = True
                        CType(gridPaidBills.Rows(i).FindControl("hdnDiscountAmt"), HiddenField).Value = hdnDiscountAmt.Value
                        lblAmtDue.Text = CType(gridPaidBills.Rows(i).FindControl("hdnAmountDueUpdated"), HiddenField).Value
                        ' The new discount becomes the row's previous discount, so the next edit
                        ' reverses it. hdnDiscountAmt only carries the value into the labels and
                        ' is then cleared.
                        CType(gridPaidBills.Rows(i).FindControl("hdnPrevDiscountAmt"), HiddenField).Value = CType(gridPaidBills.Rows(i).FindControl("hdnDiscountAmt"), HiddenField).Value
                        lblDiscount.Text = CType(gridPaidBills.Rows(i).FindControl("hdnDiscountAmt"), HiddenField).Value
                        txtDiscountAmt.Text = lblDiscount.Text
                        CType(gridPaidBills.Rows(i).FindControl("hdnDiscountAmt"), HiddenField).Value = ""
                        CType(gridPaidBills.Rows(i).FindControl("hdnDiscountAmt"), HiddenField).Value = ""

                    End If
                Next
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
End Class
