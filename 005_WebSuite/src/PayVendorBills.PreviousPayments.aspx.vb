' Loads a vendor's earlier payments into the previous-payments grid, fills the payment-method and
' discount-account dropdowns, and clears page state after a save. The grid comes from one query
' that joins three SELECTs with UNION ALL: payment lines tied to a bill, payments with no bill
' grouped per transaction, and credits used. The SQL wording changes with the session's data
' provider value. Filters come from the payee range boxes and from either the due-date option or
' the bill-number option. The save handler clears flags, calls fp_SavePayment, then resets the
' hidden fields and the discount and credit state, in that order.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Math
Partial Public Class PayVendorBills
    Inherits BasePage

#Region "Function"

    ''' <summary>
    ''' fp_FillGridPreviousPayments: filling related previous payments grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_FillGridPreviousPayments(Optional ByVal sortExp As String = "")
        ' Any exception from building the query, reading the data or binding is passed to
        ' gp_LogExceptionHandler, and the grid is left as it was.
        Try
            Dim dtPreviousPayments As New DataTable

            ' These grid totals are set to zero on every fill, before DataBind runs.
            ViewState("TotalDiscount") = 0    'Calculating Total Discount Amount for Prev Pay Gird.
            ViewState("TotalCredits") = 0    'Calculating Total Credit Amount for Prev Pay Gird.
            ViewState("TotalAmtDue") = 0    'Calculating Total Amount Due for Prev Pay Gird.
            ViewState("TotalPayAmt") = 0   'Calculating Total Pay Amount for Prev Pay Gird.
            ViewState("TotalPreAmount") = 0

            Dim strSQL As String
            ' The first SELECT returns one row per payment line linked to a bill. Type is 0 when
            ' no CheckDetails row joins (shown as "Credit Card Payment", dated by the transaction
            ' date) and 1 otherwise. Only an exact "SQL" value takes the CASE form; any other
            ' value takes the Access IIF form.
            If Session("gs_DataProvider") = "SQL" Then
                strSQL = "SELECT CASE WHEN CheckDetails.CheckID IS NULL THEN 0 ELSE 1 END AS Type,"
                strSQL &= "CASE WHEN CheckDetails.CheckID IS NULL THEN 'Credit Card Payment' ELSE CheckDetails.CheckNumber  END AS [Check Number],  "
                strSQL &= "CASE WHEN CheckDetails.CheckID IS NULL THEN AD1.TransactionDate ELSE CheckDetails.CheckDate END AS [Check Date],"
            Else
                strSQL = "SELECT IIF(CheckDetails.CheckID IS NULL, 0, 1) AS Type,"
                strSQL &= "IIF(CheckDetails.CheckID  IS NULL ,'Credit Card Payment',CheckDetails.CheckNumber) AS [Check Number],  "
                strSQL &= "IIF(CheckDetails.CheckID IS NULL,AD1.TransactionDate ,CheckDetails.CheckDate ) AS [Check Date],"
            End If
            ' UNION ALL matches columns by position, so all three SELECTs must keep these 15
            ' columns in this order. Adding a column to one part means adding it to the other two.
            strSQL &= "CheckDetails.CheckID AS [CheckID],"
            strSQL &= "AD1.PayeeID AS [Payee], AD1.DebitAmount AS Amount, "
            strSQL &= "VendorBill.VendorID, AD1.TransactionMemo AS [Memo], VendorBill.BillNumber, VendorBill.BillDueDate, AD1.VendorBillID,VendorBill.IsSystem, AD1.APTransactionID,AD2.CreditAccountID,"
            strSQL &= "AccountList.AccountID + ' . ' + AccountList.AccountName  AS [Cash Account] "
            ' AD1 and AD2 are two detail rows of the same AP transaction. AD2's credit account is
            ' joined to AccountList to build the "ID . Name" cash account text. Because this is an
            ' inner join, lines whose credit account has no AccountList row are dropped.
            strSQL &= "FROM (((APTransactionDetails AD1 INNER JOIN "
            strSQL &= "APTransactionDetails AD2 ON AD1.APTransactionID=AD2.APTransactionID) "
            strSQL &= "INNER JOIN AccountList ON AccountList.AccountID=AD2.CreditAccountID ) LEFT JOIN CheckDetails "
            strSQL &= "ON AD1.APTransactionID = CheckDetails.APTransactionID) INNER JOIN VendorBill ON AD1.VendorBillID = VendorBill.VendorBillID "
            ' Type 11 is excluded on both sides of the join, and types 6 and 35 on the AD1 side.
            ' The numbers are concatenated into the SQL as literals.
            strSQL &= "WHERE AD1.VendorBillID IS NOT NULL AND AD1.TransactionType <> " & 11 & " AND AD2.TransactionType <> " & 11
            strSQL &= " AND AD1.TransactionType <> " & 6 & " AND AD1.TransactionType <> " & 35

            'Showing payments only which are created with accounts in case account delete it is giving blank entry in the grid
            strSQL &= " AND Ad1.DebitAccountID Is Not NULL And Ad2.CreditAccountID Is Not NULL"

            ' The payee range applies only when the From box has text. The To box is used as
            ' typed, and quotes are doubled to keep the string literal intact.
            If txtFromPayeeID.Text <> "" Then
                strSQL &= " AND VendorBill.VendorID BETWEEN '" & Replace(txtFromPayeeID.Text, "'", "''") & "' AND '" & Replace(txtToPayeeID.Text, "'", "''") & "' "
            End If

            ' The due-date and bill-number filters exclude each other and apply only to this first
            ' SELECT. SQL Server gets a quoted date, while the other provider gets #-delimited Jet
            ' syntax. If CDate fails on bad text, the error goes to the Catch block.
            If rdDueOnBefore.Checked = True AndAlso txtDueOnBefore.Text <> "" Then
                If Session("gs_DataProvider").ToString().ToUpper() = "SQL" Then
                    strSQL &= " AND VendorBill.BillDueDate <= '" & MakeUSDATE(CDate(txtDueOnBefore.Text)) & "' "
                Else
                    strSQL &= " AND VendorBill.BillDueDate <= #" & MakeUSDATE(CDate(txtDueOnBefore.Text)) & "# "
                End If
            ElseIf rdBillNo.Checked = True AndAlso txtBillNo.Text.Trim <> "" Then
                ' The bill filter matches the hidden field's bill ID, not the typed bill number.
                ' If that value does not parse as a GUID, selBillGuid keeps its initial value.
                Dim selBillGuid As Guid = Guid.Empty
                Guid.TryParse(hdnSelBillNoVBID.Value, selBillGuid)
                If Session("gs_DataProvider").ToString().ToUpper() = "SQL" Then
                    strSQL &= " AND VendorBill.VendorBillID = '{" & selBillGuid.ToString() & "}' "
                Else
                    strSQL &= " AND VendorBill.VendorBillID = {guid {" & selBillGuid.ToString() & "}} "
                End If
            End If

            strSQL &= " UNION ALL "

            ' The second SELECT covers payments with no bill. These are grouped by transaction, so
            ' several lines become one row with a summed Amount, and every other column is wrapped
            ' in MAX. CheckID is turned into text before MAX. In the Access branch a null CheckID
            ' becomes an empty string.
            If Session("gs_DataProvider") = "SQL" Then
                strSQL &= "SELECT MAX(CASE WHEN CheckDetails.CheckID IS NULL THEN 0 ELSE 1 END) AS Type,"
                strSQL &= "MAX(CASE WHEN CheckDetails.CheckID IS NULL THEN 'Credit Card Payment' ELSE CheckDetails.CheckNumber  END) AS [Check Number],  "
                strSQL &= "MAX(CASE WHEN CheckDetails.CheckID IS NULL THEN AD1.TransactionDate ELSE CheckDetails.CheckDate END) AS [Check Date],"
                strSQL &= "MAX(Convert(Varchar(60),CheckDetails.CheckID)) AS CheckID,"
            Else
                strSQL &= "SELECT MAX(IIF(CheckDetails.CheckID IS NULL, 0, 1)) AS Type,"
                strSQL &= "MAX(IIF(CheckDetails.CheckID  IS NULL ,'Credit Card Payment',CheckDetails.CheckNumber)) AS [Check Number],  "
                strSQL &= "MAX(IIF(CheckDetails.CheckID IS NULL,AD1.TransactionDate ,CheckDetails.CheckDate )) AS [Check Date],"
                strSQL &= "MAX(Cstr(IIF(IsNull(CheckDetails.CheckID),'',CheckDetails.CheckID))) AS CheckID,"
            End If
            strSQL &= "MAX(AD1.PayeeID) AS [Payee], Sum(AD1.DebitAmount) AS Amount, "
            ' The bill columns are null here, and the IsSystem position holds -1 for these rows.
            strSQL &= "null AS VendorID, null as [Memo],null AS BillNumber, "
            strSQL &= "null AS BillDueDate,"
            strSQL &= "AD1.VendorBillID,-1, AD1.APTransactionID, MAX(AD2.CreditAccountID) AS CreditAccountID, "
            strSQL &= "MAX(AccountList.AccountID + ' . ' + AccountList.AccountName)  AS [Cash Account] "
            strSQL &= "FROM ((APTransactionDetails AD1 INNER JOIN "
            strSQL &= "APTransactionDetails AD2 ON AD1.APTransactionID=AD2.APTransactionID) "
            strSQL &= "INNER JOIN AccountList ON AccountList.AccountID=AD2.CreditAccountID ) LEFT JOIN CheckDetails "
            strSQL &= "ON AD1.APTransactionID = CheckDetails.APTransactionID  "
            ' The condition VendorBillID IS NULL is the opposite of the first SELECT's condition,
            ' so no line appears in both parts.
            strSQL &= "WHERE  AD1.VendorBillID IS NULL AND  AD1.TransactionType <> " & 11 & " AND AD2.TransactionType <> " & 11

            'Showing payments only which are created with accounts in case account delete it is giving blank entry in the grid
            strSQL &= " AND AD1.DebitAccountID Is Not NULL And Ad2.CreditAccountID Is Not NULL"

            strSQL &= " AND AD1.TransactionType = " & -4
            strSQL &= " AND AD1.TransactionType <> " & 6 & " AND AD1.TransactionType <> " & 35
            ' With no bill joined, the payee range is tested against AD1.PayeeID instead of
            ' VendorBill.VendorID. The due-date and bill filters do not reach this part or the
            ' third one.
            If txtFromPayeeID.Text <> "" Then
                strSQL &= " AND AD1.PayeeID BETWEEN '" & Replace(txtFromPayeeID.Text, "'", "''") & "' AND '" & Replace(txtToPayeeID.Text, "'", "''") & "' "
            End If
            strSQL &= " Group BY AD1.APTransactionID,AD1.VendorBillID"

            ' The third SELECT lists credits used, with Type '3' and the label 'Credit Used'.
            ' CreditID fills the CheckID position, PayBillTransactionID fills the APTransactionID
            ' position, and the two account columns are empty strings. The LEFT JOIN keeps a
            ' credit even when its bill is missing, leaving the bill columns null.
            strSQL &= " UNION ALL SELECT '3','Credit Used', TransactionDate ,CreditID,APC.vendorID,Amount,APC.VendorID,BillMemo,BillNumber,BillDueDate,APC.VendorBillID,0,PayBillTransactionID,'',''   FROM APCreditUsed APC LEFT JOIN VendorBill VB ON "
            strSQL &= " APC.VendorBillID=VB.VendorBillID  "

            If txtFromPayeeID.Text <> "" Then
                strSQL &= " WHERE APC.VendorID BETWEEN '" & Replace(txtFromPayeeID.Text, "'", "''") & "' AND '" & Replace(txtToPayeeID.Text, "'", "''") & "'"
            End If
            strSQL &= ";"

            dtPreviousPayments = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQL)


            ' The page size comes from the rows dropdown.
            gridPreviousPayments.PageSize = ddRows.SelectedValue

            ' A sort expression is applied through the table's DefaultView, so it must name result
            ' columns, for example "[Check Date] DESC". An invalid name throws and is caught
            ' below.
            If sortExp <> "" Then
                Dim dv As DataView = Nothing
                dv = dtPreviousPayments.DefaultView
                dv.Sort = sortExp
                gridPreviousPayments.DataSource = Nothing
                gridPreviousPayments.DataSource = dv
                gridPreviousPayments.DataBind()
            Else

                gridPreviousPayments.DataSource = dtPreviousPayments
                gridPreviousPayments.DataBind()
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' fp_FillPayVBCombo: filling Pay bill combo in the AP Aging Grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_FillPayVBCombo()
        ' The payment methods are fixed rows with values 0 for Check, 1 for Credit Card and 2 for
        ' EFT. SelectedIndex 0 makes Check the default.
        Dim drPayVB As DataRow
        Dim dt As DataTable
        Dim strSQL As String
        Try
            dt = New DataTable
            dt.Columns.Add("PaymentTypeName")
            dt.Columns.Add("PaymentTypeValue")

            drPayVB = dt.NewRow
            drPayVB("PaymentTypeName") = "Check"
            drPayVB("PaymentTypeValue") = "0"
            dt.Rows.Add(drPayVB)

            drPayVB = dt.NewRow
            drPayVB("PaymentTypeName") = "Credit Card"
            drPayVB("PaymentTypeValue") = "1"
            dt.Rows.Add(drPayVB)

            drPayVB = dt.NewRow
            drPayVB("PaymentTypeName") = "EFT"
            drPayVB("PaymentTypeValue") = "2"
            dt.Rows.Add(drPayVB)

            ddPaymentMethod.DataTextField = "PaymentTypeName"
            ddPaymentMethod.DataValueField = "PaymentTypeValue"
            ddPaymentMethod.DataSource = dt
            ddPaymentMethod.DataBind()

            ddPaymentMethod.SelectedIndex = 0


            ' Discount accounts are shown as "Name | TypeName". Jet joins strings with & and the
            ' other providers use +.
            strSQL = "SELECT AccountID, "
            If Session("gs_DataProvider").ToUpper = "JET" Then
                strSQL = strSQL & "AccountName & ' | ' & AccountTypeName AS [AccountName] "
            Else
                strSQL = strSQL & "AccountName + ' | ' + AccountTypeName AS [AccountName] "
            End If
            strSQL = strSQL & "FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
            ' Account types 0, 1, 2, 10 and 12 are left out. The ORDER BY puts type 8 first. In
            ' Jet the comparison is True (-1) for type 8, which sorts before False (0) in
            ' ascending order. The other providers get the same result from CASE giving 1 or 2.
            strSQL = strSQL & " WHERE AccountList.AccountTypeID NOT IN (0,1,2,10,12) ORDER BY "
            ' bug id 18442
            If Session("gs_DataProvider").ToUpper = "JET" Then
                strSQL = strSQL & "AccountList.AccountTypeID=8"
            Else
                strSQL = strSQL & "CASE AccountList.AccountTypeID WHEN 8 THEN 1 Else 2 END"
            End If

            dt = Nothing
            dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQL)

            ddDiscountAcct.DataSource = dt
            ddDiscountAcct.DataValueField = "AccountID"
            ddDiscountAcct.DataTextField = "AccountName"
            ddDiscountAcct.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' lnkSave_Click: raise when save buttom clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        ' The credit-dialog flag, the session list of check IDs and FromPayment are cleared before
        ' fp_SavePayment runs. After the save, the hidden fields and the discount and credit state
        ' are reset.
        hdnLaunchCreditDialog.Value = ""
        Session("AssignCheckNo_CheckIDs") = Nothing
        ViewState("FromPayment") = False
        fp_SavePayment()
        fp_ResetHiddenFields()
        fp_ResetDiscountCreditVariables()

    End Sub

    ''' <summary>
    ''' Clears the discount table, the apply-discount flag, the bill-credit table and the discount
    ''' and credit hidden fields.
    ''' </summary>
    Private Sub fp_ResetDiscountCreditVariables()
        ViewState("DiscountTable") = Nothing
        ViewState("ApplyDiscount") = False
        ViewState("dt_billcredit") = Nothing
        hdnAmountToUse.Value = ""
        hdnApplyCredit.Value = ""
        hdnLaunchCreditDialog.Value = ""
        hdnDiscountAcct.Value = ""
        hdnDiscountAcct.Value = ""
        hdnIsTabDiscCredit.Value = "" 'Unique ID Bug 21471
    End Sub

    ''' <summary>
    ''' Clears the selected vendor, bill, account and transaction hidden fields. This includes
    ''' hdnSelBillNoVBID, which fp_FillGridPreviousPayments reads for the bill-number filter.
    ''' </summary>
    Private Sub fp_ResetHiddenFields()
        hdnVendorBillID.Value = ""
        hdnSelBillNoVBID.Value = ""
        hdnVendorID.Value = ""
        hdnAPAccountID.Value = ""
        hdnDiscountAmt.Value = ""
        hdnDiscountAcct.Value = ""
        hdnApplyCredit.Value = ""
        hdnAPTransactionID.Value = ""
        hdnAmountToUse.Value = ""
        hdnIsSystem.Value = ""
        hdnIsSystemPrevPay.Value = ""
    End Sub

End Class
