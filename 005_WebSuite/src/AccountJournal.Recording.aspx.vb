' Drives the editable journal grid for one account. Rows are kept in a session DataTable and bound
' to gridAcctJournal, a blank row can be appended, and edited rows are validated, typed and saved.
' Grid commands store an operation flag in ViewState, and the selection-change handler reads it
' before calling fp_RecordTransaction. That routine normalises amounts, checks the closing date
' and permissions, runs fp_AssignTransactionType, then saves and refills. Totals come from two
' sources: fp_TotalAmountGrid sums the bound text boxes of the current page into footer labels,
' while fp_CalculateBalance sums the whole session table and adds the opening balance.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class AccountJournal
    Inherits BasePage


#Region "Public Variables"


#End Region

#Region "Private variables"


    'Used for first balance value and then for maitaing running balance

#End Region

    ''' <summary>
    ''' Appends a row dated today when AddNewRecord is True or the table is empty. It then moves to
    ''' the page holding the new row, reloads the opening balance, rebinds and recalculates the
    ''' totals.
    ''' </summary>
    Private Sub AddNewRow(Optional ByVal AddNewRecord As Boolean = False, Optional ByVal isUpdate As Boolean = False)
        Try
            ' A blank row left by an earlier add is recorded first, so the pending new row is
            ' saved before another one is added.
            If hdnBlankEntryPresent.Value = "true" Then
                fp_RecordTransaction(ff_GetSelectedRow())
            End If
            If Not Session("fdt_AccountJournal") Is Nothing Then

                Dim lFdt As DataTable
                Dim lFnum As Short
                Dim lFNewRowNumber As Integer

                lFdt = Session("fdt_AccountJournal")
                lFnum = 0

                If lFdt.Rows.Count > 0 Then
                    For lFNewRowNumber = 0 To gridAcctJournal.Items.Count - 1
                    Next
                End If
                ' A row is also added when the table is empty, so an empty journal still shows one
                ' editable row.
                If AddNewRecord = True OrElse lFdt.Rows.Count = 0 Then
                    hdnBlankEntryPresent.Value = "true"
                    hdnSelectNewAddRow.Value = "true"
                    Dim dr As DataRow
                    dr = lFdt.NewRow
                    dr("Transaction Date") = Now.ToShortDateString

                    lFdt.Rows.Add(dr)

                    ' Integer division picks the last page. With 25 rows and PageSize 10, (25 - 1)
                    ' \ 10 = 2, the third page; Math.Max keeps the index from going below 0.
                    gridAcctJournal.CurrentPageIndex = Math.Max(0, (lFdt.Rows.Count - 1) \ gridAcctJournal.PageSize)
                End If
                Session("fdt_AccountJournal") = lFdt

                ' The opening balance is recomputed for the account as of the From date and also
                ' kept in ViewState; fp_CalculateBalance adds it to the journal totals.
                fdRunningBalance = gf_AccountBalance(ViewState("AccountID_AJ"), txtFromDate.Text)
                fdOpenningBalance = fdRunningBalance
                ViewState("fdRunningBalance") = fdRunningBalance
                ' Binding must come before fp_CalculateBalance, because that method reads the
                ' rendered grid items and the footer.
                fp_BindGrid(lFdt, gridAcctJournal)
                fp_CalculateBalance()
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds through the table's DefaultView so a sort applies to the view. fp_toggle True gives
    ''' ascending order and anything else descending; with no sort expression the view keeps
    ''' whatever sort it already has.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")
        Try

            Dim lDv As DataView = Nothing

            lDv = pDt.DefaultView

            If pSortExpression <> "" Then
                If fp_toggle = True Then
                    lDv.Sort = pSortExpression & " ASC"
                Else
                    lDv.Sort = pSortExpression & " DESC"
                End If
            End If
            pGrid.DataSource = Nothing
            pGrid.DataSource = lDv
            pGrid.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The footer totals cover only the items on the current page, but the balance label uses every
    ''' row in the session table: sum of Increase minus sum of Decrease plus the opening balance.
    ''' Example: increases 500, decreases 200 and opening 1000 give 1300, shown as currency.
    ''' </summary>
    Private Sub fp_CalculateBalance()
        Try

            Dim ldAmountIn, ldAmountOut As Object
            Dim ldBalanceAmount As Double

            Dim ldGridTotalAmountIn, ldGridTotalAmountOut, ldAccountsTotal As Decimal

            ' These calls also write the footer labels, because assignFooter is True.
            ldGridTotalAmountIn = fp_TotalAmountGrid("txtIncrease", True)
            ldGridTotalAmountOut = fp_TotalAmountGrid("txtDecrease", True)

            ldBalanceAmount = CDec(ldGridTotalAmountIn - ldGridTotalAmountOut + fdOpenningBalance)

            ldAmountIn = CType(Session("fdt_AccountJournal"), DataTable).Compute("Sum(Increase)", "Increase IS NOT NULL OR Increase=''")
            ldAmountOut = CType(Session("fdt_AccountJournal"), DataTable).Compute("Sum(Decrease)", "Decrease IS NOT NULL OR Decrease=''")
            ' Compute returns DBNull when no rows match, and that case is treated as 0.
            ldAccountsTotal = CDec(If(ldAmountIn Is DBNull.Value, 0, CDec(ldAmountIn)) - If(ldAmountOut Is DBNull.Value, 0, CDec(ldAmountOut)))
            ldAccountsTotal = CDec(ldAccountsTotal + fdOpenningBalance)
            lblNumBalance.Text = ldAccountsTotal.ToString("c")

            ' A negative balance is shown in a red tone; zero or positive is shown in black.
            If ldAccountsTotal < 0 Then
                lblNumBalance.ForeColor = Color.FromArgb(235, 75, 48)
            Else
                lblNumBalance.ForeColor = Color.Black
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the text of the named text box across every grid item, with empty text counted as 0;
    ''' CDec throws on non-numeric text. When assignFooter is set, the formatted total goes to the
    ''' matching footer label, and only txtIncrease and txtDecrease have one.
    ''' </summary>
    Private Function fp_TotalAmountGrid(ByVal cntrlID As String, Optional ByVal assignFooter As Boolean = False) As Decimal
        Dim lCurrentDecimalAmount As Decimal = 0
        Dim lRowCount As Integer = 0
        For lRowCount = 0 To gridAcctJournal.Items.Count - 1

            lCurrentDecimalAmount = lCurrentDecimalAmount + CDec(IIf(String.IsNullOrEmpty(CType(gridAcctJournal.Items(lRowCount).FindControl(cntrlID), TextBox).Text), 0, CType(gridAcctJournal.Items(lRowCount).FindControl(cntrlID), TextBox).Text))

        Next
        If assignFooter = True Then

            Dim lcellCount As Integer
            Dim lblTotal As String = ""
            Dim lFooter As DataGridItem

            If cntrlID = "txtIncrease" Then
                lblTotal = "lblTotalIncreaseAmount"
            ElseIf cntrlID = "txtDecrease" Then
                lblTotal = "lblTotalDecreaseAmount"
            End If
            ' The footer is taken as the second-to-last row of the grid's inner table, which
            ' relies on exactly one row, such as a bottom pager, following it.
            lcellCount = gridAcctJournal.Controls(0).Controls.Count
            lFooter = gridAcctJournal.Controls(0).Controls(lcellCount - 2)
            ' The number of decimal places comes from the DecimalPlacesForAmounts session setting.
            CType(lFooter.FindControl(lblTotal), Label).Text = FormatCurrency(lCurrentDecimalAmount, HttpContext.Current.Session("DecimalPlacesForAmounts"))

        End If
        Return lCurrentDecimalAmount
    End Function

    ''' <summary>
    ''' Looks up the account's type and sets ViewState fbIsCreditCard when the type is 4. The flag
    ''' is only ever set to True here, never cleared. Apostrophes in the ID are doubled so they stay
    ''' inside the SQL literal.
    ''' </summary>
    Private Sub fp_SetJournalCaptions()
        Try
            Dim lAccountTypeID As String
            Dim strQuery As String
            'ticket# 982 -set captions depend on type of account
            strQuery = "SELECT AccountTypeID FROM AccountList WHERE AccountId='" & Replace(fAccountID, "'", "''") & "'"
            lAccountTypeID = gf_ExecuteQueryScalar(strQuery, CType(Session("cnGlobal"), OleDbConnection))
            If lAccountTypeID = "4" Then 'Account Type == Credit Card
                ViewState("fbIsCreditCard") = True
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        Try
            ' Display settings are saved before the transactions are reloaded from the first page.
            fp_SaveDisplaySettings()
            'Go to first page of grid on refresh click
            gridAcctJournal.CurrentPageIndex = 0
            fp_FillTransactions()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>
    ''' AddNew is ignored for account 12000 and refused with an alert when the session lacks add
    ''' permission; otherwise a blank row is appended. AddUpdateRow and DeleteRow only record an
    ''' operation in ViewState. DeleteRow is matched on CommandName, the others on CommandArgument.
    ''' A DataGrid raises ItemCommand before SelectedIndexChanged, so the flag is set before that
    ''' handler reads it.
    ''' </summary>
    Private Sub gridAcctJournal_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAcctJournal.ItemCommand


        If (e.CommandArgument = "AddNew") Then
            If Not ViewState("AccountID_AJ") Is Nothing Then
                If ViewState("AccountID_AJ").ToString().Trim() = "12000" Then
                    Exit Sub
                End If

            End If
            If (Session("AllowAddNew_AJ") = False) Then
                Alert.Show("You do not have permission to add record.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            AddNewRow(True)
        ElseIf (e.CommandArgument = "AddUpdateRow") Then
            ViewState("Operation") = "AddUpdate"
        ElseIf (e.CommandName = "DeleteRow") Then
            ViewState("Operation") = "DeleteRow"
        End If

    End Sub

    Private Sub gridAcctJournal_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles gridAcctJournal.SelectedIndexChanged


        ' Only the AddUpdate flag leads to a save here; the DeleteRow flag is not acted on in this
        ' handler.
        If (ViewState("Operation") = "AddUpdate") Then
            fp_RecordTransaction(gridAcctJournal.SelectedItem)
        End If
    End Sub


    ''' <summary>
    ''' Validates and saves one grid row. Amounts are converted in place, a date on or before the
    ''' closing date is rejected, then rows with an APTransactionID are updated and rows without one
    ''' are inserted. A successful save refills the grid.
    ''' </summary>
    Private Sub fp_RecordTransaction(ByVal selectedRow As DataGridItem)

        Dim lsTransactionDate As String
        Dim lsAmount As String

        If selectedRow Is Nothing Then
            Exit Sub
        End If

        ' The blank-entry flag is cleared before validation, so a row rejected below is not
        ' submitted again by AddNewRow.
        hdnBlankEntryPresent.Value = "false"
        'Get the values from the row

        'Check All Blank Entry
        lsTransactionDate = CType(selectedRow.FindControl("txtTransDate"), TextBox).Text
        lsAmount = CType(selectedRow.FindControl("txtIncrease"), TextBox).Text
        If lsAmount <> "" Then
            CType(selectedRow.FindControl("txtIncrease"), TextBox).Text = gf_ConvertUSNumToGlobalDecimal(lsAmount)
        End If
        lsAmount = CType(selectedRow.FindControl("txtDecrease"), TextBox).Text
        If lsAmount <> "" Then
            CType(selectedRow.FindControl("txtDecrease"), TextBox).Text = gf_ConvertUSNumToGlobalDecimal(lsAmount)
        End If

        ''ticket #1350
        If lsTransactionDate <> "" Then
            ' The date checks run only when both the row date and the session closing date are
            ' non-empty. The test is <=, so a row dated on the closing date itself is also
            ' rejected.
            If Session("gs_ClosingDate").ToString <> "" Then
                If Not IsDate(lsTransactionDate) Then
                    Alert.Show("Transaction date is not valid.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
                If CDate(lsTransactionDate) <= CDate(Session("gs_ClosingDate")) Then
                    Alert.Show("Transaction with date prior to the closing date cannot be Saved.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
            End If
        End If


        ' Appending "" turns missing cell text into an empty string; a non-empty ID marks a row
        ' that is already stored, which takes the update path.
        Dim lsAPTransactionID As String = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text & "")

        If Not String.IsNullOrEmpty(lsAPTransactionID) Then
            ' Session pAPTransactionID is only set when it is empty, so an existing value is kept.
            If Session("pAPTransactionID") Is Nothing AndAlso Not selectedRow Is Nothing Then
                Session("pAPTransactionID") = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)
            End If
            'update transaciton route in this case
            If (Session("AllowUpdate_AJ") = False) Then
                Alert.Show("You do not have permission to update record", "alert", False, "MID", "Information")
                Exit Sub
            End If
            fp_AssignTransactionType(selectedRow)
            If fp_SaveTransaction(selectedRow, False) Then 'Update Transaction

                fp_FillTransactions()
            End If
        Else

            fp_AssignTransactionType(selectedRow)
            If fp_SaveTransaction(selectedRow, True) Then
                fp_FillTransactions()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares the hidden old account and amounts with the current values. Any difference means
    ''' the transaction type must be recomputed; the current values are trimmed before the
    ''' comparison.
    ''' </summary>
    Private Function IsTransTypeParamsChanged(ByRef selectedRow As DataGridItem) As Boolean
        Dim lsAccountID, lsOldAccountID As String
        Dim lsOldAmountIn, lsOldAmountOut, lsAmountIn, lsAmountOut As String
        lsOldAmountIn = CType(selectedRow.FindControl("hdnOldIncreasePayment"), HiddenField).Value
        lsOldAmountOut = CType(selectedRow.FindControl("hdnOldDecreasePayment"), HiddenField).Value
        lsOldAccountID = CType(selectedRow.FindControl("hdnOldAccountID"), HiddenField).Value
        lsAccountID = CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value.Trim
        lsAmountIn = CType(selectedRow.FindControl("txtIncrease"), TextBox).Text.Trim
        lsAmountOut = CType(selectedRow.FindControl("txtDecrease"), TextBox).Text.Trim

        If lsOldAccountID <> lsAccountID Then Return True
        If lsOldAmountOut <> lsAmountOut Then Return True
        If lsOldAmountIn <> lsAmountIn Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Adjusts for split lines first. It recomputes the type only when the account or an amount
    ''' changed and writes the result to the Type cell. The TransactionAmount cell gets the increase
    ''' when one is entered, otherwise the decrease.
    ''' </summary>
    Private Sub fp_AssignTransactionType(ByRef selectedRow As DataGridItem)
        Try
            AdjustAmountForType(selectedRow)

            Dim lbIsInvalidTransfers As Boolean = False
            Dim lsAccountID As String
            Dim lbIsSaved, lbIsSplitAccount, lbIsPayeeSelected, lbIdOutFlow As Boolean
            Dim lsPayeeID, lsOldType, lsAmountIn, lsAmountOut As String
            Dim liType As Integer = -1
            Dim lsBaseAccountID As String
            lsBaseAccountID = ViewState("AccountID_AJ")
            lsAccountID = CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value
            lsOldType = CType(selectedRow.FindControl("hdnOldType"), HiddenField).Value
            lsAmountIn = CType(selectedRow.FindControl("txtIncrease"), TextBox).Text.Trim
            lsAmountOut = CType(selectedRow.FindControl("txtDecrease"), TextBox).Text.Trim
            lsPayeeID = CType(selectedRow.FindControl("txtPayeeID"), TextBox).Text.Trim

            ' A row counts as saved when its IsSavedTransaction cell has any text.
            lbIsSaved = IIf(String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "IsSavedTransaction")).Text)), False, True)
            lbIsSplitAccount = IIf((lsAccountID & "" = "-split-"), True, False)
            lbIsPayeeSelected = IIf(String.IsNullOrEmpty(lsPayeeID) = True, False, True)
            ' The outflow flag is set when a previously stored decrease has now been cleared.
            lbIdOutFlow = IIf(CType(selectedRow.FindControl("hdnOldDecreasePayment"), HiddenField).Value & "" <> "" And lsAmountOut = "", True, False)


            Dim lsRefrence As String
            lsRefrence = CType(selectedRow.FindControl("txtRefernce"), TextBox).Text.Trim

            ' For debit accounts the decrease and increase are passed to gf_GetTransactionType in
            ' the reverse order from other accounts.
            If ViewState("fIsDebitAccount") IsNot Nothing AndAlso ViewState("fIsDebitAccount") = True Then
                If IsTransTypeParamsChanged(selectedRow) = True Then

                    liType = gf_GetTransactionType(lsBaseAccountID, lsAccountID, lsOldType, lsAmountOut, lsAmountIn, lbIsSaved, lbIsSplitAccount, lbIsPayeeSelected, lbIdOutFlow, "")
                    lbIsInvalidTransfers = True
                End If

            Else
                If IsTransTypeParamsChanged(selectedRow) = True Then
                    liType = gf_GetTransactionType(lsBaseAccountID, lsAccountID, lsOldType, lsAmountIn, lsAmountOut, lbIsSaved, lbIsSplitAccount, lbIsPayeeSelected, lbIdOutFlow, "")
                    lbIsInvalidTransfers = True
                End If

            End If

            ' liType stays -1 when nothing changed, which leaves the existing Type cell text as it
            ' is.
            If liType <> -1 Then
                selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text = liType
            End If
            If (lbIsInvalidTransfers) = True Then
                fIsInvalidTransferAccounts = liType
            End If

            If Not String.IsNullOrEmpty(lsAmountIn) Then
                selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text = lsAmountIn
            Else
                selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text = lsAmountOut
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Compares the entered amount with the previous split total from GetPreviousGridAmount. With
    ''' more than one split line and a mismatch, the row's account becomes -split-, and on the
    ''' increase path the text box is reset to the split total. Example: splits totalling 150 with
    ''' an increase typed as 100 give txtIncrease 150 and account -split-.
    ''' </summary>
    Private Sub AdjustAmountForType(ByVal selectedRow)
        'get the split account grid if exist
        'get the Previous amount of split account and check with current balance of later editing
        Dim lsplitGrid As DataGrid = Nothing
        lsplitGrid = selectedRow.FindControl("gridSplitAccount")
        Dim lPreviousTotal As Decimal = GetPreviousGridAmount(lsplitGrid)
        Dim lMove As Decimal = 0.0
        ' The increase path runs only when the increase is filled and the decrease is empty; every
        ' other combination, including both filled, goes to the decrease path.
        If Not String.IsNullOrEmpty(CType(selectedRow.FindControl("txtIncrease"), TextBox).Text) AndAlso String.IsNullOrEmpty(CType(selectedRow.FindControl("txtDecrease"), TextBox).Text) Then
            lMove = gf_ConvertUSNumToGlobalDecimal(CType(selectedRow.FindControl("txtIncrease"), TextBox).Text.Trim)
            If lsplitGrid.Items.Count > 1 Then
                If (lPreviousTotal <> lMove) Then 'if out flow transaction exist
                    CType(selectedRow.FindControl("txtIncrease"), TextBox).Text = lPreviousTotal
                    CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value = "-split-"
                End If
            End If
        Else

            lMove = gf_ConvertUSNumToGlobalDecimal(CType(selectedRow.FindControl("txtDecrease"), TextBox).Text.Trim)
            If lsplitGrid.Items.Count > 1 Then
                If (lPreviousTotal <> lMove) Then 'if out flow transaction exist
                    CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value = "-split-"
                End If
            End If

        End If
    End Sub

End Class
