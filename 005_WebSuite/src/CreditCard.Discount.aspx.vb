' Records early-payment discounts on the vendor bills checked in the paid-bills grid as paired
' debit and credit rows in the TransactionDetails table. fp_Discount reads the discount amounts
' and accounts from a table kept in ViewState. For bills with no discount row yet, it adds a new
' debit row and a new credit row. For bills that already have one, it updates the debit row in
' memory and the credit row through a direct SQL UPDATE. GetDebitAccountID and
' fp_UpdateDiscountCreditEntry build SQL whose date and GUID literals follow the JET or non-JET
' syntax chosen by the session data provider, with fp_SqlGuid normalising every GUID first.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports WebSuite.mdlGDataAccess
Imports WebSuite.mdlGProc

Partial Class CreditCard
    Inherits BasePage

#Region " Discount Routines "

    ''' <summary>
    ''' Runs once per checked grid row. Any exception is logged rather than rethrown, so a failure
    ''' part way through leaves earlier rows already saved.
    ''' </summary>
    Private Sub fp_Discount()
        Dim iCounter As Short
        Dim sVendorBillID As String
        Dim txtPayAmtGrid As TextBox
        Dim rowDiscount() As DataRow
        Dim NewRowDebit, NewRowCredit As DataRow
        Dim sDebitAccountID As String
        Dim arrDebits() As DataRow

        Try
            ' The discount table is restored from ViewState and must already hold one or more rows
            ' per bill, with VendorBillID, AccountID and DiscountAmount columns, for the Compute
            ' calls below.
            dt_Discount = Me.ViewState("DiscountTableWC")
            ' These calls come before the loop because it reads ds_DiscountAPTD and
            ' ds_TransactionDetails and writes to ds_TransactionDetails.
            fp_APTransactionDetails(False, "")
            fp_FillDiscountTable(False, hdnAPTransID.Value, True)
            If gridPaidBills.Visible = True Then
                For iCounter = 0 To gridPaidBills.Rows.Count - 1
                    If CType(gridPaidBills.Rows(iCounter).FindControl("chkSelPaidBill"), CheckBox).Checked = True Then
                        sVendorBillID = gridPaidBills.Rows(iCounter).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
                        lblAmtDue.Text = gridPaidBills.Rows(iCounter).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
                        txtPayAmtGrid = CType(gridPaidBills.Rows(iCounter).FindControl("txtPayAmtGrid"), TextBox)
                        ' Looks for an existing discount row for this bill within the current AP
                        ' transaction. Whether one exists decides between inserting a new pair and
                        ' updating the existing one.
                        rowDiscount = ds_DiscountAPTD.Tables("DiscountAPTD").Select("VendorBillID='" & sVendorBillID & "' AND ApTransactionID='" & hdnAPTransID.Value & "'")
                        If rowDiscount.Length > 0 Then
                            lblDiscount.Text = rowDiscount(0)("DebitAmount").ToString & ""
                        Else : lblDiscount.Text = "0"
                        End If
                        If rowDiscount.Length = 0 Then
                            'New
                            If dt_Discount.Rows.Count = 0 Then
                                ' Exit Sub leaves the whole method, not just this row, so later
                                ' grid rows are not processed and the Update at the end of the
                                ' loop is skipped for this iteration.
                                Exit Sub
                            Else
                                ' A new discount is written as two rows: a debit row against the
                                ' bill's existing debit account and a credit row against the
                                ' discount account. The debit row never sets CreditAccountID and
                                ' the credit row never sets DebitAccountID, and the update branch
                                ' relies on exactly that to tell them apart.
                                NewRowDebit = ds_TransactionDetails.Tables("TransactionDetails").NewRow
                                NewRowCredit = ds_TransactionDetails.Tables("TransactionDetails").NewRow
                                NewRowDebit("APTransDetailID") = System.Guid.NewGuid.ToString()
                                NewRowCredit("APTransDetailID") = System.Guid.NewGuid.ToString()
                                NewRowDebit("APTransactionID") = hdnAPTransID.Value
                                NewRowCredit("APTransactionID") = hdnAPTransID.Value
                                NewRowDebit("TransactionDate") = txtPaymentDate.Text
                                NewRowCredit("TransactionDate") = txtPaymentDate.Text
                                NewRowDebit("TransactionType") = TransactionType.Discount
                                NewRowCredit("TransactionType") = TransactionType.Discount
                                NewRowDebit("Ref") = gridPaidBills.Rows(iCounter).Cells(1).Text
                                NewRowCredit("Ref") = gridPaidBills.Rows(iCounter).Cells(1).Text
                                NewRowDebit("PayeeType") = hdnPayeeType.Value
                                NewRowCredit("PayeeType") = hdnPayeeType.Value
                                NewRowDebit("PayeeID") = hdnPayeeId.Value
                                NewRowCredit("PayeeID") = hdnPayeeId.Value
                                NewRowDebit("isCleared") = 0
                                NewRowCredit("isCleared") = 0
                                ' The debit account is read from the database as the largest
                                ' DebitAccountID already stored for this transaction and bill with
                                ' transaction type 4.
                                sDebitAccountID = Me.GetDebitAccountID(hdnAPTransID.Value, sVendorBillID)
                                NewRowDebit("DebitAccountID") = sDebitAccountID
                                NewRowDebit("ThisAccountID") = sDebitAccountID
                                ' Each MAX is taken separately over the bill's rows in
                                ' dt_Discount, so an account and an amount are picked even when
                                ' the table holds several rows for the bill.
                                NewRowCredit("CreditAccountID") = dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & sVendorBillID & "'")
                                NewRowCredit("ThisAccountID") = dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & sVendorBillID & "'")
                                NewRowDebit("DebitAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & sVendorBillID & "'")
                                NewRowCredit("CreditAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & sVendorBillID & "'")
                                NewRowDebit("LastUpdated") = Date.UtcNow
                                NewRowCredit("LastUpdated") = Date.UtcNow
                                NewRowDebit("LastUpdatedBy") = Session("gs_UserID")
                                NewRowCredit("LastUpdatedBy") = Session("gs_UserID")
                                NewRowDebit("CreatedOn") = Date.UtcNow
                                NewRowCredit("CreatedOn") = Date.UtcNow
                                NewRowDebit("VendorBillID") = sVendorBillID
                                NewRowCredit("VendorBillID") = sVendorBillID
                                ' Only the debit row carries the payee as its account line.
                                NewRowDebit("AccountLineID") = hdnPayeeId.Value
                                NewRowDebit("AccountLineIDType") = hdnPayeeType.Value
                                ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(NewRowDebit)
                                ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(NewRowCredit)
                            End If
                        Else
                            'Else Update Discount
                            If Not IsDBNull(dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & sVendorBillID & "'")) Then
                            ' The debit half is found by CreditAccountID being NULL and is changed
                            ' only in the in-memory table. It is saved by the adapter Update
                            ' below.
                            arrDebits = ds_TransactionDetails.Tables("TransactionDetails").Select("VendorBillID='" & sVendorBillID & "' AND ApTransactionID='" & hdnAPTransID.Value & "' AND TransactionType= " & TransactionType.Discount & " AND CreditAccountID Is NULL")
                            If arrDebits.Length > 0 Then
                                arrDebits(0)("DebitAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & sVendorBillID & "'")
                                arrDebits(0)("LastUpdated") = Date.UtcNow.ToString
                                arrDebits(0)("LastUpdatedBy") = Session("gs_UserID")

                                sDebitAccountID = Me.GetDebitAccountID(hdnAPTransID.Value, sVendorBillID)
                                arrDebits(0)("DebitAccountID") = sDebitAccountID
                                arrDebits(0)("ThisAccountID") = sDebitAccountID
                            End If
                            ' The credit half is updated straight in the database, matched by
                            ' DebitAccountID being NULL, so it does not depend on that row being
                            ' loaded in ds_TransactionDetails.
                            Me.fp_UpdateDiscountCreditEntry(dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & sVendorBillID & "'"), dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & sVendorBillID & "'"), sVendorBillID)
                            End If
                        End If
                    End If
                    ' Runs on every grid iteration, checked or not, and pushes whatever rows were
                    ' added or changed so far. Unchanged rows cause no database work.
                    da_TransactionDetails.Update(ds_TransactionDetails, "TransactionDetails")
                Next iCounter
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The declared type is omitted, so the scalar is returned as Object. It may be Nothing or
    ''' DBNull when no matching detail exists, and that value is then stored as-is in the debit row.
    ''' </summary>
    Private Function GetDebitAccountID(ByVal apTransactionID As String, ByVal vendorBillID As String)
        Dim sSqlString As String = "Select MAX(DebitAccountID) From  [APTransactionDetails] WHERE APTransactionID="
        ' JET expects a GUID literal in the form {guid {...}}, while other providers get a quoted
        ' braced string. Both are built from the normalised value.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSqlString &= "{guid {" & fp_SqlGuid(apTransactionID) & "}}"
        Else
            sSqlString &= "'{" & fp_SqlGuid(apTransactionID) & "}'"
        End If

        sSqlString &= " AND VendorBillID="
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSqlString &= "{guid {" & fp_SqlGuid(vendorBillID) & "}}"
        Else
            sSqlString &= "'{" & fp_SqlGuid(vendorBillID) & "}'"
        End If
        sSqlString &= " AND TransactionType=" & 4 & ""

        ' The query runs on the connection held in the session under "cnGlobal".
        Return gf_ExecuteQueryScalar(sSqlString, Context.Session("cnGlobal"))

    End Function

    ''' <summary>
    ''' The amount and account arrive as strings converted from the Compute results. The amount is
    ''' inserted unquoted, so it has to read as a numeric literal in SQL.
    ''' </summary>
    Private Sub fp_UpdateDiscountCreditEntry(ByVal creditAmount As String, ByVal creditAccountID As String, ByVal VendorBillID As String)
        Dim sDate As String
        Dim strUpdateCredit As String
        Try
            ' Assigning Date.Now to a String gives its culture-formatted text. MakeUSDATE then
            ' rewrites it, and the result is wrapped in # for JET or single quotes otherwise.
            sDate = (Date.Now)
            If UCase(System.Web.HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sDate = "#" & MakeUSDATE(sDate, False) & "#"
            Else : sDate = "'" & MakeUSDATE(sDate, False) & "'"
            End If
            ' Single quotes in the account ID are doubled so the value stays inside its SQL string
            ' literal.
            strUpdateCredit = "Update APTransactionDetails SET " _
            & "CreditAmount=" & creditAmount _
            & ", CreditAccountID='" & Replace(creditAccountID, "'", "''") _
            & "', ThisAccountID = '" & Replace(creditAccountID, "'", "''") _
            & "', LastUpdated=" & sDate & ", LastUpdatedBy='" & Session("gs_UserID") & "'"
            strUpdateCredit = strUpdateCredit & " WHERE ApTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                strUpdateCredit = strUpdateCredit & "{guid {" & fp_SqlGuid(hdnAPTransID.Value) & "}}"
            Else : strUpdateCredit = strUpdateCredit & "'{" & fp_SqlGuid(hdnAPTransID.Value) & "}'"
            End If
            ' The same JET/non-JET GUID literal choice used for the transaction ID is applied
            ' inline here to the bill ID.
            strUpdateCredit = strUpdateCredit & " AND VendorBillID=" & If(UCase(Session("gs_DataProvider")) = "JET", "{guid {" & fp_SqlGuid(VendorBillID) & "}}", "'{" & fp_SqlGuid(VendorBillID) & "}'")
            ' The credit half of a discount pair is the row with no DebitAccountID, mirroring the
            ' CreditAccountID Is NULL filter used to find the debit half.
            strUpdateCredit = strUpdateCredit & " AND TransactionType= " & TransactionType.Discount & " AND DebitAccountID Is NULL;"
            gf_ExecuteQuery(Session("cnGlobal"), strUpdateCredit)
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Normalises a GUID string before it is embedded in SQL. For example,
    ''' "{ABCDEF01-2345-6789-ABCD-EF0123456789}" comes back as
    ''' "abcdef01-2345-6789-abcd-ef0123456789" without braces, and callers add their own braces.
    ''' </summary>
    Private Function fp_SqlGuid(ByVal value As String) As String
        Dim gValue As Guid
        If Guid.TryParse(value, gValue) Then
            Return gValue.ToString()
        End If
        ' Text that does not parse as a GUID falls back to Guid.Empty, so the query still runs but
        ' matches on that value instead of throwing.
        Return Guid.Empty.ToString()
    End Function
#End Region

End Class
