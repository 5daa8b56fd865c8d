' Part of the Budget page that switches the screen between the grid view and the edit panel, opens
' the file-attachment window and locks the page down when it is reached from a project as a main
' budget. HideControls flips CSS display and position on the grids and panels. lnkNewClose_Click
' clears Session("BudgetMode"), cancels, restores the grid view and, for a main project budget,
' reloads details and then calls fp_disableDDsforMain. That method runs DisableCntrlsForMain
' before hiding per-row buttons. Session("BudgetMode") is the shared state that picks help topics
' and the toolbar link to show.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Resources
Imports System.Web.UI.WebControls

Imports WebSuite.WebControls

#End Region

Partial Public Class Budget
    Inherits BasePage

    Protected WithEvents pnlBottom As Panel
    Protected WithEvents lnkHelp As LinkButton
    Protected WithEvents lnkClose As LinkButton

    ''' <summary>
    ''' Only one of these two links is visible at a time; fp_disableDDsforMain chooses which from
    ''' its FromService flag.
    ''' </summary>
    Protected WithEvents lnkAddActivityCumulative As LinkButton
    Protected WithEvents lnkAddExpenseCumulative As LinkButton

    Protected WithEvents pnlMain As Panel

#Region "Page processing"


    ''' <summary>
    ''' Opens the attachment page in a popup for the selected budget, using window options taken
    ''' from Session("FileLinkingWindowsOpenParams").
    ''' </summary>
    Protected Sub lnkAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachFiles.Click
        Dim strID As String
        Dim strOpenLink As String

        ' With nothing selected there is no ID to attach files to, so no script is emitted.
        If ddBudgetId.SelectedIndex = -1 Then Exit Sub
        strID = ddBudgetId.SelectedItem.Value
        ' The ID is escaped before it goes into the query string, so characters such as & or '
        ' cannot break the URL or the script.
        strOpenLink = "<script language=Javascript>" & _
                    " var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & Uri.EscapeDataString(strID)
        strOpenLink = strOpenLink & "&Type=" & CStr(13) & "'"
        ' An empty value registers no script, so no window opens. The "MyWin" key means the block
        ' is registered at most once per response.
        If strID <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(Budget), "MyWin", strOpenLink & ",'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>")
        End If
    End Sub

    ''' <summary>
    ''' Unknown modes match no Case and leave the layout as it is. The mode text is trimmed and
    ''' upper-cased on both sides, so "hide grid" with any casing or spacing still matches.
    ''' </summary>
    Public Sub HideControls(Optional ByVal pMode As String = "Hide Grid", Optional ByVal pAction As String = "Edit")

        Select Case pMode.Trim.ToUpper()
            Case "Hide Edit Panel".Trim.ToUpper()
                ' Grid mode: both grids and their header panel are shown, the edit panel and its
                ' toolbar are hidden, and the budget selector is usable again.
                gridService.Style.Add("display", "block")
                gridService.Style.Add("top", "364px")
                GridExpense.Style.Add("display", "block")
                GridExpense.Style.Add("top", "364px")
                Panel1.Style.Add("display", "block")
                Panel1.Style.Add("top", "345px")
                pnlEditPanel.Style.Add("display", "none")
                pnlEditPanel.Style.Add("top", "300px")
                pnlToolBarNewEdit.Style.Add("display", "none")
                pnlBottom.Style.Add("display", "block")
                chkApprove.Visible = False
                chkShowVendors.Visible = False
                chkGetRatesFromActivity.Visible = False
                ddBudgetId.Enabled = True
                pnlMain.Style.Add("display", "block")
                pnlMain.Style.Add("top", "0px")
                lnkClose.Visible = False
                lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/budget.htm','false');return false;")
                lnkAddNewItem.Visible = True
            ' Edit mode is the reverse of the branch above, with the main panel moved down to 45px
            ' to make room for the edit toolbar.
            Case "Hide Grid".Trim.ToUpper()
                'HELP topic link appended with the page name
                If Session("BudgetMode") = "New Expense" Or Session("BudgetMode") = "Edit Expense" Then
                    lnkHelpPnlEdit.Attributes.Add("onclick", "javascript: DisplayHelp('/budget_expense.htm','false');return false;")
                ElseIf Session("BudgetMode") = "New Activity" Or Session("BudgetMode") = "Edit Activity" Then
                    lnkHelpPnlEdit.Attributes.Add("onclick", "javascript: DisplayHelp('/budget_service.htm','false');return false;")
                End If

                gridService.Style.Add("display", "none")
                gridService.Style.Add("top", "364px")
                GridExpense.Style.Add("display", "none")
                GridExpense.Style.Add("top", "364px")
                Panel1.Style.Add("display", "none")
                Panel1.Style.Add("top", "345px")
                pnlMain.Style.Add("display", "block")
                pnlMain.Style.Add("top", "45px")
                pnlEditPanel.Style.Add("display", "block")
                pnlEditPanel.Style.Add("top", "300px;")
                pnlBottom.Style.Add("display", "none")
                pnlToolBarNewEdit.Style.Add("display", "block")
                pnlToolBarNewEdit.Style.Add("top", "0px;")
                chkApprove.Visible = True
                chkShowVendors.Visible = True
                chkGetRatesFromActivity.Visible = True
                ' The budget selector stays locked while the edit panel is showing and is
                ' re-enabled only by the other mode.
                ddBudgetId.Enabled = False
                lnkAddNewItem.Visible = False

        End Select
        ' Runs after either branch, and also for unmatched modes.
        pnlTotalSummary.Enabled = True

    End Sub

    Protected Sub lnkNewClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNewClose.Click
        'Called from Budget service and Expense page , when new button is clicked and user wants to cancel.
        Session("BudgetMode") = "" 'user needs to click on Edit or boad lists button.

        ' lnkCancel_Click is called with Nothing for sender and e, so it must not read them.
        lnkCancel_Click(Nothing, Nothing)
        HideControls("Hide Edit Panel", "Edit")
        ' Each query value is checked for Nothing before it is compared, so a missing parameter
        ' skips the block instead of failing.
        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then
            If Not Request.QueryString("pType") Is Nothing AndAlso Request.QueryString("pType") = "Main" Then
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", "")
                ' The flag depends on Session("BudgetMode") as it stands after the calls above.
                If Session("BudgetMode") = "New Activity" Then
                    fp_disableDDsforMain(True)
                Else
                    fp_disableDDsforMain(False)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' These edit-panel links pass Nothing arguments to the matching main-toolbar handlers, so both
    ''' sets of links behave the same way.
    ''' </summary>
    Protected Sub lnkAddNewActPnlEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAddNewActPnlEdit.Click
        lnkAddNewAct_Click(Nothing, Nothing)
    End Sub
    Protected Sub lnkAddNewExpPnlEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAddNewExpPnlEdit.Click
        lnkAddNewExp_Click(Nothing, Nothing)
    End Sub
    Protected Sub lnkPrintPnlEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintPnlEdit.Click
        lnkPrintBud_Click(Nothing, Nothing)
    End Sub

#End Region


    ''' <summary>
    ''' Each column is found by its bound field name rather than by a fixed index, so reordering
    ''' grid columns does not change which ones are shown.
    ''' </summary>
    Private Sub fp_VisibleColumns()

        gridService.Columns(GetDataGridBoundColumnIndexByName(gridService, "ActualHours")).Visible = True
        gridService.Columns(GetDataGridBoundColumnIndexByName(gridService, "CostAmount")).Visible = True
        gridService.Columns(GetDataGridBoundColumnIndexByName(gridService, "ChargeAmount")).Visible = True


        GridExpense.Columns(GetDataGridBoundColumnIndexByName(GridExpense, "ELCostAmount")).Visible = True
        GridExpense.Columns(GetDataGridBoundColumnIndexByName(GridExpense, "ELChargeAmount")).Visible = True
        GridExpense.Columns(GetDataGridBoundColumnIndexByName(GridExpense, "ActualUnits")).Visible = True

    End Sub
    Protected Sub txtCreatedby_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCreatedby.TextChanged
        ddStatus.Focus()
    End Sub
    'Sub to disable , services and expense page according to fromService value.
    Public Sub fp_disableDDsforMain(Optional ByVal FromService As Boolean = True)

        ' The empty Catch swallows any failure, such as a control missing in a row. Whatever steps
        ' ran before the failure stay applied, and the rest are skipped without notice.
        Try
            DisableCntrlsForMain()

            If FromService = True Then
                lnkAddActivityCumulative.Visible = True
                lnkAddExpenseCumulative.Visible = False
            Else
                lnkAddActivityCumulative.Visible = False
                lnkAddExpenseCumulative.Visible = True
            End If
            ' The ProjectID column is made visible because the row checks below read the phase
            ' text from it.
            gridService.Columns(GetDataGridBoundColumnIndexByName(gridService, "ProjectID")).Visible = True
            GridExpense.Columns(GetDataGridBoundColumnIndexByName(GridExpense, "ProjectID")).Visible = True

            ' Only data rows are touched. Header, footer and pager rows do not hold the delete and
            ' edit links.
            For Row As Integer = 0 To gridService.Items.Count - 1
                If gridService.Items(Row).ItemType = ListItemType.Item _
                Or gridService.Items(Row).ItemType = ListItemType.EditItem _
                Or gridService.Items(Row).ItemType = ListItemType.AlternatingItem Then
                    ' Every data row loses its delete link. Only rows whose ProjectID cell reads
                    ' "Multiple Phases" also lose their edit link.
                    CType(gridService.Items(Row).FindControl("imgDeleteButtonSrvc"), LinkButton).Enabled = False
                    CType(gridService.Items(Row).FindControl("imgDeleteButtonSrvc"), LinkButton).Visible = False
                    If gridService.Items(Row).Cells(GetDataGridBoundColumnIndexByName(gridService, "ProjectID")).Text = "Multiple Phases" Then
                        CType(gridService.Items(Row).FindControl("imgEditSrvc"), LinkButton).Visible = False
                    End If
                End If
            Next

            ' Same rules as the service loop above, applied to the expense grid with its own
            ' control IDs.
            For Row As Integer = 0 To GridExpense.Items.Count - 1
                If GridExpense.Items(Row).ItemType = ListItemType.Item _
                Or GridExpense.Items(Row).ItemType = ListItemType.EditItem _
                Or GridExpense.Items(Row).ItemType = ListItemType.AlternatingItem Then
                    CType(GridExpense.Items(Row).FindControl("imgDeleteButtonExpense"), LinkButton).Enabled = False
                    CType(GridExpense.Items(Row).FindControl("imgDeleteButtonExpense"), LinkButton).Visible = False
                    If GridExpense.Items(Row).Cells(GetDataGridBoundColumnIndexByName(GridExpense, "ProjectID")).Text = "Multiple Phases" Then
                        CType(GridExpense.Items(Row).FindControl("imgEditExpense"), LinkButton).Visible = False
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears and disables the budget header fields, so the page shows no single budget while
    ''' main-project data is loaded. txtMiscAmt is disabled but keeps its text.
    ''' </summary>
    Public Sub DisableCntrlsForMain()

        lnkbtnshowEst.Visible = False
        ddBudgetId.ClearSelection()
        ddBudgetId.Enabled = False
        ddStatus.ClearSelection()
        ddStatus.Enabled = False
        ddSFS.ClearSelection()
        ddSFS.Enabled = False
        ddEFS.ClearSelection()
        ddEFS.Enabled = False
        txtCreatedby.Text = ""
        txtCreatedby.Enabled = False
        txtBudgetDesc.Text = ""
        txtBudgetDesc.Enabled = False
        txtMiscAmt.Enabled = False
        ChkApprovedOnly.Enabled = False
        toolbar.Visible = False
        chkApprove.Enabled = False
        chkGetRatesFromActivity.Enabled = False
        ' Removing the onclick attribute leaves the employee list without its client-side click
        ' behaviour.
        lstEmp.Attributes.Remove("onclick")
    End Sub

End Class
