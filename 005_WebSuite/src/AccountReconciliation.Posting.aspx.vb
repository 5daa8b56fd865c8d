' Posting half of the account reconciliation page: it brings the debit and credit grid rows in
' line with the current reconciliation and writes accounting entries for adjustments, charges and
' interest. Grid rows carry their state as cell text, where "-1" means true, and the grid methods
' read and rewrite those cells in place. fp_MakeAPTablesEntry builds one header row and two
' balancing detail rows as SQL text on the session's shared OleDb connection. It draws on page
' state it shares with the other methods: fReconID, fsCurrentReconAccountID, fbIsDebitAccount and
' the statement, charge and interest date text boxes. The session's gs_DataProvider value ("SQL"
' or "JET") picks the literal syntax for dates and GUIDs.
Imports System.Data.OleDb
Imports System.Math
Imports System.Web.UI.WebControls
Partial Public Class AccountReconciliation
    Inherits BasePage


#Region "Page Controls.........."

#End Region


#Region "Page Methods.........."

    ''' <summary>
    ''' Gives every cleared row that has no ReconID the current fReconID, in both grids, then
    ''' re-ticks its chkSelected box if the row is flagged. Any exception ends the pass without
    ''' being reported, so rows handled before the failure keep their changes.
    ''' </summary>
    Private Sub fp_UpdateMissingReconID()

        Try
            Dim lrwTemp As GridViewRow
            For Each lrwTemp In gridDebits.Rows

                ' A Clear cell holding "-1" marks a row as cleared in this reconciliation; only
                ' those rows can take the new ReconID.
                If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text = "-1" Then
                    ' GridView renders an empty cell as "&nbsp;", so it is stripped before testing
                    ' for a blank ReconID; appending "" turns Nothing into an empty string.
                    If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text.Replace("&nbsp;", "").Trim & "" = "" Then
                        lrwTemp.Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text = fReconID.ToString

                        lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text = "-1"
                    End If

                End If

                'UpdateDebits
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' With the SQL provider, a row is re-ticked only when it is both in Clear and
                    ' flagged in IsCleared; rows that fail this test keep whatever checkbox state
                    ' they already had.
                    If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text = "-1" Then
                        If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "IsCleared")).Text & "" = "-1" Then
                            CType(lrwTemp.FindControl("chkSelected"), CheckBox).Checked = True
                        End If
                    End If
                Else
                    ' Other providers test the IsIndeterminate cell instead of IsCleared, with the
                    ' same "-1" convention.
                    If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text = "-1" Then
                        If lrwTemp.Cells(gp_GetCellIndex(gridDebits, "IsIndeterminate")).Text & "" = "-1" Then
                            CType(lrwTemp.FindControl("chkSelected"), CheckBox).Checked = True
                        End If
                    End If
                End If
            Next lrwTemp

            ' Credit rows follow the same two steps as debit rows, using gridCredits column
            ' positions for the ReconID and checkbox tests.
            For Each lrwTemp In gridCredits.Rows
                'UpdateCredits

                If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "Clear")).Text = "-1" Then
                    If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text.Replace("&nbsp;", "").Trim & "" = "" Then
                        lrwTemp.Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text = fReconID.ToString

                        lrwTemp.Cells(gp_GetCellIndex(gridCredits, "Clear")).Text = "-1"
                    End If

                End If


                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "Clear")).Text = "-1" Then
                        If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "IsCleared")).Text & "" = "-1" Then
                            CType(lrwTemp.FindControl("chkSelected"), CheckBox).Checked = True
                        End If
                    End If
                Else
                    If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "Clear")).Text = "-1" Then
                        If lrwTemp.Cells(gp_GetCellIndex(gridCredits, "IsIndeterminate")).Text & "" = "-1" Then
                            CType(lrwTemp.FindControl("chkSelected"), CheckBox).Checked = True
                        End If
                    End If
                End If
            Next lrwTemp

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies each row's Clear cell text into its IsCleared cell, so the value the SQL path later
    ''' tests matches the current clear state; exceptions are dropped without notice.
    ''' </summary>
    Private Sub fp_UpdateIsClearedDBColumnSQL()


        Try
            Dim lrwTemp As GridViewRow
            For Each lrwTemp In gridDebits.Rows

                lrwTemp.Cells(gp_GetCellIndex(gridDebits, "IsCleared")).Text = lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text
            Next lrwTemp


            For Each lrwTemp In gridCredits.Rows
                lrwTemp.Cells(gp_GetCellIndex(gridDebits, "IsCleared")).Text = lrwTemp.Cells(gp_GetCellIndex(gridDebits, "Clear")).Text
            Next lrwTemp

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes one APTransactionTable header and two APTransactionDetails lines, one on the
    ''' reconciled account and one on pComboAccount. Any exception is passed on to the caller, and
    ''' a failure after the header insert can leave a header without its detail lines.
    ''' </summary>
    Private Sub fp_MakeAPTablesEntry(ByRef pIsAutoAdjust As Boolean, ByRef pMemo As String, ByRef pAmount As Double, pComboAccount As String, Optional pChargeAmt As Double = 0, Optional pEarnedAmt As Double = 0)
        Dim lsSQL As String
        Dim llNextEntryNumber As String
        Dim llAPTransactionID As String

        Dim llTransactionType As Integer
        Dim lsAPTransDetailID As String
        Dim lsAPTransDetailIDPrevious As String

        Dim lbCreditDone As Boolean
        Try
            Dim lsResult As String = ""
            ' Both account IDs are spliced into SQL text, so each single quote is doubled; the
            ' escaped forms are used for every statement below.
            Dim lsReconAccountID As String = Replace(fsCurrentReconAccountID, "'", "''")
            Dim lsComboAccountID As String = Replace(pComboAccount, "'", "''")

            lsSQL = ""
            lsResult = ""

            ' An automatic adjustment posts against the 'Reconciliation Discrepancies' account of
            ' type 6, so that account is created first if the count query finds none.
            If pIsAutoAdjust = True Then
                lsSQL = "SELECT COUNT(*) FROM AccountList  WHERE ((AccountList.AccountName ='Reconciliation Discrepancies') AND (AccountList.AccountTypeID =6));"
                lsResult = gf_ExecuteQueryScalar(lsSQL, CType(Context.Session("cnGlobal"), OleDb.OleDbConnection))
                If lsResult.Trim = "0" Then
                    Dim lsdate As String
                    ' The date literal depends on the provider: quoted text for SQL, and #...#
                    ' delimiters for Access.
                    If UCase(Session("gs_DataProvider").ToString) = "SQL" Then
                        lsdate = "'" & MakeUSDATE(Now, False). _
                        ToString & "'"
                    Else
                        'Load the date into the Access Database
                        lsdate = "#" & MakeUSDATE(Now, False). _
                        ToString & "#"
                    End If

                    If Integer.Parse(lsResult.Trim) <= 0 Then
                        lsSQL = "INSERT INTO AccountList(AccountID,AccountTypeID,AccountName,OpenBalance,IsInActive, OpenBalanceDate, LastUpdated,ExcludeFromBalanceSheet,DisplayOrder ) VALUES ('66900',6,'Reconciliation Discrepancies',0,0," & lsdate & ", " & lsdate & ",-1,600);"
                        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDb.OleDbConnection), lsSQL)

                    End If
                End If

            End If

            ' An automatic adjustment reuses fReconID as the header ID with transaction type 5 and
            ' asks gp_GetSaveEntryNumber for the reference. Any other entry gets a fresh GUID, and
            ' its type comes from mdlAP.gf_GetTransactionType for the two accounts and the charge
            ' and earned amounts.
            If pIsAutoAdjust = True Then
                llAPTransactionID = fReconID.ToString
                llTransactionType = 5
                gp_GetSaveEntryNumber(llNextEntryNumber, True, False)
            Else
                llAPTransactionID = Guid.NewGuid.ToString
                llTransactionType = mdlAP.gf_GetTransactionType(fsCurrentReconAccountID, pComboAccount, "", pChargeAmt, pEarnedAmt, False, False, False, False, "")
            End If
            ' On the non-adjust path nothing assigns llNextEntryNumber, so concatenating it writes
            ' an empty Ref here and on both detail lines.
            lsSQL = "INSERT INTO APTransactionTable (APTransactionID,TransactionType,Ref,PayeeID,PayeeType,CheckID,TransactionDate,CreatedOn,LastUpdated,TransactionMemo,LastUpdatedBy,TransactionAmount,ParentAccountID) "
            lsSQL = lsSQL & "VALUES ("
            'AP Transaction ID
            If UCase(UCase(Session("gs_DataProvider").ToString)) = "JET" Then
                lsSQL = lsSQL & " {guid {" & llAPTransactionID & "}},"
            Else
                lsSQL = lsSQL & " '{" & llAPTransactionID & "}',"
            End If
            'Transaction Type
            lsSQL = lsSQL & llTransactionType & ","
            'Ref
            lsSQL = lsSQL & "'" & llNextEntryNumber & "',"
            'PayeeID, PayeeType
            lsSQL = lsSQL & "NULL,NULL,"
            'Check ID
            lsSQL = lsSQL & " NULL ,"
            'Date
            If UCase(UCase(Session("gs_DataProvider").ToString)) = "SQL" Then
                ' The transaction date comes from the text box matching the type: 0 uses the
                ' service charge date, 3 the interest earned date and 9 the finance charge date.
                ' Anything else, such as type 5 for an automatic adjustment, uses the statement
                ' date, and CDate throws if the chosen box does not hold a date.
                If llTransactionType = 0 Then
                    lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtServiceChargeDate.Text)) & "',"
                ElseIf llTransactionType = 3 Then
                    lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtInterestEarnedDate.Text)) & "',"
                ElseIf llTransactionType = 9 Then
                    lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtFinanceChargeDate.Text)) & "',"
                Else
                    lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(CDate(txtStatementDate.Text)) & "',"
                End If

                ' CreatedOn and LastUpdated both take the current UTC time.
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(Date.UtcNow) & "',"

                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(Date.UtcNow) & "',"

            Else

                ' Non-SQL providers receive dates as the number produced by gf_GetDecimalDate, in
                ' the same column order as the SQL branch.
                If llTransactionType = 0 Then
                    lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtServiceChargeDate.Text)) & ","
                ElseIf llTransactionType = 3 Then
                    lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtInterestEarnedDate.Text)) & ","
                ElseIf llTransactionType = 9 Then
                    lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtFinanceChargeDate.Text)) & ","
                Else
                    lsSQL = lsSQL & gf_GetDecimalDate(CDate(txtStatementDate.Text)) & ","
                End If
                lsSQL = lsSQL & gf_GetDecimalDate(Date.UtcNow) & ","
                lsSQL = lsSQL & gf_GetDecimalDate(Date.UtcNow) & ","


            End If


            ' The amount is stored unsigned: the header holds the size and the detail lines carry
            ' the direction. For example, -25 is written as 25.
            lsSQL = lsSQL & "'" & Replace(pMemo, "'", "''") & "',"
            'Updated By
            lsSQL = lsSQL & "'" & Session("gs_UserID") & "',"
            'Amount
            lsSQL = lsSQL & gf_CleanNumber(Math.Abs(pAmount)) & ","
            'ParentAccountID
            lsSQL = lsSQL & "'" & lsReconAccountID & "'"

            lsSQL = lsSQL & ");"

            ' The header insert is sent on its own, before any detail line.
            gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDb.OleDbConnection), lsSQL)


            'Insert AP Detail
            Dim lsDebit As String

            lsDebit = ""
            lsAPTransDetailIDPrevious = ""

            lbCreditDone = False
            ' Pass 1 writes the line for the reconciled account and pass 2 the balancing line for
            ' pComboAccount. Both use the same amount, so debits and credits stay equal.
            For llRowCount As Integer = 1 To 2
                lsDebit = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
                lsDebit = lsDebit & "Ref,PayeeType,PayeeID,isCleared,DebitAccountID,CreditAccountID,DebitAmount,CreditAmount,TransactionMemo,"
                lsDebit = lsDebit & "LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID,ReconID) VALUES ("

                ' Each detail line gets its own new GUID, separate from the header ID both lines
                ' share.
                lsAPTransDetailID = Guid.NewGuid.ToString

                'APTransDetailID
                If UCase(UCase(Session("gs_DataProvider").ToString)) = "JET" Then
                    lsDebit = lsDebit & " {guid {" & lsAPTransDetailID & "}},"
                Else
                    lsDebit = lsDebit & " '{" & lsAPTransDetailID & "}',"
                End If

                ' Only pass 2 sets this variable, so after the loop it holds the ID of the
                ' pComboAccount line, which is then passed to fp_InsertDepositEntry.
                If llRowCount <> 1 Then
                    lsAPTransDetailIDPrevious = lsAPTransDetailID
                End If
                'APTransactionID
                If UCase(UCase(Session("gs_DataProvider").ToString)) = "JET" Then
                    lsDebit = lsDebit & " {guid {" & llAPTransactionID & "}},"
                Else
                    lsDebit = lsDebit & " '{" & llAPTransactionID & "}',"
                End If

                'TransDate
                If UCase(UCase(Session("gs_DataProvider").ToString)) = "SQL" Then
                    If llTransactionType = 0 Then
                        lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(CDate(txtServiceChargeDate.Text)) _
                        & "',"
                    ElseIf llTransactionType = 3 Then
                        lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(CDate(txtInterestEarnedDate.Text)) _
                        & "',"
                    ElseIf llTransactionType = 9 Then
                        lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(CDate(txtFinanceChargeDate.Text)) _
                        & "',"
                    Else
                        lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(CDate(txtStatementDate.Text)) _
                        & "',"
                    End If

                Else
                    If llTransactionType = 0 Then
                        lsDebit = lsDebit & gf_GetDecimalDate(CDate(txtServiceChargeDate.Text)) & ","
                    ElseIf llTransactionType = 3 Then
                        lsDebit = lsDebit & gf_GetDecimalDate(CDate(txtInterestEarnedDate.Text)) & ","
                    ElseIf llTransactionType = 9 Then
                        lsDebit = lsDebit & gf_GetDecimalDate(CDate(txtFinanceChargeDate.Text)) & ","
                    Else
                        lsDebit = lsDebit & gf_GetDecimalDate(CDate(txtStatementDate.Text)) & ","
                    End If

                End If



                'TransactionType
                If llRowCount = 1 Then
                    ' The reconciled-account line always gets type 20; the balancing line takes
                    ' the header's type.
                    lsDebit = lsDebit & 20 & ","
                Else
                    lsDebit = lsDebit & llTransactionType & ","
                End If


                'Reference
                lsDebit = lsDebit & "'" & llNextEntryNumber & "',"

                'PayeeType
                lsDebit = lsDebit & " NULL ,"
                'PayeeID
                lsDebit = lsDebit & " NULL ,"

                'Is CLeared
                lsDebit = lsDebit & -1 & ","
                'Account ID and Amount

                If llRowCount = 1 Then
                    ' The four values fill DebitAccountID, CreditAccountID, DebitAmount and
                    ' CreditAmount, in that order. For an automatic adjustment the reconciled
                    ' account is debited when (fbIsDebitAccount and pAmount >= 0) or (not
                    ' fbIsDebitAccount and pAmount < 0); otherwise it is credited. For example,
                    ' fbIsDebitAccount True with pAmount -25 credits it 25 and debits the combo
                    ' account 25.
                    If pIsAutoAdjust = True Then

                        'Deposit/Earned Interest/Check  Debit this account and credit the other account
                        If (fbIsDebitAccount = True And pAmount >= 0) OrElse _
                           (fbIsDebitAccount = False And pAmount < 0) Then

                            lsDebit = lsDebit & "'" & lsReconAccountID & "',"
                            lsDebit = lsDebit & "NULL,"
                            'Amount
                            lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","
                            lsDebit = lsDebit & "NULL,"
                            lbCreditDone = True
                        Else
                            lsDebit = lsDebit & "NULL,"
                            lsDebit = lsDebit & "'" & lsReconAccountID & "',"

                            lsDebit = lsDebit & "NULL,"
                            'Amount
                            lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","

                        End If
                    Else
                        'In this case we need to debit this account and credit the account and vice versa..
                        'For example if credit is clicked, and the credit account is selected, debit this account and credit the other account
                        If pEarnedAmt = 0 Then

                            lsDebit = lsDebit & "NULL,"
                            lsDebit = lsDebit & "'" & lsReconAccountID & "',"

                            lsDebit = lsDebit & "NULL,"
                            'Amount
                            lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","

                        Else
                            ' With no earned amount, the reconciled account is always credited.
                            ' With an earned amount, it is debited only when fbIsDebitAccount is
                            ' set; lbCreditDone records that case so that pass 2 takes the
                            ' opposite side.
                            If fbIsDebitAccount = True Then
                                lsDebit = lsDebit & "'" & lsReconAccountID & "',"
                                lsDebit = lsDebit & "NULL,"
                                'Amount
                                lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","
                                lsDebit = lsDebit & "NULL,"
                                lbCreditDone = True
                            Else
                                lsDebit = lsDebit & "NULL,"
                                lsDebit = lsDebit & "'" & lsReconAccountID & "',"

                                lsDebit = lsDebit & "NULL,"

                                'Amount
                                lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","
                            End If
                        End If
                    End If
                Else
                    ' The combo line is the mirror of pass 1: it is credited when pass 1 debited
                    ' and debited otherwise.
                    If lbCreditDone = True Then

                        lsDebit = lsDebit & "NULL,"
                        lsDebit = lsDebit & "'" & lsComboAccountID & "',"
                        lsDebit = lsDebit & "NULL,"
                        'Amount
                        lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","

                    Else
                        lsDebit = lsDebit & "'" & lsComboAccountID & "',"
                        lsDebit = lsDebit & "NULL,"
                        'Amount
                        lsDebit = lsDebit & gf_CleanNumber(Math.Abs(pAmount)) & ","
                        lsDebit = lsDebit & "NULL,"
                    End If
                End If

                'Memo
                lsDebit = lsDebit & "'" & Replace(pMemo, "'", "''") & "',"


                ' LastUpdated and CreatedOn come from the local clock converted to universal time,
                ' formatted by provider as for the header.
                If UCase(UCase(Session("gs_DataProvider").ToString)) = "SQL" Then
                    lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & "',"
                Else
                    lsDebit = lsDebit & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & ","
                End If

                lsDebit = lsDebit & "'" & Session("gs_UserID") & "'"
                lsDebit = lsDebit & ","

                If UCase(UCase(Session("gs_DataProvider").ToString)) = "SQL" Then
                    lsDebit = lsDebit & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now)) & "'"
                Else
                    lsDebit = lsDebit & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Date.Now))
                End If
                lsDebit = lsDebit & ","

                ' ThisAccountID marks which account the line belongs to, matching the account
                ' named on its debit or credit side.
                If llRowCount = 1 Then
                    lsDebit = lsDebit & "'" & lsReconAccountID & "'"
                Else
                    lsDebit = lsDebit & "'" & lsComboAccountID & "'"
                End If
                lsDebit = lsDebit & ","


                'ReconID
                If llRowCount = 1 Then
                    ' Only the reconciled-account line carries fReconID, on both the adjust and
                    ' non-adjust paths; the combo line's ReconID is NULL.
                    If UCase(UCase(Session("gs_DataProvider").ToString)) = "JET" Then
                        lsDebit = lsDebit & " {guid {" & fReconID.ToString & "}}"
                    Else
                        lsDebit = lsDebit & " '{" & fReconID.ToString & "}'"
                    End If
                Else
                    lsDebit = lsDebit & "NULL"
                End If

                lsDebit = lsDebit & ")"
                lsDebit = lsDebit & ";"

                gf_ExecuteQuery(CType(Context.Session("cnGlobal"), OleDb.OleDbConnection), lsDebit)
            Next llRowCount

            ' After both lines are written, type 0 also records a check entry and type 3 a deposit
            ' entry, each with the unsigned amount reparsed from gf_CleanNumber; other types add
            ' nothing further.
            If llTransactionType = 0 Then

                fp_InsertCheckEntry(llAPTransactionID, CDbl(gf_CleanNumber(Math.Abs(pAmount))))
            ElseIf llTransactionType = 3 Then

                fp_InsertDepositEntry(llAPTransactionID, pComboAccount, CDbl(gf_CleanNumber(Math.Abs(pAmount))), lsAPTransDetailIDPrevious)

            End If


        Catch ex As Exception
            ' A bare Throw passes the exception on with its original stack trace, leaving any rows
            ' already inserted in place.
            Throw
        End Try

    End Sub

#End Region

End Class
