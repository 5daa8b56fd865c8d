' Builds and edits an account journal's transaction rows from a row of the page's journal grid. A
' new detail row is filled from a source DataRow and put on the debit or credit side, chosen from
' the ViewState flags fIsDebitAccount and AmountIn. Editing a header row reads the grid row's
' controls, records AmountIn, refreshes the split lines through fp_UpdateChildGridTable, and then
' rewrites the parent-entry detail row kept in Session. Adapters and tables are carried between
' requests in Session and ViewState, so each method restores them before use and stores them back
' afterwards.
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class AccountJournal
    Inherits BasePage

    ''' <summary>
    ''' Adds one detail row built from dr. With isCredit set it builds the parent entry from
    ''' ParentAccountID; otherwise it builds a line entry from Account on the opposite side. The
    ''' TransactionType argument is not read; the line entry's type comes from dr("Type").
    ''' </summary>
    Private Sub fp_InsertEntryInToApTransactionDetailsTable(ByVal dr As DataRow, ByRef pGridRow As DataGridItem, ByVal TransactionType As mdlAP.TransactionType, Optional ByVal isCredit As Boolean = False)
        Try
            Dim drAp As DataRow

            ' The adapter lives in Session between requests, so on first use in a request it is
            ' restored and a fresh dsAP is filled with its table.
            If daAPTransactionDetails Is Nothing Then
                daAPTransactionDetails = CType(Session("daAPTransactionDetails_AJ"), OleDb.OleDbDataAdapter)
                dsAP = New System.Data.DataSet
                daAPTransactionDetails.Fill(dsAP, "APTransactionDetails")
            End If

            drAp = dsAP.Tables("APTransactionDetails").NewRow

            Dim dc As DataColumn
            If dsAP.Tables("APTransactionDetails").Columns.Contains("Amount") = False Then
                dc = New DataColumn("Amount", Type.GetType("System.Double"))
                dsAP.Tables("APTransactionDetails").Columns.Add(dc)
            End If

            With drAp
                .Item("APTransDetailID") = Guid.NewGuid.ToString()
                .Item("APTransactionID") = dr.Item("APTransactionID")
                .Item("TransactionDate") = dr.Item("Transaction Date")
                .Item("TransactionMemo") = dr.Item("Transaction Memo")
                .Item("ReconID") = DBNull.Value
                .Item("LastUpdatedBy") = Session("gs_UserID")
                .Item("LastUpdated") = Date.UtcNow
                .Item("PayeeID") = dr.Item("Payee")
                .Item("PayeeType") = dr.Item("PayeeType")
                .Item("AccountLineIDType") = DBNull.Value
                ' AccountLineID carries the payee only for vendor payees; a null PayeeType or any
                ' other payee type leaves it null.
                If IsDBNull(dr.Item("PayeeType")) = False AndAlso dr.Item("PayeeType") = mdlAP.PayeeType.VENDOR Then
                    .Item("AccountLineID") = dr.Item("Payee")
                Else
                    .Item("AccountLineID") = DBNull.Value
                End If
                .Item("calcAccountType") = CType(pGridRow.FindControl("hdnAccountType"), HiddenField).Value
                .Item("CreatedOn") = Date.UtcNow
                ' ClassID is cleared only when fbIsCreditCard is present and False; otherwise it
                ' keeps the value NewRow gave it.
                If Me.ViewState("fbIsCreditCard") IsNot Nothing AndAlso Me.ViewState("fbIsCreditCard") = False _
                    Then .Item("ClassID") = DBNull.Value

                .Item("Amount") = dr.Item("TransactionAmount")

                ' Side selection for the parent entry. For example, a debit account with AmountIn
                ' "Increase" puts ParentAccountID and the amount in the Debit columns; the same
                ' account with "Decrease" uses the Credit columns. A missing AmountIn fails the
                ' check and is treated like "Decrease".
                If isCredit = True Then
                    If Me.ViewState("fIsDebitAccount") IsNot Nothing AndAlso Me.ViewState("fIsDebitAccount") = True Then
                        If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                            .Item("DebitAccountID") = dr.Item("ParentAccountID")
                            .Item("DebitAmount") = dr.Item("TransactionAmount")
                            .Item("CreditAccountID") = DBNull.Value
                            .Item("CreditAmount") = DBNull.Value
                        Else
                            .Item("CreditAccountID") = dr.Item("ParentAccountID")
                            .Item("CreditAmount") = dr.Item("TransactionAmount")
                            .Item("DebitAccountID") = DBNull.Value
                            .Item("DebitAmount") = DBNull.Value
                        End If
                    Else
                        If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                            .Item("CreditAccountID") = dr.Item("ParentAccountID")
                            .Item("CreditAmount") = dr.Item("TransactionAmount")
                            .Item("DebitAccountID") = DBNull.Value
                            .Item("DebitAmount") = DBNull.Value
                        Else
                            .Item("DebitAccountID") = dr.Item("ParentAccountID")
                            .Item("DebitAmount") = dr.Item("TransactionAmount")
                            .Item("CreditAccountID") = DBNull.Value
                            .Item("CreditAmount") = DBNull.Value
                        End If
                    End If
                    .Item("Account") = dr.Item("ParentAccountID")
                    .Item("ThisAccountID") = dr.Item("ParentAccountID")
                    .Item("TransactionType") = mdlAP.TransactionType.JRNL_PARENT_ENTRY

                    ' A new parent entry always starts uncleared;
                    ' fp_UpdateCreditEntryInApTransactionDetailsTable sets IsCleared later from
                    ' the grid row.
                    .Item("IsCleared") = 0
                Else
                    ' Line entries take the side opposite the parent. A debit account with
                    ' "Increase" credits Account, so the two rows balance.
                    If Me.ViewState("fIsDebitAccount") IsNot Nothing AndAlso Me.ViewState("fIsDebitAccount") = True Then

                        If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                            .Item("CreditAccountID") = dr.Item("Account")
                            .Item("CreditAmount") = dr.Item("TransactionAmount")
                            .Item("Account") = .Item("CreditAccountID")
                            .Item("ThisAccountID") = .Item("CreditAccountID")
                            .Item("DebitAccountID") = DBNull.Value
                            .Item("DebitAmount") = DBNull.Value
                        Else
                            .Item("DebitAccountID") = dr.Item("Account")
                            .Item("DebitAmount") = dr.Item("TransactionAmount")
                            .Item("Account") = .Item("DebitAccountID")
                            .Item("ThisAccountID") = .Item("DebitAccountID")
                            .Item("CreditAccountID") = DBNull.Value
                            .Item("CreditAmount") = DBNull.Value
                        End If
                    Else
                        If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                            .Item("DebitAccountID") = dr.Item("Account")
                            .Item("DebitAmount") = dr.Item("TransactionAmount")
                            .Item("Account") = .Item("DebitAccountID")
                            .Item("ThisAccountID") = .Item("DebitAccountID")
                            .Item("CreditAccountID") = DBNull.Value
                            .Item("CreditAmount") = DBNull.Value
                        Else
                            .Item("CreditAccountID") = dr.Item("Account")
                            .Item("CreditAmount") = dr.Item("TransactionAmount")
                            .Item("Account") = .Item("CreditAccountID")
                            .Item("ThisAccountID") = .Item("CreditAccountID")
                            .Item("DebitAccountID") = DBNull.Value
                            .Item("DebitAmount") = DBNull.Value
                        End If
                    End If
                    ' Only line entries take their type from the source row; parent entries are
                    ' always JRNL_PARENT_ENTRY.
                    .Item("TransactionType") = dr.Item("Type")
                End If

            End With

            dsAP.Tables("APTransactionDetails").Rows.Add(drAp)

            dsAP.Tables("APTransactionDetails").AcceptChanges()
            daAPTransactionDetails.Update(dsAP.Tables("APTransactionDetails"))

            ' Both the adapter and the table are saved back to Session, and
            ' fp_UpdateCreditEntryInApTransactionDetailsTable later reads the parent entry from
            ' APTransactionDetails_AJ.
            Session("daAPTransactionDetails_AJ") = daAPTransactionDetails
            Session("APTransactionDetails_AJ") = dsAP.Tables("APTransactionDetails")

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell whether the row was
            ' added.
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the edited grid row into its APTransaction header row, refreshes the split lines,
    ''' sets the header total to their sum, and then updates the parent detail entry. It does
    ''' nothing when no header row matches the grid row's ID.
    ''' </summary>
    Private Sub fp_UpdateEntryInApTransaction(ByRef pGridRow As DataGridItem, Optional ByVal useViewState As Boolean = False)
        Try
            Dim drAPs() As DataRow

            ' The header row is found by the APTransactionID text in the grid cell and matched as
            ' a quoted string in the Select filter.
            Dim APTransactionID As String = pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
            Dim dtAPTransaction As DataTable = Nothing
            ' The header table comes either from ViewState or from the Session adapter. In the
            ' adapter case an existing daAPTransaction means dsAP is expected to already hold
            ' APTransaction.
            If useViewState = True Then
                dtAPTransaction = CType(Me.ViewState("APTransaction"), DataTable)
                drAPs = dtAPTransaction.Select("APTransactionID='" & APTransactionID & "'")
            Else
                If daAPTransaction Is Nothing Then
                    daAPTransaction = CType(Session("daAPTransaction_AJ"), OleDb.OleDbDataAdapter)
                    dsAP = New System.Data.DataSet
                    daAPTransaction.Fill(dsAP, "APTransaction")
                End If
                dtAPTransaction = dsAP.Tables("APTransaction")
                drAPs = dsAP.Tables("APTransaction").Select("APTransactionID='" & APTransactionID & "'")
            End If

            If drAPs.Length > 0 Then
                drAPs(0).BeginEdit()
                With drAPs(0)
                    .Item("Transaction Date") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
                    .Item("Type") = mdlAP.gf_CleanTransactionType(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)
                    .Item("Ref") = CType(pGridRow.FindControl("txtRefernce"), TextBox).Text
                    .Item("Payee") = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
                    ' The payee type hidden field may hold a name or a numeric code: Employee/1,
                    ' Vendor/0 and Client/2. Any other value stores null.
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

                    ' AmountIn records which box was filled. If both Increase and Decrease hold
                    ' text, the Decrease check runs second and wins. If both are empty, AmountIn
                    ' keeps its earlier value. CDec throws on text that is not numeric.
                    If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtIncrease"), TextBox).Text) Then
                        Me.ViewState("AmountIn") = "Increase"
                        .Item("Increase") = CDec(CType(pGridRow.FindControl("txtIncrease"), TextBox).Text)
                    Else
                        .Item("Increase") = DBNull.Value
                    End If
                    If Not String.IsNullOrEmpty(CType(pGridRow.FindControl("txtDecrease"), TextBox).Text) Then
                        Me.ViewState("AmountIn") = "Decrease"
                        .Item("Decrease") = CDec(CType(pGridRow.FindControl("txtDecrease"), TextBox).Text)
                    Else
                        .Item("Decrease") = DBNull.Value
                    End If
                    .Item("TransactionAmount") = CDec(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text)

                    ' The row counts as cleared (-1) when its checkbox is ticked, or when a
                    ' reconciled entry is being saved in reconcile mode.
                    If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked = True Or (Request("hdnReconciledEntry") = "1" And hdnReconcileMode.Value = "Save") Then
                        .Item("Cleared") = -1
                    Else
                        .Item("Cleared") = 0
                    End If

                End With

                ' The flag is reset before fp_UpdateChildGridTable runs, so that call starts from
                ' zero for this row.
                fGNJRNLNEGADJ = 0

                Call fp_UpdateChildGridTable(pGridRow, True)

                hdnDeleteLintItemIDs.Value = ""

                ' If the child update flagged a missing account, AR project or AP vendor, the
                ' method leaves here. EndEdit is not called, and the table is neither accepted nor
                ' stored back, and the parent entry is not touched.
                If (Me.ViewState("AccountMissing") IsNot Nothing AndAlso Me.ViewState("AccountMissing") = True) Or _
                        (Me.ViewState("ARProjectMissing") IsNot Nothing AndAlso Me.ViewState("ARProjectMissing") = True) Or _
                            (Me.ViewState("APVendorMissing") IsNot Nothing AndAlso Me.ViewState("APVendorMissing") = True) Then Exit Sub

                ' The header total becomes the sum of the split lines. For example, lines of 40
                ' and 60 give 100, whatever the grid cell showed.
                drAPs(0).Item("TransactionAmount") = fd_TotalSplitLineItemAmount

                drAPs(0).EndEdit()

                ' Accepting the changes clears the rows' modified state before the table is kept
                ' in ViewState for the next request.
                dtAPTransaction.AcceptChanges()
                If daAPTransaction IsNot Nothing Then Session("daAPTransaction_AJ") = daAPTransaction
                Me.ViewState("APTransaction") = dtAPTransaction

                ' The parent detail entry is updated last, so it can use the same
                ' fd_TotalSplitLineItemAmount and AmountIn that were just set.
                Call fp_UpdateCreditEntryInApTransactionDetailsTable(pGridRow)
            End If
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' Rewrites the journal's parent entry in the Session detail table from the grid row, using
    ''' ViewState AccountID_AJ as the account and the split-line total as the amount.
    ''' </summary>
    Private Sub fp_UpdateCreditEntryInApTransactionDetailsTable(ByRef pGridRow As DataGridItem)
        Try
            Dim drAPs() As DataRow
            ' Appending an empty string turns a Nothing cell text into an empty string before it
            ' is decoded.
            lo_TransactionType = mdlAP.gf_CleanTransactionType(mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text & ""))

            dt_SplitGridDetails = CType(Session("APTransactionDetails_AJ"), DataTable)
            ' Only the first parent entry is edited. If none exists, drAPs(0) throws, and the
            ' handler at the end logs the error without making any change.
            drAPs = dt_SplitGridDetails.Select("TransactionType = " & mdlAP.TransactionType.JRNL_PARENT_ENTRY)

            drAPs(0).BeginEdit()

            With drAPs(0)

                .Item("TransactionDate") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text

                .Item("TransactionMemo") = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Transaction Memo")).Text)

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
                ' CreatedOn is filled only when empty, so an entry's first creation time is kept
                ' across edits.
                If IsDBNull(.Item("CreatedOn")) Then .Item("CreatedOn") = Date.UtcNow
                .Item("Amount") = fd_TotalSplitLineItemAmount
                .Item("Ref") = CType(pGridRow.FindControl("txtRefernce"), TextBox).Text
                .Item("TransactionType") = mdlAP.TransactionType.JRNL_PARENT_ENTRY

                ' Same side rule as the parent branch of
                ' fp_InsertEntryInToApTransactionDetailsTable: a debit account with any AmountIn
                ' other than "Decrease" is debited, and a missing AmountIn is treated like
                ' "Decrease".
                If Me.ViewState("fIsDebitAccount") IsNot Nothing AndAlso Me.ViewState("fIsDebitAccount") = True Then

                    If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                        .Item("DebitAccountID") = Me.ViewState("AccountID_AJ")
                        .Item("DebitAmount") = fd_TotalSplitLineItemAmount
                        .Item("CreditAccountID") = DBNull.Value
                        .Item("CreditAmount") = DBNull.Value
                    Else
                        .Item("CreditAccountID") = Me.ViewState("AccountID_AJ")
                        .Item("CreditAmount") = fd_TotalSplitLineItemAmount
                        .Item("DebitAccountID") = DBNull.Value
                        .Item("DebitAmount") = DBNull.Value
                    End If
                Else
                    If Me.ViewState("AmountIn") IsNot Nothing AndAlso Me.ViewState("AmountIn") <> "Decrease" Then
                        .Item("CreditAccountID") = Me.ViewState("AccountID_AJ")
                        .Item("CreditAmount") = fd_TotalSplitLineItemAmount
                        .Item("DebitAccountID") = DBNull.Value
                        .Item("DebitAmount") = DBNull.Value
                    Else
                        .Item("DebitAccountID") = Me.ViewState("AccountID_AJ")
                        .Item("DebitAmount") = fd_TotalSplitLineItemAmount
                        .Item("CreditAccountID") = DBNull.Value
                        .Item("CreditAmount") = DBNull.Value
                    End If
                End If


                .Item("Account") = Me.ViewState("AccountID_AJ")
                .Item("ThisAccountID") = Me.ViewState("AccountID_AJ")


                ' IsCleared follows the same rule as the header's Cleared column, so the two rows
                ' stay consistent.
                If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked = True Or (Request("hdnReconciledEntry") = "1" And hdnReconcileMode.Value = "Save") Then
                    .Item("IsCleared") = -1
                Else
                    .Item("IsCleared") = 0
                End If
            End With
            drAPs(0).EndEdit()
            ' The table is accepted and stored back in Session, so the next request reads the
            ' edited parent entry.
            dt_SplitGridDetails.AcceptChanges()

            Session("APTransactionDetails_AJ") = dt_SplitGridDetails
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds up the txtAmount boxes of every row in the child grid, with blank boxes counting as
    ''' zero. For example, "10.50", "" and "4" give 14.50.
    ''' </summary>
    Private Function GetPreviousGridAmount(ByVal gridChild As DataGrid) As Decimal
        Dim PrevGrdAmount As Decimal = 0
        For fctr As Integer = 0 To gridChild.Items.Count - 1
            ' The blank test uses the HTML-decoded text, but CDec parses the raw text. Non-numeric
            ' text throws, and this function has no handler of its own.
            PrevGrdAmount = PrevGrdAmount + If(mdlGProc.gf_CleanedHTMLDecode(CType(gridChild.Items(fctr).FindControl("txtAmount"), TextBox).Text & "") <> "", CDec(CType(gridChild.Items(fctr).FindControl("txtAmount"), TextBox).Text), 0D)
        Next

        Return PrevGrdAmount
    End Function

End Class
