' Loads the uncleared credit and debit transaction details for the account being reconciled into
' two GridViews, keeps a running total of the cleared rows in each grid, and checks dates before a
' reconciliation completes. Both fill methods build an OLE DB query and fill a named table in the
' DataSet cached in Session("dsAP"). They also store their adapter in Session so later postbacks
' can reuse the same objects. Row checkbox handlers adjust a total label and stamp the row's
' ReconID and audit cells, then call fp_RecalcSummary and fp_AcceptGridData; header checkboxes
' send each changed row through those same handlers. fp_SetToolBar switches between the account
' panel and the marking panel, and fp_Reconcile either opens the discrepancy confirmation panel or
' goes straight to fp_InitReconiliation.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Web.UI
Imports System.Web.HttpContext

Partial Public Class AccountReconciliation
    Inherits BasePage


#Region " Control Functions "
    ''' <summary>
    ''' Selects details whose CreditAccountID matches the hidden account field and that either have
    ''' no ReconID or have an IsCleared value other than 1 and -1. Clear is projected as 0 when
    ''' IsCleared is null or 0 and as -1 otherwise, so the later Compute on "Clear &lt;&gt; 0" sums
    ''' only rows already marked.
    ''' </summary>
    Private Sub fp_FillCreditGrid(Optional ByVal sortExpression As String = "")
        Dim cb As OleDbCommandBuilder
        Dim lscommand As String
        Dim loDataView As DataView
        Dim loDebitAmount As Double
        Try

            ' The UCase comparison makes the provider check case-insensitive. The SQL branch uses
            ' CASE and returns IsIndeterminate as an empty string, while the other branch uses IIF
            ' and yields True only when IsCleared is 2.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lscommand = "SELECT CASE WHEN IsCleared IS NULL OR IsCleared=0 THEN 0 ELSE -1 END AS [Clear], ReconID,IsCleared,'' AS [IsIndeterminate],"
            Else
                lscommand = "SELECT IIF (IsCleared IS NULL OR IsCleared=0, 0 , -1) AS [Clear], ReconID,IIF(IsCleared=2,True,False) AS [IsIndeterminate],"
            End If

            lscommand &= "APTransDetailID,TransactionDate AS [Date],Ref ,PayeeID AS [Payee],(SELECT TransactionType FROM APTransactionTable WHERE APTransactionID=APDETAILS.APTransactionID) AS [Type],CreditAmount AS [Amount],LastUpdated,LastUpdatedBy FROM APTransactionDetails APDETAILS "
            ' Single quotes in the account ID are doubled so the value stays inside the string
            ' literal. The text ends in ORDER BY, so one of the branches below must append a sort
            ' field.
            lscommand &= "WHERE CreditAccountID='" & Replace(hdnReconciliationAccountID.Value, "'", "''") & "' AND (ReconID IS NULL OR (IsCleared <> 1 AND IsCleared <> -1)) ORDER BY "

            If sortExpression = "" Then
                lscommand &= " CreatedOn, TransactionDate;"
            Else
                ' ff_GetSortField returns the column together with ASC or DESC and the closing
                ' semicolon, so nothing else has to be appended here.
                lscommand += ff_GetSortField(sortExpression, True)
            End If

            daCreditRenconcile = New OleDbDataAdapter(lscommand, CType(Context.Session("cnGlobal"), OleDbConnection))
            ' The builder generates insert, update and delete commands from this select.
            ' OverwriteChanges makes those commands match rows on the key alone, so an update
            ' overwrites the stored row instead of failing a concurrency check.
            cb = New OleDbCommandBuilder(daCreditRenconcile)
            cb.ConflictOption = ConflictOption.OverwriteChanges

            If Session("dsAP") Is Nothing Then
                dsAP = New DataSet
            Else
                dsAP = Session("dsAP")
            End If

            ' Dropping the old Credits table before Fill keeps the new result from merging into
            ' rows from an earlier load. The Debits table in the same cached DataSet is left as it
            ' is.
            If dsAP.Tables.Contains("Credits") Then
                dsAP.Tables.Remove("Credits")
            End If

            daCreditRenconcile.Fill(dsAP, "Credits")

            gridCredits.DataSource = dsAP.Tables("Credits")
            ' No sort expression is passed, so the table's DefaultView is bound with whatever Sort
            ' it already had.
            fp_BindGrid(dsAP.Tables("Credits"), gridCredits)
            Session("dsAP") = dsAP
            ' The adapter is kept in Session with the DataSet it filled, so a later request can
            ' use both together.
            Session("daCreditRenconcile") = daCreditRenconcile
            loDataView = New DataView
            loDebitAmount = 0.0


            loDataView = dsAP.Tables("Credits").DefaultView
            ' Compute returns DBNull when no row has Clear <> 0, and assigning DBNull to the
            ' Double throws. The empty Catch then leaves the total at 0, so the label shows zero
            ' in currency format.
            Try
                loDebitAmount = loDataView.Table.Compute("SUM(Amount)", "Clear <> 0")
            Catch ex As Exception

            End Try

            ' The "c" format uses the current culture's currency. The checkbox handlers later
            ' parse this same label back with CDbl.
            lblCreditsTotal.Text = loDebitAmount.ToString("c")

        Catch ex As Exception
            Alert.Show("Credit transactions could not be loaded.", "alert", False, "MID", "Information")

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors fp_FillCreditGrid, but matches on DebitAccountID, reads DebitAmount as Amount, and
    ''' fills the "Debits" table of the same cached DataSet.
    ''' </summary>
    Private Sub fp_FillDebitGrid(Optional ByVal sortExpression As String = "")
        Dim cb As OleDbCommandBuilder
        Dim lscommand As String
        Dim loDataView As DataView
        Dim loDebitAmount As Double
        Try

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lscommand = "SELECT CASE WHEN IsCleared IS NULL OR IsCleared=0 THEN 0 ELSE -1 END AS [Clear], ReconID,IsCleared,'' AS [IsIndeterminate],"
            Else
                lscommand = "SELECT IIF (IsCleared IS NULL OR IsCleared=0, 0 , -1) AS [Clear],ReconID,IIF(IsCleared=2,True,False) AS [IsIndeterminate],"
            End If

            lscommand &= "APTransDetailID,TransactionDate AS [Date],Ref ,PayeeID AS [Payee],(SELECT TransactionType FROM APTransactionTable WHERE  APTransactionID=APDETAILS.APTransactionID) AS [Type],DebitAmount AS [Amount],LastUpdated,LastUpdatedBy FROM APTransactionDetails APDETAILS "
            lscommand &= "WHERE DebitAccountID='" & Replace(hdnReconciliationAccountID.Value, "'", "''") & "' AND (ReconID IS NULL OR (IsCleared <> 1 AND IsCleared <> -1)) ORDER BY "

            If sortExpression = "" Then
                lscommand &= " CreatedOn, TransactionDate;"
            Else
                lscommand += ff_GetSortField(sortExpression, False)
            End If

            daDebitRenconcile = New OleDbDataAdapter(lscommand, CType(Context.Session("cnGlobal"), OleDbConnection))
            cb = New OleDbCommandBuilder(daDebitRenconcile)
            cb.ConflictOption = ConflictOption.OverwriteChanges

            If Session("dsAP") Is Nothing Then
                dsAP = New DataSet
            Else
                dsAP = Session("dsAP")
            End If

            If dsAP.Tables.Contains("Debits") Then
                dsAP.Tables.Remove("Debits")
            End If

            daDebitRenconcile.Fill(dsAP, "Debits")

            gridDebits.DataSource = dsAP.Tables("Debits")
            fp_BindGrid(dsAP.Tables("Debits"), gridDebits)
            Session("dsAP") = dsAP
            Session("daDebitRenconcile") = daDebitRenconcile
            loDataView = New DataView
            loDataView = dsAP.Tables("Debits").DefaultView
            Try
                loDebitAmount = loDataView.Table.Compute("SUM(Amount)", "Clear <> 0")
            Catch ex As Exception

            End Try

            lblDebitsTotal.Text = loDebitAmount.ToString("c")

        Catch ex As Exception
            Alert.Show("Debit transactions could not be loaded.", "alert", False, "MID", "Information")

        End Try
    End Sub
    ''' <summary>
    ''' Credits are loaded first and store dsAP in Session, so the debit fill then reuses that
    ''' DataSet. Each fill catches its own errors, so a failed credit load still lets the debits
    ''' load.
    ''' </summary>
    Private Sub fp_FillGrids()

        Try
            fp_FillCreditGrid()
            fp_FillDebitGrid()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps a grid column name to a table column. Amount depends on the grid because it is an alias
    ''' of CreditAmount or DebitAmount. For example, "Payee" with fp_toggle True gives "PayeeID
    ''' ASC;". An unlisted name such as "Ref" is bracketed, with any ] doubled, giving "[Ref] ASC;".
    ''' </summary>
    Private Function ff_GetSortField(ByVal sortExp As String, Optional ByVal IsCreditGrid As Boolean = True)
        Dim lsSortOrder As String = "", lsFieldToShort As String = ""

        Select Case sortExp
            Case "Date"
                lsFieldToShort = "TransactionDate"
            Case "Payee"
                lsFieldToShort = "PayeeID"
            Case "Amount"
                If IsCreditGrid Then
                    lsFieldToShort = "CreditAmount"
                Else
                    lsFieldToShort = "DebitAmount"
                End If
            Case Else
                lsFieldToShort = "[" & Replace(sortExp, "]", "]]") & "]"

        End Select

        ' fp_toggle sets the direction here, and fp_BindGrid reads the same flag for its in-memory
        ' sort.
        If fp_toggle Then
            lsSortOrder = " ASC;"
        Else
            lsSortOrder = " DESC;"
        End If

        Return lsFieldToShort + lsSortOrder

    End Function
#End Region

    ''' <summary>
    ''' Passing True shows the account panel with Next and Undo Last. Passing False shows the
    ''' marking panel and the summary with Reconcile, Refresh and Back. The panels are switched by
    ''' CSS display, so both stay rendered in the page.
    ''' </summary>
    Private Sub fp_SetToolBar(ByVal pMainPanel As Boolean)
        If pMainPanel Then
            lnkReconcile.Visible = False
            lnkRefresh.Visible = False
            lnkBack.Visible = False
            lnkNext.Visible = True
            lnkUndoLast.Visible = True
            pnlSpecifyAccounts.Style.Add("display", "block")
            pnlMarkTransactions.Style.Add("display", "none")
            divSummary.Style.Add("display", "none")
        Else
            lnkReconcile.Visible = True
            lnkRefresh.Visible = True
            lnkBack.Visible = True
            lnkNext.Visible = False
            lnkUndoLast.Visible = False
            pnlMarkTransactions.Style.Add("display", "block")
            divSummary.Style.Add("display", "block")
            pnlSpecifyAccounts.Style.Add("display", "none")
        End If
    End Sub

    ''' <summary>
    ''' Passing False disables the bottom panel and both grids and shows the confirmation panel, so
    ''' only the confirmation buttons can be used. Passing True reverses this.
    ''' </summary>
    Private Sub HideConfirmationPanel(ByVal EnableDisable As Boolean)
        pnlBottom.Enabled = EnableDisable
        gridDebits.Enabled = EnableDisable
        gridCredits.Enabled = EnableDisable

        If EnableDisable Then
            conformationPanel.Visible = False
        Else
            conformationPanel.Visible = True
        End If
    End Sub

    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim ldvData As DataView, lsDefaultSortField As String = ""
        ldvData = Nothing
        ldvData = pDt.DefaultView
        ' A sort set here stays on the table's DefaultView, and later binds that pass no
        ' expression keep using it.
        If pSortExpression <> "" Then
            If fp_toggle = True Then
                ldvData.Sort = pSortExpression + " ASC"
            Else
                ldvData.Sort = pSortExpression + " DESC"
            End If

        End If

        pGrid.DataSource = Nothing
        pGrid.DataSource = ldvData
        pGrid.DataBind()
    End Sub

#Region "Event Procedures"
    Private Sub lnkBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkBack.Click
        fp_SetToolBar(True)
    End Sub

    Private Sub lnkNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNext.Click

        ViewState.Item("SameDateMsgShown") = False
        fp_Next()

    End Sub

    Private Sub gridCredits_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridCredits.PageIndexChanging
        ' fp_AcceptGridData runs before the page index changes, while Rows still holds the page
        ' the user edited. The rebind then shows the new page from the cached table.
        fp_AcceptGridData()
        gridCredits.PageIndex = e.NewPageIndex
        fp_BindGrid(dsAP.Tables("Credits"), gridCredits)
    End Sub

    Private Sub gridCredits_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridCredits.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow
                ' The Type cell holds the numeric TransactionType from the subquery and is
                ' replaced with the matching mdlAP.TransactionType member name. Non-numeric text
                ' makes CInt throw.
                e.Row.Cells(gp_GetCellIndex(gridCredits, "Type")).Text = System.Enum.GetName(GetType(mdlAP.TransactionType), CInt(e.Row.Cells(gp_GetCellIndex(gridCredits, "Type")).Text))
        End Select

    End Sub

    ''' <summary>
    ''' sender is the row's checkbox, not the grid, and the header handler also calls this directly
    ''' with e as Nothing. The checkbox's NamingContainer is the GridViewRow that holds it.
    ''' </summary>
    Public Sub gridCredits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCredits.SelectedIndexChanged
        Dim grdRow As GridViewRow
        Try
            grdRow = CType(CType(sender, CheckBox).NamingContainer, GridViewRow)

            If CType(sender, CheckBox).Checked = True Then

                ' The label is parsed back with CDbl, which accepts the culture's currency text.
                ' For example, "$10.00" plus an amount of 5.5 is shown as "$15.50".
                lblCreditsTotal.Text = (CDbl(lblCreditsTotal.Text) + CDbl(grdRow.Cells(gp_GetCellIndex(gridCredits, "Amount")).Text)).ToString("c")
                grdRow.Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text = fReconID.ToString()

            Else
                ' If the label is exactly zero written with gs_DecimalSeperator, the handler
                ' returns before any change is made. The total, ReconID, audit cells and summary
                ' are all left as they were.
                If lblCreditsTotal.Text = "0" + gs_DecimalSeperator + "00" Then
                    Return
                End If
                lblCreditsTotal.Text = (CDbl(lblCreditsTotal.Text) - CDbl(grdRow.Cells(gp_GetCellIndex(gridCredits, "Amount")).Text)).ToString("c")
                ' DBNull.Value.ToString() is an empty string, which blanks the ReconID cell.
                grdRow.Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text = System.DBNull.Value.ToString()
            End If

            ' The current local time is converted to UTC for LastUpdated. The user ID is wrapped
            ' in single quotes for LastUpdatedBy.
            grdRow.Cells(gp_GetCellIndex(gridCredits, "LastUpdated")).Text = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            grdRow.Cells(gp_GetCellIndex(gridCredits, "LastUpdatedBy")).Text = "'" & Session("gs_UserID") & "'"
            fp_RecalcSummary()


            ' The summary is recalculated from the new totals before the grid edits are accepted.
            fp_AcceptGridData()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub chkSelectHeaderDebits_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' GridView.Rows holds only the current page, so header ticks affect visible rows only.
        ' Each row whose state changes goes through the row handler, which updates the total once per row.
        If gridDebits.Rows.Count > 0 Then
            For Each grdRow As Object In gridDebits.Rows
                If CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked <> CType(sender, CheckBox).Checked Then
                If CType(sender, CheckBox).Checked = True Then
                    CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked = True
                Else
                    CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked = False
                End If
                gridDebits_SelectedIndexChanged(CType(grdRow.Findcontrol("chkSelected"), CheckBox), Nothing)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as the debit header handler: it applies only to rows on the current page,
    ''' and it routes only rows whose state changes through the credit row handler.
    ''' </summary>
    Public Sub chkSelectHeaderCredits_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If gridCredits.Rows.Count > 0 Then
            For Each grdRow As Object In gridCredits.Rows
                If CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked <> CType(sender, CheckBox).Checked Then
                If CType(sender, CheckBox).Checked = True Then
                    CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked = True
                Else
                    CType(grdRow.Findcontrol("chkSelected"), CheckBox).Checked = False
                End If
                gridCredits_SelectedIndexChanged(CType(grdRow.Findcontrol("chkSelected"), CheckBox), Nothing)
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Works the same way as the credit paging handler: edits are accepted before the page moves,
    ''' then the grid is rebound from the cached Debits table.
    ''' </summary>
    Private Sub gridDebits_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridDebits.PageIndexChanging
        fp_AcceptGridData()
        gridDebits.PageIndex = e.NewPageIndex
        fp_BindGrid(dsAP.Tables("Debits"), gridDebits)
    End Sub

    Private Sub gridDebits_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridDebits.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow
                e.Row.Cells(gp_GetCellIndex(gridDebits, "Type")).Text = System.Enum.GetName(GetType(mdlAP.TransactionType), CInt(e.Row.Cells(gp_GetCellIndex(gridDebits, "Type")).Text))

        End Select


    End Sub

    ''' <summary>
    ''' The debit counterpart of gridCredits_SelectedIndexChanged. It uses the same zero-label early
    ''' return, the same ReconID stamping and the same audit cells, all against gridDebits and
    ''' lblDebitsTotal.
    ''' </summary>
    Public Sub gridDebits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridDebits.SelectedIndexChanged
        Dim grdRow As GridViewRow
        Try

            grdRow = CType(CType(sender, CheckBox).NamingContainer, GridViewRow)
            If CType(sender, CheckBox).Checked = True Then

                lblDebitsTotal.Text = (CDbl(lblDebitsTotal.Text) + CDbl(grdRow.Cells(gp_GetCellIndex(gridDebits, "Amount")).Text)).ToString("c")
                grdRow.Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text = fReconID.ToString()

            Else
                If lblDebitsTotal.Text = "0" + gs_DecimalSeperator + "00" Then
                    Return
                End If
                lblDebitsTotal.Text = (CDbl(lblDebitsTotal.Text) - CDbl(grdRow.Cells(gp_GetCellIndex(gridDebits, "Amount")).Text)).ToString("c")
                grdRow.Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text = System.DBNull.Value.ToString()

            End If

            grdRow.Cells(gp_GetCellIndex(gridDebits, "LastUpdated")).Text = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            grdRow.Cells(gp_GetCellIndex(gridDebits, "LastUpdatedBy")).Text = "'" & Session("gs_UserID") & "'"
            fp_RecalcSummary()

            fp_AcceptGridData()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Reconcile"
    ''' <summary>
    ''' Each date is checked only when its text parses as a date, so an unparseable date passes
    ''' without a message. The test uses &lt;=, so a date equal to the closing date in Session is
    ''' rejected as well.
    ''' </summary>
    Private Sub fp_Reconcile()

        Try

            Dim messageStr As String
            If IsDate(txtStatementDate.Text) Then
                If Date.Parse(txtStatementDate.Text) <= Date.Parse(Session("gs_ClosingDate").ToString()) Then
                    Alert.Show("Statement date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
            End If

            ' Each charge date is checked only when its amount is nonzero. An empty or non-numeric
            ' amount makes CDbl throw, and the outer Catch ends the method with a message.
            If CDbl(txtInterestEarned.Text) <> 0 Then
                If IsDate(txtInterestEarnedDate.Text) Then
                    If Date.Parse(txtInterestEarnedDate.Text) <= Date.Parse(Session("gs_ClosingDate").ToString()) Then
                        Alert.Show("Intrested Earned date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                        Exit Sub
                    End If
                End If
            End If

            If CDbl(txtFinanceCharge.Text) <> 0 Then
                If IsDate(txtFinanceChargeDate.Text) Then
                    If Date.Parse(txtFinanceChargeDate.Text) <= Date.Parse(Session("gs_ClosingDate").ToString()) Then
                        Alert.Show("Finance Charge date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                        Exit Sub
                    End If
                End If
            End If

            If CDbl(txtServiceCharge.Text) <> 0 Then
                If IsDate(txtServiceChargeDate.Text) Then
                    If Date.Parse(txtServiceChargeDate.Text) <= Date.Parse(Session("gs_ClosingDate").ToString()) Then
                        Alert.Show("Service Charge date cannot be set to a date older than the closing date.", "alert", False, "MID", "Information")
                        Exit Sub
                    End If
                End If
            End If

            ' A nonzero difference relabels the three confirmation buttons and opens the panel
            ' instead of finishing, so the user chooses what to do. A zero difference goes
            ' straight to fp_InitReconiliation.
            If CDbl(lblDifference.Text) <> CDbl("0") Then
                messageStr = "There is a discrepancy of " & CDbl(lblDifference.Text).ToString("c") & " between your statement and the transactions that you have cleared."

                messageStr += "-Choose Return to correct this discrepancy."
                messageStr += "-Choose Save Draft to complete reconciliation later. " + TimeLockRegLic.gs_ProdName + " will save your changes."
                messageStr += "-Choose Auto Adjust to force " + TimeLockRegLic.gs_ProdName + " to enter a journal entry for the difference."
                lblconformationTextVal.InnerText = messageStr
                btnYes.Text = "Return"
                btnNo.Text = "Save Draft"
                btnCancel.Text = "Auto Adjust"


                ' The status is also written to Session because page fields are rebuilt on every
                ' request, while the confirmation buttons are handled on a later postback.
                fsReconciliationStatus = "INIT"
                Session("fsReconciliationStatus") = fsReconciliationStatus
                HideConfirmationPanel(False)

            Else
                fp_InitReconiliation(False, False)

            End If

        Catch ex As Exception
            ' Also catches a failed CDbl on lblDifference and a failed Date.Parse of the closing
            ' date from Session.
            Alert.Show("Reconciliation could not be completed. Check that the amounts entered are numbers.", "alert", False, "MID", "Information")

        End Try
    End Sub
#End Region

End Class
