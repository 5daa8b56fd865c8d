Imports System.Data.OleDb
Imports System.Data
Imports System.Math
Imports BQTimeLock2017Netx64.EncryptionClass
Imports System.Web.Services
Imports Jayrock.Json
Imports BQTimeLock2017Netx64.CNETConstants
Imports BQTimeLock2017Netx64.clsEmployee
Imports BQTimeLock2017Netx64.clsApplicationSetting
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.UI.WebControls

Partial Public Class BankRegister
    Inherits BasePage

    ''' <summary>
    ''' Builds a new APTransaction header from the grid row's controls and cells and writes it
    ''' through the adapter kept in Session. It caches the table in ViewState, then adds two detail
    ''' rows: the split line for the chosen account and the bank-side parent line. Errors are logged
    ''' and rethrown, so the caller's handler also sees them.
    ''' </summary>
    Private Sub fp_InsertEntryInToApTransaction(ByRef pGridRow As DataGridItem)
        Try

            ' The adapter is taken from Session only when the field is empty; it is then refilled
            ' into a fresh dsAP. When the field is already set, the existing dsAP must already
            ' hold the APTransaction table.
            If (daAPTransaction Is Nothing) Then
                daAPTransaction = Session("daAPTransaction")
                dsAP = New DataSet
                daAPTransaction.Fill(dsAP, "APTransaction")
            End If

            Dim dr As DataRow = dsAP.Tables("APTransaction").NewRow()
            With dr
                .Item("APTransactionID") = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
                .Item("Payee") = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
                ' The date and several amounts are assigned as text and rely on the DataColumn's
                ' type conversion.
                .Item("Transaction Date") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
                .Item("CheckID") = DBNull.Value
                .Item("Transaction Memo") = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Transaction Memo")).Text)
                .Item("TransactionAmount") = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text
                .Item("Type") = System.Enum.Parse(GetType(mdlAP.TransactionType), mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Type")).Text).Replace(" ", "_"))
                .Item("Balance") = DBNull.Value
                .Item("Num") = CType(pGridRow.FindControl("txtRefNumber"), TextBox).Text

                ' The payee type may arrive as a name or as numeric text. Anything else is stored
                ' as DBNull.
                If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                    .Item("PayeeType") = mdlAP.PayeeType.EMPLOYEE

                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                    .Item("PayeeType") = mdlAP.PayeeType.VENDOR

                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                    .Item("PayeeType") = mdlAP.PayeeType.CLIENT
                Else
                    .Item("PayeeType") = DBNull.Value
                End If

                .Item("CreatedOn") = Date.UtcNow
                .Item("LastUpdatedBy") = Session("gs_UserID")
                .Item("LastUpdated") = Date.UtcNow

                ' ViewState("AmountIn") records the direction the detail inserts will use. If both
                ' boxes hold values, Deposit wins because it is checked second, and
                ' OriginalTransAmount takes the deposit.
                If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtPayment"), TextBox).Text) Then
                    ViewState("AmountIn") = "Payment" 'these two statements are used while deciding money goes in or out during edit and delete
                    .Item("Payment") = CType(pGridRow.FindControl("txtPayment"), TextBox).Text
                    .Item("OriginalTransAmount") = .Item("Payment")
                Else
                    .Item("Payment") = DBNull.Value
                End If
                If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtDeposit"), TextBox).Text) Then
                    ViewState("AmountIn") = "Deposit" 'these two statements are used while deciding money goes in or out during edit and delete
                    .Item("Deposit") = CType(CType(pGridRow.FindControl("txtDeposit"), TextBox).Text, Decimal)
                    .Item("OriginalTransAmount") = .Item("Deposit")
                Else
                    .Item("Deposit") = DBNull.Value
                End If

                .Item("IsParentEntry") = DBNull.Value
                .Item("ParentAccountID") = ViewState("BankAccountID")
                .Item("EntryPartShare") = DBNull.Value
                If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked = False Then
                    .Item("Cleared") = False
                Else
                    .Item("Cleared") = True
                End If

                .Item("ReconID") = DBNull.Value
                ' New entries always start as non-part transactions.
                .Item("PartTransaction") = 0
                .Item("IS_CONSOLIDATED_ENTRY") = DBNull.Value
                .Item("IsVoid") = DBNull.Value
                'Access Account Column '''''
                .Item("Account") = CType(pGridRow.FindControl("hdnAccountID"), HiddenField).Value

            End With
            'update main adapter as well (APTransaction)
            dsAP.Tables("APTransaction").Rows.Add(dr)
            dsAP.Tables("APTransaction").AcceptChanges()
            daAPTransaction.Update(dsAP.Tables("APTransaction"))
            ' The adapter goes back to Session, and the table is cached in ViewState.
            ' fp_SaveTransaction and the ViewState update path both read that ViewState copy.
            Session("daAPTransaction") = daAPTransaction
            ViewState("APTransaction") = dsAP.Tables("APTransaction")
            ' The type is set again in the shared field, then the split line is inserted before
            ' the bank-side line.
            lo_TransactionType = System.Enum.Parse(GetType(mdlAP.TransactionType), mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Type")).Text).Replace(" ", "_"))

            'Insert Debit entry in APTransactionDetails'
            fp_InsertEntryInToApTransactionDetailsTable(dr, pGridRow, lo_TransactionType, False)

            'Insert Credit entry in APTransactionDetails'
            fp_InsertEntryInToApTransactionDetailsTable(dr, pGridRow, lo_TransactionType, True)
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds one APTransactionDetails row for the header dr, taking the direction from the AmountIn
    ''' value the caller last stored. The credit call books the bank side (ParentAccountID) as
    ''' JRNL_PARENT_ENTRY; the other call books the row's Account with the header Type. Example: a
    ''' 100 payment to expense account E from bank B debits E 100 and credits B 100, and a deposit
    ''' reverses both sides.
    ''' </summary>
    Private Sub fp_InsertEntryInToApTransactionDetailsTable(ByVal dr As DataRow, ByRef pGridRow As DataGridItem, ByVal TransactionType As mdlAP.TransactionType, Optional ByVal isCredit As Boolean = False)

        Try
            ' When the adapter has to be loaded, dsAP is replaced with a DataSet holding only
            ' APTransactionDetails. The header table then lives only in
            ' ViewState("APTransaction").
            If (daAPTransactionDetails Is Nothing) Then
                daAPTransactionDetails = Session("daAPTransactionDetails")
                dsAP = New DataSet
                daAPTransactionDetails.Fill(dsAP, "APTransactionDetails")
            End If

            Dim dr_Split As DataRow
            dr_Split = dsAP.Tables("APTransactionDetails").NewRow()
            ' Amount and Ref are added when the filled schema lacks them, so the assignments below
            ' have columns to write to.
            If Not dsAP.Tables("APTransactionDetails").Columns.Contains("Amount") Then
                Dim dcAmount As New DataColumn("Amount", System.Type.GetType("System.Double"))
                dsAP.Tables("APTransactionDetails").Columns.Add(dcAmount)
            End If
            If Not dsAP.Tables("APTransactionDetails").Columns.Contains("Ref") Then
                Dim dcRef As New DataColumn("Ref", System.Type.GetType("System.String"))
                dsAP.Tables("APTransactionDetails").Columns.Add(dcRef)
            End If
            With dr_Split
                .Item("APTransDetailID") = System.Guid.NewGuid.ToString
                .Item("APTransactionID") = dr("APTransactionID")
                .Item("TransactionDate") = dr("Transaction Date")
                .Item("TransactionMemo") = dr("Transaction Memo")
                .Item("Ref") = dr("Num")
                .Item("ReconID") = DBNull.Value
                .Item("LastUpdatedBy") = Session("gs_UserID")
                .Item("LastUpdated") = Date.UtcNow
                .Item("PayeeID") = dr("Payee")
                .Item("PayeeType") = dr("PayeeType")
                ' AccountLineID carries the payee only for vendor payees.
                If Not IsDBNull(dr("PayeeType")) AndAlso dr("PayeeType") = mdlAP.PayeeType.VENDOR Then
                    .Item("AccountLineID") = dr("Payee")
                Else
                    .Item("AccountLineID") = DBNull.Value
                End If
                .Item("AccountLineIDType") = DBNull.Value
                .Item("calcAccountType") = CType(pGridRow.FindControl("hdnAccountType"), HiddenField).Value
                .Item("CreatedOn") = Date.UtcNow
                .Item("ClassID") = DBNull.Value
                ' Both detail rows carry the full transaction amount in Amount.
                .Item("Amount") = dr("TransactionAmount")

                If (isCredit = True) Then
                    If Not ViewState("AmountIn") Is Nothing AndAlso ViewState("AmountIn") = "Deposit" Then
                        .Item("DebitAccountID") = dr("ParentAccountID")
                        .Item("DebitAmount") = dr("TransactionAmount")
                        .Item("Account") = .Item("DebitAccountID")
                        .Item("ThisAccountID") = .Item("DebitAccountID")
                        .Item("CreditAccountID") = DBNull.Value
                        .Item("CreditAmount") = DBNull.Value
                    Else
                        .Item("CreditAccountID") = dr("ParentAccountID")
                        .Item("CreditAmount") = dr("TransactionAmount")
                        .Item("Account") = .Item("CreditAccountID")
                        .Item("ThisAccountID") = .Item("CreditAccountID")
                        .Item("DebitAccountID") = DBNull.Value
                        .Item("DebitAmount") = DBNull.Value
                    End If
                    .Item("TransactionType") = mdlAP.TransactionType.JRNL_PARENT_ENTRY
                    ' Only the bank-side row sets IsCleared explicitly; the split row leaves it at
                    ' the column default.
                    .Item("IsCleared") = 0 '''''Credt Trans IsCleared field value should be 0
                Else
                    If Not ViewState("AmountIn") Is Nothing AndAlso ViewState("AmountIn") = "Deposit" Then
                        .Item("CreditAccountID") = dr("Account")
                        .Item("CreditAmount") = dr("TransactionAmount")
                        .Item("Account") = .Item("CreditAccountID")
                        .Item("ThisAccountID") = .Item("CreditAccountID")
                        .Item("DebitAccountID") = DBNull.Value
                        .Item("DebitAmount") = DBNull.Value
                    Else
                        .Item("DebitAccountID") = dr("Account")
                        .Item("DebitAmount") = dr("TransactionAmount")
                        .Item("Account") = .Item("DebitAccountID")
                        .Item("ThisAccountID") = .Item("DebitAccountID")
                        .Item("CreditAccountID") = DBNull.Value
                        .Item("CreditAmount") = DBNull.Value

                    End If
                    .Item("TransactionType") = dr("Type")
                End If

            End With
            dsAP.Tables("APTransactionDetails").Rows.Add(dr_Split)
            dsAP.Tables("APTransactionDetails").AcceptChanges()
            daAPTransactionDetails.Update(dsAP.Tables("APTransactionDetails"))
            Session("daAPTransactionDetails") = daAPTransactionDetails
            ' The Session copy of the details table is replaced; fp_SaveTransaction and the
            ' credit-entry update read from it.
            Session("APTransactionDetails") = dsAP.Tables("APTransactionDetails")


        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes an existing header row from the grid. useViewState picks the cached ViewState
    ''' table (used on the second A/R-A/P pass) instead of the adapter's dataset. It rebuilds the
    ''' splits and sets TransactionAmount to their total, commits in memory and updates the
    ''' bank-side detail. When a missing-data flag is raised it stops before EndEdit, leaving the
    ''' edit uncommitted.
    ''' </summary>
    Private Sub fp_UpdateEntryInApTransaction(ByRef pGridRow As DataGridItem, Optional ByVal useViewState As Boolean = False)
        Try

            Dim drUpdt() As DataRow
            Dim dt As DataTable
            ' The raw cell text is the lookup key and is not HTML-decoded.
            Dim TransactionID As String = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text

            dt = Nothing
            If useViewState Then
                dt = ViewState("APTransaction")
                drUpdt = dt.Select("APTransactionID='" + TransactionID + "'")
            Else
                If (daAPTransaction Is Nothing) Then
                    daAPTransaction = Session("daAPTransaction")
                    dsAP = New DataSet
                    daAPTransaction.Fill(dsAP, "APTransaction")
                End If

                dt = dsAP.Tables("APTransaction")
                drUpdt = dsAP.Tables("APTransaction").Select("APTransactionID='" + TransactionID + "'")
            End If

            ' When no row matches, nothing is changed and no error is raised.
            If drUpdt.Length > 0 Then

                drUpdt(0).BeginEdit()

                With drUpdt(0)

                    .Item("Transaction Date") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
                    .Item("Type") = mdlAP.gf_CleanTransactionType(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Type")).Text)
                    .Item("Num") = CType(pGridRow.FindControl("txtRefNumber"), TextBox).Text
                    .Item("Payee") = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value

                    If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                        .Item("PayeeType") = mdlAP.PayeeType.EMPLOYEE
                    ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                        .Item("PayeeType") = mdlAP.PayeeType.VENDOR
                    ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                        .Item("PayeeType") = mdlAP.PayeeType.CLIENT
                    Else
                        .Item("PayeeType") = DBNull.Value
                    End If

                    .Item("Account") = CType(pGridRow.FindControl("hdnAccountID"), HiddenField).Value

                    If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtPayment"), TextBox).Text) Then
                        ViewState("AmountIn") = "Payment" 'these two statements are used while deciding money goes in or out during edit and delete
                        .Item("Payment") = CType(CType(pGridRow.FindControl("txtPayment"), TextBox).Text, Decimal)
                    Else
                        .Item("Payment") = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtDeposit"), TextBox).Text) Then
                        ViewState("AmountIn") = "Deposit" 'these two statements are used while deciding money goes in or out during edit and delete
                        .Item("Deposit") = CType(CType(pGridRow.FindControl("txtDeposit"), TextBox).Text, Decimal)
                    Else
                        .Item("Deposit") = DBNull.Value
                    End If
                    ' This cell amount is temporary; it is overwritten by the split total before
                    ' the edit is committed.
                    .Item("TransactionAmount") = CType(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text, Decimal)
                    ' The row counts as cleared when the box is ticked, or when a reconciled entry
                    ' is saved while hdnReconcileMode is "Save". -1 is the Visual Basic value of
                    ' True.
                    If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked = True Or (Request("hdnReconciledEntry") = "1" And hdnReconcileMode.Value = "Save") Then
                        .Item("Cleared") = -1
                    Else
                        .Item("Cleared") = 0
                    End If
                End With

                'add child grid amount

                fGNJRNLNEGADJ = 0
                ' fGNJRNLNEGADJ is zeroed just before this call, so any value it holds afterwards
                ' comes from this pass. The deleted-line list is emptied after the child grid has
                ' been processed.
                fp_UpdateChildGridTable(pGridRow, True)
                hdnDeleteLintItemIDs.Value = ""

                ' These flags are what fp_SaveTransaction reports. Exiting here skips EndEdit, the
                ' ViewState refresh and the bank-side update.
                If ViewState("AccountMissing") IsNot Nothing AndAlso ViewState("AccountMissing") = True _
                    Or ViewState("ARProjectMissing") IsNot Nothing AndAlso ViewState("ARProjectMissing") = True _
                    Or ViewState("APVendorMissing") IsNot Nothing AndAlso ViewState("APVendorMissing") = True Then

                    Exit Sub
                End If

                ' The header total is taken from the split lines, not from the grid cell.
                drUpdt(0)("TransactionAmount") = fd_TotalSplitLineItemAmount

                drUpdt(0).EndEdit()
                ' AcceptChanges commits only the in-memory table. Writing to the database is left
                ' to fp_SaveTransaction's later adapter calls.
                dt.AcceptChanges()
                If Not daAPTransaction Is Nothing Then
                    Session("daAPTransaction") = daAPTransaction
                End If

                ViewState("APTransaction") = dt
                'Update Credit Entry dr '
                fp_UpdateCreditEntryInApTransactionDetailsTable(pGridRow)

            End If

        Catch ex As Exception
            ' Unlike the insert methods, failures here are logged and not rethrown.
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' Brings the bank-side detail row of the transaction in line with the edited header. Dates and
    ''' payee are copied, the amount is set from fd_TotalSplitLineItemAmount, the bank account is
    ''' debited for deposits and credited otherwise, and the clearing rule matches the header's.
    ''' </summary>
    Private Sub fp_UpdateCreditEntryInApTransactionDetailsTable(ByRef pGridRow As DataGridItem)
        Try
            Dim drUpdt() As DataRow

            ' The shared type field is refreshed from the decoded Type cell.
            lo_TransactionType = mdlAP.gf_CleanTransactionType(mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Type")).Text & ""))
            dt_SplitGridDetails = Session("APTransactionDetails")
            ' The row is chosen by the TransactionType value in the filter plus the transaction
            ' ID, and only the first match is updated.
            drUpdt = dt_SplitGridDetails.Select("TransactionType = " & CStr(20) & " AND APTransactionID='" & pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text & "'")
            ' A transaction without such a row is left untouched.
            If drUpdt.Length = 0 Then
                Exit Sub
            End If
            drUpdt(0).BeginEdit()
            With drUpdt(0)
                .Item("TransactionDate") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
                .Item("TransactionMemo") = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridBankRegister, "Transaction Memo")).Text)
                .Item("PayeeID") = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
                If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                    .Item("PayeeType") = mdlAP.PayeeType.EMPLOYEE
                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                    .Item("PayeeType") = mdlAP.PayeeType.VENDOR
                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                    .Item("PayeeType") = mdlAP.PayeeType.CLIENT
                Else
                    .Item("PayeeType") = DBNull.Value
                End If
                .Item("LastUpdatedBy") = Session("gs_UserID")
                .Item("LastUpdated") = Date.UtcNow
                ' CreatedOn is reset to the current UTC time on every update, not only when the
                ' row is created.
                .Item("CreatedOn") = Date.UtcNow
                .Item("Amount") = fd_TotalSplitLineItemAmount
                .Item("TransactionType") = mdlAP.TransactionType.JRNL_PARENT_ENTRY
                If Not ViewState("AmountIn") Is Nothing AndAlso ViewState("AmountIn") = "Deposit" Then
                    .Item("DebitAccountID") = ViewState("BankAccountID")
                    .Item("DebitAmount") = fd_TotalSplitLineItemAmount
                    .Item("CreditAccountID") = DBNull.Value
                    .Item("CreditAmount") = DBNull.Value
                Else
                    .Item("CreditAccountID") = ViewState("BankAccountID")
                    .Item("CreditAmount") = fd_TotalSplitLineItemAmount
                    .Item("DebitAccountID") = DBNull.Value
                    .Item("DebitAmount") = DBNull.Value
                End If
                .Item("Account") = ViewState("BankAccountID")
                .Item("ThisAccountID") = ViewState("BankAccountID")
                If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked = True Or (Request("hdnReconciledEntry") = "1" And hdnReconcileMode.Value = "Save") Then
                    .Item("IsCleared") = -1
                Else
                    .Item("IsCleared") = 0
                End If
            End With
            drUpdt(0).EndEdit()
            dt_SplitGridDetails.AcceptChanges()
            ' The committed table is stored back in Session for the later detail save.
            Session("APTransactionDetails") = dt_SplitGridDetails

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sums the txtAmount boxes of every item in the child grid, and blank boxes count as zero.
    ''' Example: "100", "" and "25.50" give 125.50. Emptiness is tested on decoded text, but CDec
    ''' parses the raw text with the current culture and throws on non-numeric input.
    ''' </summary>
    Private Function GetPreviousGridAmount(ByVal gridChild As DataGrid) As Decimal
        GetPreviousGridAmount = 0
        For index As Integer = 0 To gridChild.Items.Count - 1
            GetPreviousGridAmount += If(mdlGProc.gf_CleanedHTMLDecode(CType(gridChild.Items(index).FindControl("txtAmount"), TextBox).Text & "") = "", 0, CDec(CType(gridChild.Items(index).FindControl("txtAmount"), TextBox).Text))
        Next
    End Function

End Class
