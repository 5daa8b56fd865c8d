' Keeps a bank register row and its child grid of AP transaction detail lines in agreement after
' the row is edited. fp_AcceptChangesIntoChildGrid compares the edited row's amount and account
' with the child lines. When the amount has grown, it calls AdjustNewEntryIntoChild, which appends
' a detail row to the session-held APTransactionDetails table and refills the child grid; the
' caller then writes the difference into the new last line. The ViewState flag AdjustedRow records
' whether such a row was added, and a non-empty hdnDeleteLintItemIDs, a Chr(254)-separated list of
' removed detail IDs, suppresses the adjustment. The remaining helpers filter that session table
' by transaction ID or drop rows of TransactionType 20.
Imports System.Data.SqlClient


Partial Public Class BankRegister
    Inherits BasePage


    Private Sub fp_AcceptChangesIntoChildGrid(ByVal pGridrow As DataGridItem, ByVal gridChild As DataGrid)
        Try
            Dim ls_OldPaymentAmount As String = CType(pGridrow.FindControl("hdnOldPayment"), HiddenField).Value
            Dim ls_OldDepositAmount As String = CType(pGridrow.FindControl("hdnOldDeposit"), HiddenField).Value
            Dim ls_OldACcount As String = CType(pGridrow.FindControl("hdnOldAccountID"), HiddenField).Value
            ' Reset on every call; only AdjustNewEntryIntoChild sets it back to True, so
            ' afterwards it tells whether a detail row was appended.
            ViewState("AdjustedRow") = False
            Dim ls_AccountID = CType(pGridrow.FindControl("hdnAccountID"), HiddenField).Value
            '//check for single line in child grid
            If ls_AccountID <> "-split-" And gridChild.Items.Count = 1 Then
                Dim lb_HasTE As Boolean = False
                ' HasTE comes from the first child line's cell: an empty or HTML-blank cell counts
                ' as False, and any other text must convert with CBool or the Catch below logs the
                ' error.
                lb_HasTE = (Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(gridChild.Items(0).Cells(gp_GetCellIndex(gridChild, "HasTE")).Text)) AndAlso CBool(gridChild.Items(0).Cells(gp_GetCellIndex(gridChild, "HasTE")).Text))
                '//handle tracking expense number change
                If lb_HasTE = True AndAlso hdnDeleteLintItemIDs.Value = "" Then
                    ' On this single-line path the lines only grow: if the grid total is 100 and
                    ' the new amount is 150, a new line of 50 is added; an equal or smaller amount
                    ' falls through to overwriting the one line.
                    Dim ldec_GridAmount As Decimal = GetPreviousGridAmount(gridChild)
                    ' A blank TransactionAmount cell is taken as 0.
                    Dim ldec_NewAmount As Decimal = If(gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text & "") = "", 0, CDec(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text))
                    If (ldec_NewAmount > ldec_GridAmount) Then
                        Call AdjustNewEntryIntoChild(pGridrow)
                        ' AdjustNewEntryIntoChild refills gridChild, so the appended row is
                        ' expected to be its last item; the early Return skips the account and
                        ' amount sync of the first line.
                        CType(gridChild.Items(gridChild.Items.Count - 1).FindControl("txtAmount"), TextBox).Text = (ldec_NewAmount - ldec_GridAmount).ToString()
                        Return
                    End If
                    ' The account is copied to the line only when it differs from the value saved
                    ' in hdnOldAccountID.
                    If ls_OldACcount <> ls_AccountID Then
                        CType(gridChild.Items(0).FindControl("hdnSplitAccountID"), HiddenField).Value = ls_AccountID
                    End If
                    ' The line's amount is replaced only when a saved payment or deposit exists
                    ' and differs from the current TransactionAmount text; the comparison is on
                    ' strings, so 100 and 100.00 count as different.
                    If (ls_OldDepositAmount <> "" AndAlso ls_OldDepositAmount <> pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text) Or (ls_OldPaymentAmount <> "" AndAlso ls_OldPaymentAmount <> pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text) Then
                        CType(gridChild.Items(0).FindControl("txtAmount"), TextBox).Text = pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text
                    End If
                    CType(gridChild.Items(0).FindControl("txtSplitAccountID"), TextBox).Text = GetAccountDisplayName(ls_AccountID, False)
                    Return
                Else
                    ' Without tracking expenses, or while deletions are pending, the single line
                    ' just mirrors the row's account and amount and no line is added.
                    If ls_OldACcount <> ls_AccountID Then
                        CType(gridChild.Items(0).FindControl("hdnSplitAccountID"), HiddenField).Value = ls_AccountID
                    End If
                    If (ls_OldDepositAmount <> "" AndAlso ls_OldDepositAmount <> pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text) Or (ls_OldPaymentAmount <> "" AndAlso ls_OldPaymentAmount <> pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text) Then
                        CType(gridChild.Items(0).FindControl("txtAmount"), TextBox).Text = pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text
                    End If
                    CType(gridChild.Items(0).FindControl("txtSplitAccountID"), TextBox).Text = GetAccountDisplayName(ls_AccountID, False)
                    Return

                End If

            End If
            '//check for multiple line in child grid
            If ls_AccountID = "-split-" AndAlso gridChild.Items.Count > 1 Then
                If hdnDeleteLintItemIDs.Value = "" Then 'split account condition check if deleted or not
                    Dim ldec_GridAmount As Decimal = GetPreviousGridAmount(gridChild)
                    Dim ldec_newAmount As Decimal = 0
                    ' The payment box is used only when it is filled and the deposit box is empty;
                    ' in every other case the deposit text is converted.
                    If Not String.IsNullOrEmpty(CType(pGridrow.FindControl("txtPayment"), TextBox).Text) AndAlso String.IsNullOrEmpty(CType(pGridrow.FindControl("txtDeposit"), TextBox).Text) Then
                        ldec_newAmount = gf_ConvertUSNumToGlobalDecimal(CType(pGridrow.FindControl("txtPayment"), TextBox).Text.Trim)
                    Else
                        ldec_newAmount = gf_ConvertUSNumToGlobalDecimal(CType(pGridrow.FindControl("txtDeposit"), TextBox).Text.Trim)
                    End If
                    If (ldec_newAmount > ldec_GridAmount) Then
                        Call AdjustNewEntryIntoChild(pGridrow)
                        CType(gridChild.Items(gridChild.Items.Count - 1).FindControl("txtAmount"), TextBox).Text = (ldec_newAmount - ldec_GridAmount).ToString()

                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors, including a failed CBool or Enum.Parse, are logged and swallowed, leaving
            ' the child grid as far as it got.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    Private Sub AdjustNewEntryIntoChild(ByVal pGridrow As DataGridItem)
        ' When the session table is missing nothing is added, so the caller's difference is
        ' written onto the existing last line.
        If Session("APTransactionDetails") IsNot Nothing Then
            Dim apTransactionDetailRow As DataRow
            Dim APTransactionDetailsTable As DataTable
            Dim ls_APTransID As String

            ls_APTransID = gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text)
            ' Spaces in the displayed Type become underscores so the text can match an enum member
            ' name; text matching no member makes Enum.Parse throw.
            lo_TransactionType = [Enum].Parse(GetType(TransactionType), gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text).Replace(" ", "_"))

            APTransactionDetailsTable = Session("APTransactionDetails")
            apTransactionDetailRow = APTransactionDetailsTable.NewRow
            apTransactionDetailRow.BeginEdit()
            ' The row joins the table before its columns are filled, starting with a fresh GUID as
            ' its detail ID.
            APTransactionDetailsTable.Rows.Add(apTransactionDetailRow)

            apTransactionDetailRow("APTransDetailID") = System.Guid.NewGuid
            apTransactionDetailRow("APTransactionID") = ls_APTransID
            apTransactionDetailRow("PayeeID") = CType(pGridrow.FindControl("hdnPayeeID"), HiddenField).Value
            ' The hidden field may hold either the name or the numeric code: Employee or 1, Vendor
            ' or 0, Client or 2; anything else stores DBNull.
            If CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                apTransactionDetailRow("PayeeType") = PayeeType.EMPLOYEE
            ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                apTransactionDetailRow("PayeeType") = PayeeType.VENDOR
            ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                apTransactionDetailRow("PayeeType") = PayeeType.CLIENT
            Else
                apTransactionDetailRow("PayeeType") = DBNull.Value
            End If
            apTransactionDetailRow("LastUpdated") = DateTime.UtcNow
            apTransactionDetailRow("LastUpdatedBy") = Session("gs_UserID")
            apTransactionDetailRow("TransactionType") = [Enum].Parse(GetType(TransactionType), pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text.Replace(" ", "_"))
            apTransactionDetailRow("TransactionDate") = CType(pGridrow.FindControl("txtTransDate"), TextBox).Text
            apTransactionDetailRow("CreatedOn") = DateTime.UtcNow
            ' The same table is kept in session and in dt_SplitGridDetails before fp_FillChildGrid
            ' rebuilds the child grid for this row.
            Session("APTransactionDetails") = APTransactionDetailsTable
            dt_SplitGridDetails = APTransactionDetailsTable
            ViewState("AdjustedRow") = True
            Session("pAPTransactionID") = Nothing
            ' pAPTransactionID is set to this row's transaction, and the row is checked as
            ' selected.
            Session("pAPTransactionID") = ls_APTransID
            CType(pGridrow.FindControl("chkSelect"), CheckBox).Checked = True
            fp_FillChildGrid(pGridrow, lo_TransactionType, "", "")
        End If
    End Sub

    Private Function IsDeletedLineItem(ByVal ls_APTransDetailID As String) As Boolean
        ' Deleted detail IDs share one hidden field separated by Chr(254); the loop returns True
        ' on the first exact match.
        Dim ls_deletedLineIDArray() As String = hdnDeleteLintItemIDs.Value.Split(Chr(254))
        For int_deletedLineIndex As Integer = 0 To ls_deletedLineIDArray.Count - 1
            If ls_deletedLineIDArray(int_deletedLineIndex) = ls_APTransDetailID Then
                Return True
            End If
        Next
        Return False
    End Function

    '//remove the parent entries from grid
    Private Function fp_ExcludeParentEntries(ByVal dt As DataTable) As DataTable
        Dim dr As DataRow()
        ' Rows with a NULL TransactionType are kept by the IS NULL clause, since a comparison with
        ' NULL is not true in a DataTable filter; the result is ordered oldest LastUpdated first.
        dr = dt.Select("TransactionType <> " & 20 & " OR TransactionType IS NULL ", "LastUpdated ASC")
        ' CopyToDataTable throws on an empty array, so when nothing matches an empty table with
        ' the same columns is returned.
        If dr.Length > 0 Then
            dt = dr.CopyToDataTable()
        Else
            dt = dt.Clone()
        End If
        Return dt
    End Function

    Private Sub fp_APDetailsFilter(ByVal ApTransactionID As String)
        ' dt_SplitGridDetails starts as the whole session table and is narrowed to this
        ' transaction's rows only when some exist.
        dt_SplitGridDetails = Session("APTransactionDetails")
        Dim dr As DataRow()
        dr = dt_SplitGridDetails.Select("APTransactionID ='" & ApTransactionID & "'")
        ' With no detail rows for the ID, transactions are reloaded, the ID is made current and
        ' selected, and the split handler runs as if its link were clicked, with no sender or
        ' event args.
        If dr.Length = 0 Then
            Call fp_FillTransactions()
            Session("pAPTransactionID") = ApTransactionID
            fp_MakeSelectionForce()
            Call lnkSplit_Click(Nothing, Nothing)
        Else
            If dr.Length > 0 Then
                dt_SplitGridDetails = dr.CopyToDataTable()
            End If
        End If
    End Sub



End Class
