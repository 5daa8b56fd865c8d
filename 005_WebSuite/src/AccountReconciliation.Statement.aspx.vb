' Runs the statement step of an account reconciliation page. Choosing an account sets the debit or
' credit orientation, the labels and which charge panel is editable. It then loads the next
' statement's defaults from the Reconciliation table, either resuming a draft or starting the next
' serial. Page fields such as fbIsDebitAccount, fReconID, fCurrentReconNumber and
' fsCurrentReconAccountID are copied into Session so later postbacks can restore them, and the
' chosen account is saved per user for fp_GetLastUserInfo to read back. fp_Next validates the
' input, warns once about a reused statement date, then runs fp_SetGridTab before
' fp_RecalcSummary, because the second parses the labels the first writes.
Imports System.Drawing
Imports BKBLPROJECTCOMMONGLOBAL___4_7_1

Partial Public Class AccountReconciliation
    Inherits BasePage

#Region "Global Variable Declarations"


#End Region
    ''' <summary>
    ''' The account type comes from hdnReconciliationAccountType, so the hidden field must already
    ''' hold the new account's type when this postback fires; the text box value itself is not
    ''' inspected.
    ''' </summary>
    Private Sub txtReconciliationAccount_TextChanged(sender As Object, e As EventArgs) Handles txtReconciliationAccount.TextChanged
        'Set ControlVariables depending on the Account chosen

        If hdnReconciliationAccountType.Value = "Credit Card" Or _
            hdnReconciliationAccountType.Value = "Other Current Liability" Or _
            hdnReconciliationAccountType.Value = "Equity" Or _
            hdnReconciliationAccountType.Value = "Long Term Liability" Then
            ' Credit card, liability and equity accounts count as credit accounts: the finance
            ' charge panel stays editable and the service charge and interest earned panel is
            ' locked.
            fp_DisableControls("INTERESTEARNED-PANEL")
            lblSummaryServCharge.Text = "Finance Charge:"
            lblSummaryIntEarned.Visible = False
            lblIntEarned.Visible = False
            fsGridCreditText = "Charges and Cash Advances"
            fsGridDebitText = "Payments and Credits"
            fbIsDebitAccount = False
        Else
            ' Every other type, including an empty hidden value, is treated as a debit account
            ' such as a bank account.
            fp_DisableControls("FINANCE-PANEL")
            lblSummaryServCharge.Text = "Service Charge:"
            lblSummaryIntEarned.Visible = True
            lblIntEarned.Visible = True
            fsGridCreditText = "Checks and Payments"
            fsGridDebitText = "Deposits and other Credits"
            fbIsDebitAccount = True
        End If

        ' Charge accounts and amounts are reset so values from the previously chosen account do
        ' not carry over; fp_NewStatement may refill them from a saved draft.
        txtServiceChargeAccount.Text = ""
        txtInterestEarnedAccount.Text = ""
        txtFinanceChargeAccount.Text = ""
        ' The zero is built with the configured decimal separator so CDbl parses it under the
        ' current culture, then "c" formats it as local currency.
        txtFinanceCharge.Text = CDbl("0" + gs_DecimalSeperator + "00").ToString("c")
        txtInterestEarned.Text = CDbl("0" + gs_DecimalSeperator + "00").ToString("c")
        txtServiceCharge.Text = CDbl("0" + gs_DecimalSeperator + "00").ToString("c")
        lblBeginningBalanceValue.Text = CDbl("0" + gs_DecimalSeperator + "00").ToString("c")

        ' This runs after fbIsDebitAccount is set because fp_NewStatement uses it to choose the
        ' sign of the beginning balance query.
        fp_NewStatement(hdnReconciliationAccountID.Value.Trim())
        Session("fsGridCreditText") = fsGridCreditText
        Session("fsGridDebitText") = fsGridDebitText
        Session("fbIsDebitAccount") = fbIsDebitAccount
        ' Clearing the current account ID makes the comparison in fp_Next fail, so the grids are
        ' refilled for the newly chosen account.
        fsCurrentReconAccountID = ""
        Session("fsCurrentReconAccountID") = ""
        fp_SaveDisplaySettings()

    End Sub
    ''' <summary>
    ''' Saves the chosen account as "ID,Type,ID" under the Reconciliation_DisplaySettings key for
    ''' the upper-cased user ID. Errors are logged and not raised.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()

        Try
            Dim slUserId As String
            Dim sWriteSetting As String
            slUserId = Session("gs_UserID").ToUpper
            sWriteSetting = ""

            ' The account ID is written twice; fp_GetLastUserInfo reads the fields back by
            ' position, at indexes 0, 1 and 2.
            sWriteSetting = hdnReconciliationAccountID.Value
            sWriteSetting = sWriteSetting + "," + hdnReconciliationAccountType.Value
            sWriteSetting = sWriteSetting + "," + hdnReconciliationAccountID.Value

            gf_WriteSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Reconciliation_DisplaySettings", sWriteSetting, True, slUserId, False)

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub

    ''' <summary>
    ''' Restores the last saved account for this user into the hidden fields and the account text
    ''' box. Errors are logged and not raised.
    ''' </summary>
    Private Sub fp_GetLastUserInfo()

        Dim lsUserID As String
        lsUserID = UCase(Session("gs_UserID"))

        Try
            Dim slSetting As String
            Dim larSettings() As String

            slSetting = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Reconciliation_DisplaySettings", "0", True, lsUserID, False)
            larSettings = Split(slSetting, ",")

            ' The default "0" splits into one element (UBound 0), so nothing is restored when the
            ' user has no saved setting.
            If UBound(larSettings) > 0 Then
                hdnReconciliationAccountID.Value = larSettings(0)
                hdnReconciliationAccountType.Value = larSettings(1)
                ' The third field overrides the first, keeping only the text before the first
                ' period; for example "57.0" becomes "57".
                hdnReconciliationAccountID.Value = larSettings(2).Split("."c)(0)
                txtReconciliationAccount.Text = GetAccountDisplayName(hdnReconciliationAccountID.Value, False)
            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the next reconciliation serial for the account as the highest serial whose
    ''' IsDraftRecon is not 2, plus one. It then either starts a fresh statement or resumes a draft,
    ''' and finally computes the beginning balance from cleared, reconciled lines.
    ''' </summary>
    Private Sub fp_NewStatement(ByRef pAccountID As String)

        Try

            Dim lsSQL As String
            Dim lsCurrentReconNumber As String
            Dim lsAcctBalance As String
            Dim lsAccountID As String
            ' Single quotes are doubled so the ID can be embedded in a SQL string literal.
            lsAccountID = Replace(pAccountID, "'", "''")
            lsSQL = "SELECT MAX(ReconSerial) FROM Reconciliation " & _
                    "WHERE AccountID='" & lsAccountID & "' AND IsDraftRecon<>2 ;"
            lsCurrentReconNumber = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

            ' An empty scalar result is treated as no earlier reconciliation, so the serial starts
            ' at 1.
            If lsCurrentReconNumber <> "" Then
                fCurrentReconNumber = CInt(lsCurrentReconNumber) + 1
            Else
                fCurrentReconNumber = 1
            End If

            ' With an earlier serial present, that row decides the outcome: a finished row starts
            ' a new statement after it, and a draft row is resumed.
            If fCurrentReconNumber <> 1 Then

                lsSQL = "SELECT StatementDate,EndingBalance,IsDraftRecon,BeginningBalance," & _
                        "ServiceAccountID,InterestAccountID,FCAccountID,ServiceAmount,InterestAmount,FCAmount,ReconID " & _
                        "FROM Reconciliation " & _
                        "WHERE AccountID='" & lsAccountID & _
                        "' AND ReconSerial=" & lsCurrentReconNumber & ";"

                Dim oCommand As OleDb.OleDbCommand
                oCommand = New OleDb.OleDbCommand()

                With oCommand
                    .CommandText = lsSQL
                    .Connection = Session("cnGlobal")
                End With
                If oCommand.Connection.State = ConnectionState.Closed Then oCommand.Connection.Open()

                Dim readerDetail As OleDb.OleDbDataReader
                readerDetail = oCommand.ExecuteReader()
                Try

                While readerDetail.Read()

                    ' IsDraftRecon values 0 and 2 count as finished; NULL or any other value takes
                    ' the draft branch.
                    If Not readerDetail.Item("IsDraftRecon") Is System.DBNull.Value AndAlso _
                        (readerDetail.Item("IsDraftRecon") = 0 OrElse readerDetail.Item("IsDraftRecon") = 2) Then

                        'The Existing Recon is not a draft

                        If Not readerDetail.Item("StatementDate") Is System.DBNull.Value Then
                            ' The proposed statement date adds as many days as the month after the
                            ' last statement has. For example, a last statement on the 15th
                            ' followed by a 30-day month proposes a date 30 days later.
                            txtStatementDate.Text = DateAdd(DateInterval.Day, DateTime.DaysInMonth(DateTime.Parse(DateAdd(DateInterval.Month, 1, CDate(readerDetail.Item("StatementDate")))).Year, DateTime.Parse(DateAdd(DateInterval.Month, 1, CDate(readerDetail.Item("StatementDate")))).Month), (CDate(readerDetail.Item("StatementDate")).Date))
                            lbLastReconcilationValue.Text = (CDate(readerDetail.Item("StatementDate")).Date)
                        End If

                        txtEndingBalance.Text = ""
                        ' A finished predecessor means a new record, so it gets a fresh GUID and
                        ' is not marked as a draft.
                        fReconID = Guid.NewGuid
                        fbIsDraftRecon = False
                    Else

                        'The last Recon is a draft

                        fCurrentReconNumber = fCurrentReconNumber - 1

                        ' A resumed draft keeps its own saved statement date instead of proposing
                        ' a new one.
                        If Not readerDetail.Item("StatementDate") Is System.DBNull.Value Then
                            txtStatementDate.Text = (CDate(readerDetail.Item("StatementDate")).Date)
                        End If

                        ' After the decrement, fCurrentReconNumber is the draft's own serial, so
                        ' its predecessor is one less. For example, a draft at serial 4 gives 5,
                        ' then 4, and this query reads serial 3.
                        lsSQL = "SELECT StatementDate FROM Reconciliation " & _
                                "WHERE AccountID='" & lsAccountID & _
                                "' AND ReconSerial=" & fCurrentReconNumber - 1 & ";"

                        Dim lsCheckRecon As String
                        lsCheckRecon = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))

                        If lsCheckRecon <> "" Then
                            lbLastReconcilationValue.Text = (CDate(lsCheckRecon).Date)
                        Else
                            ' A draft with no earlier serial means no reconciliation has been
                            ' completed yet.
                            lbLastReconcilationValue.Text = "Never"
                        End If


                        ' Saved draft amounts refill the text boxes; a NULL column keeps the zero
                        ' set by the caller.
                        If Not readerDetail.Item("EndingBalance") Is System.DBNull.Value Then
                            txtEndingBalance.Text = CDbl(readerDetail.Item("EndingBalance")).ToString("c")
                        End If

                        If Not readerDetail.Item("ServiceAmount") Is System.DBNull.Value Then
                            txtServiceCharge.Text = CDbl(readerDetail.Item("ServiceAmount")).ToString("c")
                        End If

                        If Not readerDetail.Item("InterestAmount") Is System.DBNull.Value Then
                            txtInterestEarned.Text = CDbl(readerDetail.Item("InterestAmount")).ToString("c")
                        End If

                        If Not readerDetail.Item("FCAmount") Is System.DBNull.Value Then
                            txtFinanceCharge.Text = CDbl(readerDetail.Item("FCAmount")).ToString("c")
                        End If

                        If Not readerDetail.Item("ReconID") Is System.DBNull.Value Then
                            ' The draft's own ReconID is kept rather than a new GUID; if the
                            ' column is NULL, fReconID keeps whatever value it already held.
                            fReconID = readerDetail.Item("ReconID")
                        End If
                        fbIsDraftRecon = True
                    End If

                    ' The charge account IDs are copied in both branches, so a new statement
                    ' inherits the accounts of the previous one.
                    If Not readerDetail.Item("ServiceAccountID") Is System.DBNull.Value Then
                        hdnServiceChargeAccountID.Value = readerDetail.Item("ServiceAccountID")
                    End If
                    If Not readerDetail.Item("InterestAccountID") Is System.DBNull.Value Then
                        hdnInterestEarnedAccountID.Value = readerDetail.Item("InterestAccountID")
                    End If
                    If Not readerDetail.Item("FCAccountID") Is System.DBNull.Value Then
                        hdnFinanceChargeAccountID.Value = readerDetail.Item("FCAccountID")
                    End If

                End While

                Finally
                    ' The reader is closed in Finally even when a field conversion throws; the
                    ' shared connection, opened above if it was closed, is left open.
                    readerDetail.Close()
                End Try
                ' Undo is offered only when an earlier reconciliation row exists.
                lnkUndoLast.Enabled = True
            Else
                ' This is the first reconciliation for the account, so there is nothing to undo
                ' and a new record ID is created.
                lbLastReconcilationValue.Text = "Never"
                lnkUndoLast.Enabled = False
                txtEndingBalance.Text = ""
                fReconID = Guid.NewGuid
                fbIsDraftRecon = False
            End If

            ' The beginning balance sums cleared lines (IsCleared of 1 or -1, covering both
            ' boolean encodings) that already belong to a reconciliation. Debit accounts take
            ' debits minus credits and credit accounts the reverse; for example, debits of 500 and
            ' credits of 200 give 300 or -300.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                If fbIsDebitAccount = True Then
                    lsSQL = "SELECT SUM( ISNULL(DebitAmount,0) - ISNULL(CreditAmount,0)) " & _
                            "FROM APTransactionDetails " & _
                            "WHERE ThisAccountID='" & lsAccountID & "' AND (IsCleared=1 OR IsCleared=-1) AND NOT ReconID IS NULL"
                Else
                    lsSQL = "SELECT SUM( ISNULL(CreditAmount,0) - ISNULL(DebitAmount,0)) " & _
                            "FROM APTransactionDetails " & _
                            "WHERE ThisAccountID='" & lsAccountID & "' AND (IsCleared=1 OR IsCleared=-1) AND NOT ReconID IS NULL"
                End If
            Else
                If fbIsDebitAccount = True Then
                    ' The non-SQL provider uses IIF in place of ISNULL, so NULL amounts count as
                    ' 0; each column is summed separately and the totals are subtracted.
                    lsSQL = "SELECT SUM(IIF(DebitAmount IS NULL,0,DebitAmount))- SUM(IIF(CreditAmount IS NULL,0,CreditAmount)) " & _
                            "FROM APTransactionDetails " & _
                            "WHERE ThisAccountID='" & lsAccountID & "' AND (IsCleared=1 OR IsCleared=-1) AND NOT ReconID IS NULL"
                Else
                    lsSQL = "SELECT SUM(IIF(CreditAmount IS NULL,0,CreditAmount))- SUM(IIF(DebitAmount IS NULL,0,DebitAmount)) " & _
                            "FROM APTransactionDetails " & _
                            "WHERE ThisAccountID='" & lsAccountID & "' AND (IsCleared=1 OR IsCleared=-1) AND NOT ReconID IS NULL"
                End If

            End If
            lsAcctBalance = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            ' An empty result, for example when no lines are cleared, shows a zero balance.
            If lsAcctBalance = "" Then
                lblBeginningBalanceValue.Text = CDbl("0" + gs_DecimalSeperator + "00").ToString("c")
            Else
                lblBeginningBalanceValue.Text = CDbl(lsAcctBalance).ToString("c")
            End If

            ' These values are stored in Session so later postbacks can recover the record
            ' identity, its draft state and its serial.
            Session("fReconID") = fReconID
            Session("fbIsDraftRecon") = fbIsDraftRecon
            Session("fCurrentReconNumber") = fCurrentReconNumber

        Catch ex As Exception
            ' Any failure is logged, and the fields assigned before it keep their new values.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' The argument names the panel to lock: its amount, date and account boxes become read-only,
    ''' their list is hidden and the fieldset is shaded, while the other panel is unlocked. The
    ''' match ignores case, and any other string changes nothing.
    ''' </summary>
    Private Sub fp_DisableControls(ByVal pContainer As String)

        Select Case pContainer.ToUpper

            Case "INTERESTEARNED-PANEL"
                txtServiceCharge.ReadOnly = True
                txtServiceChargeDate.ReadOnly = True
                txtServiceChargeAccount.ReadOnly = True
                lstServiceChargeAccount.Visible = False
                txtInterestEarned.ReadOnly = True
                txtInterestEarnedDate.ReadOnly = True
                txtInterestEarnedAccount.ReadOnly = True
                lstInterestEarnedAccount.Visible = False
                txtFinanceCharge.ReadOnly = False
                txtFinanceChargeDate.ReadOnly = False
                txtFinanceChargeAccount.ReadOnly = False
                lstFinanceChargeAccount.Visible = True

                fsServiceChargeInterestEarned.Style.Add("background", "#F3F3F3")
                fsFinanceCharges.Style.Add("background", "#FCFCFC")

            Case "FINANCE-PANEL"
                txtFinanceCharge.ReadOnly = True
                txtFinanceChargeDate.ReadOnly = True
                txtFinanceChargeAccount.ReadOnly = True
                lstFinanceChargeAccount.Visible = False
                txtServiceCharge.ReadOnly = False
                txtServiceChargeDate.ReadOnly = False
                txtServiceChargeAccount.ReadOnly = False
                lstServiceChargeAccount.Visible = True
                txtInterestEarned.ReadOnly = False
                txtInterestEarnedDate.ReadOnly = False
                txtInterestEarnedAccount.ReadOnly = False
                lstInterestEarnedAccount.Visible = True

                fsFinanceCharges.Style.Add("background", "#F3F3F3")
                fsServiceChargeInterestEarned.Style.Add("background", "#FCFCFC")


        End Select

    End Sub

    ''' <summary>
    ''' The labels are parsed back from currency text. A failure, such as an empty ending balance,
    ''' is reported to the user and leaves the labels partly updated.
    ''' </summary>
    Private Sub fp_SetGridTab()

        Try
            lblCreditGrid.Text = fsGridCreditText & " marked cleared:"
            lblDebitGrid.Text = fsGridDebitText & " marked cleared:"
            ' CDbl parses the currency-formatted label text back to a number under the current
            ' culture.
            lblBeginBalance_1.Text = CDbl(lblBeginningBalanceValue.Text).ToString("c")
            If fbIsDebitAccount = True Then
                ' The charge is negated so that fp_RecalcSummary can add it. Debit accounts show
                ' the service charge here and credit accounts the finance charge.
                lblServChg.Text = (-CDbl(txtServiceCharge.Text)).ToString("c")
            Else
                lblServChg.Text = (-CDbl(txtFinanceCharge.Text)).ToString("c")
            End If
            lblIntEarned.Text = CDbl(txtInterestEarned.Text).ToString("c")
            lblEndingBalance.Text = CDbl(txtEndingBalance.Text).ToString("c")
            ' The cleared balance starts at the beginning balance until fp_RecalcSummary adds the
            ' charges and the grid totals.
            lblClearedBalance.Text = CDbl(lblBeginningBalanceValue.Text).ToString("c")
        Catch ex As Exception
            Alert.Show("Please enter valid numeric amounts for the ending balance and charges.", "alert", False, "MID", "Information")

        End Try

    End Sub
    ''' <summary>
    ''' Computes the cleared balance and the difference by parsing the summary labels. A debit
    ''' account with a beginning balance of 1000, a charge of -10, interest of 2, debits of 300 and
    ''' credits of 200 clears at 1092.
    ''' </summary>
    Private Sub fp_RecalcSummary()

        Try
            If fbIsDebitAccount = True Then
                lblClearedBalance.Text = (CDbl(lblBeginningBalanceValue.Text) + CDbl(lblServChg.Text) + CDbl(lblIntEarned.Text) + (CDbl(lblDebitsTotal.Text) - CDbl(lblCreditsTotal.Text))).ToString("c")
            Else
                ' For credit accounts the charge is added as a positive amount and credits
                ' increase the balance.
                lblClearedBalance.Text = (CDbl(lblBeginningBalanceValue.Text) + Math.Abs(CDbl(lblServChg.Text)) + CDbl(lblIntEarned.Text) + (CDbl(lblCreditsTotal.Text) - CDbl(lblDebitsTotal.Text))).ToString("c")
            End If

            lblDifference.Text = (CDbl(lblEndingBalance.Text) - CDbl(lblClearedBalance.Text)).ToString("c")
            ' The difference is parsed back from its formatted text, so currency rounding decides
            ' the colour; a gap of 0.004 shows as zero and stays black.
            If CDbl(lblDifference.Text) <> 0 Then
                lblDifference.ForeColor = Color.Red
            Else
                lblDifference.ForeColor = Color.Black
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each nonzero charge in the active panel needs an account. Amounts that are not numeric are
    ''' not checked. If an exception occurs, the function ends without a Return and gives False.
    ''' </summary>
    Private Function fp_CheckReconcilationAPEntries() As Boolean

        Try
            If fbIsDebitAccount = False Then
                If IsNumeric(txtFinanceCharge.Text) Then
                    ' Appending "" turns the number into text, so "$0.00" parses to 0, becomes "0"
                    ' and needs no account.
                    If CDbl(txtFinanceCharge.Text) & "" <> "0" Then
                        If txtFinanceChargeAccount.Text & "" = "" Then
                            Alert.Show("A finance charge entry requires an associated account. Please provide one.", "alert", False, "MID", "Information")
                            Return False
                        End If
                    End If
                End If
            Else
                If IsNumeric(txtServiceCharge.Text) Then
                    If CDbl(txtServiceCharge.Text) & "" <> "0" Then
                        If txtServiceChargeAccount.Text & "" = "" Then
                            Alert.Show("A service charge entry requires an associated account. Please provide one.", "alert", False, "MID", "Information")
                            Return False
                        End If
                    End If
                End If
                If IsNumeric(txtInterestEarned.Text) Then
                    If CDbl(txtInterestEarned.Text) & "" <> "0" Then
                        If txtInterestEarnedAccount.Text & "" = "" Then
                            Alert.Show("An interest earned entry requires an associated account. Please provide one.", "alert", False, "MID", "Information")
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Validates the account, ending balance and statement date in that order, stopping at the
    ''' first gap with focus on that field. It then runs the same-date check and the charge account
    ''' check before building the summary.
    ''' </summary>
    Private Sub fp_Next()

        If hdnReconciliationAccountID.Value = "" Then
            Alert.Show("Please choose an account to reconcile.", "alert", False, "MID", "Information")
            txtReconciliationAccount.Focus()
            Exit Sub
        End If

        If txtEndingBalance.Text = "" Then
            Alert.Show("Please enter an ending balance for the account being reconciled.", "alert", False, "MID", "Information")
            txtEndingBalance.Focus()
            Exit Sub
        End If

        If txtStatementDate.Text = "" Then
            Alert.Show("Please enter a valid statement date.", "alert", False, "MID", "Information")
            txtStatementDate.Focus()
            Exit Sub
        End If

        ' An unset ViewState value compares equal to False, so the same-date check runs until the
        ' confirmation has been shown once on this page.
        If Me.ViewState("SameDateMsgShown") = False Then
            Dim lsSql As String
            Dim lnCount As Integer

            ' Only completed reconciliations (IsDraftRecon=0) for the same account and statement
            ' date are counted.
            lsSql = "SELECT COUNT(r.ReconID) FROM Reconciliation r  " & _
                    "WHERE r.AccountID = '" & Replace(hdnReconciliationAccountID.Value, "'", "''") & "' " & _
                    "AND r.StatementDate = '" & MakeUSDATE(CDate(txtStatementDate.Text), False) & "' " & _
                    "AND r.IsDraftRecon=0;"

            lnCount = gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))

            If lnCount > 0 Then
                ' The confirmation targets the hidden field hdnSameDateRecon. Because the flag is
                ' set before exiting, the next call skips this check.
                BQJavaScriptGlobalLib.Confirm("The same statement date has already been reconciled. Are you sure you want to Continue?", "hdnSameDateRecon", "Account Reconciliation", "Ok", "Cancel", "false")
                Me.ViewState("SameDateMsgShown") = True
                Exit Sub
            End If
        End If

        If fp_CheckReconcilationAPEntries() = False Then
            Exit Sub
        End If


        ' The grids are refilled only when the account differs from the one last loaded; otherwise
        ' only the summary labels are rebuilt.
        If fsCurrentReconAccountID = "" OrElse fsCurrentReconAccountID <> hdnReconciliationAccountID.Value & "" Then
            fsCurrentReconAccountID = hdnReconciliationAccountID.Value
            Session("fsCurrentReconAccountID") = fsCurrentReconAccountID
            fp_SetGridTab()
            fp_FillGrids()
            fp_RecalcSummary()
        Else
            fp_SetGridTab()
            fp_RecalcSummary()
        End If

        fp_SetToolBar(False)
    End Sub

End Class
