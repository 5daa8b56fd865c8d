Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Budget
    Inherits BasePage

#Region "Global Declarations"

    Protected WithEvents toolbar As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkNew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCreateEst As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Hidden field holding the active tab name; btnExpense_Click writes "btnExpense" into it, and
    ''' the service handler in this file does not change it.
    ''' </summary>
    Protected WithEvents hdnCurrentTab As Global.System.Web.UI.WebControls.HiddenField

#End Region


    'To delete Activity ListItem.

    Private Sub fp_DeleteActivityExpense()
        ' Holds the key text from the first cell of the selected grid row; it is cleared in the
        ' Finally block.
        Dim pick As String
        Try
            Dim intQryResult As Integer
            ' The session mode decides which grid's selected row is deleted: "Edit Expense" uses
            ' GridExpense, "Edit Activity" uses gridService, and any other mode, including an
            ' empty one, only shows the "select a row" alert.
            If Session("BudgetMode") = "Edit Expense" Then
                ' If no row is selected, SelectedItem is Nothing, so reading Cells throws; the
                ' outer Catch logs that exception and nothing is deleted.
                If GridExpense.SelectedItem.Cells(0).Text <> "" Then
                    pick = GridExpense.SelectedItem.Cells(0).Text


                    ' The cell text is wrapped in braces inside the quotes, so a key cell of abc
                    ' becomes WHERE BEID ='{abc}'; single quotes are doubled so the text stays
                    ' inside the SQL literal.
                    fs_SQL = "DELETE FROM BudgetExpense WHERE BEID ='{" & pick.ToString.Replace("'", "''") & "}'"


                    ' The returned count of affected rows drives the history entry below; zero
                    ' means no row matched the key.
                    intQryResult = gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)

                    ' Change history is written only when a row was actually removed, with the
                    ' same key passed as both the old and the new ID.
                    If intQryResult > 0 Then
                        gp_ChangeIDHistoryAddRecord(1, "BudgetExpense", pick.ToString, pick.ToString, Session("gs_UserID").ToString())
                    End If
                    ' Event log errors are swallowed so a logging problem does not skip the grid
                    ' refresh and total recalculation that follow.
                    Try
                        WriteToEventLogFile(Session("gs_UserID").ToString(), "Budget", "Delete", Me.ddBudgetId.SelectedValue.Trim() & " " & Me.txtExp.Text.Trim() & " " & Me.ddXGID.SelectedValue.Trim())
                    Catch ex As Exception
                    End Try


                    ' Returning to the first page and clearing the selection keeps the grid from
                    ' pointing at a page or row index the deleted row may have emptied.
                    GridExpense.CurrentPageIndex = 0
                    GridExpense.SelectedIndex = -1

                    ' Both grids are refilled before the total is rebuilt from totalLab and
                    ' totalExp, so the sum is taken after the refill.
                    fp_FillServiceGrid()
                    fp_FillExpenseGrid()
                    Dim total As Double = 0
                    ' CDbl throws on an empty or non-numeric misc amount; the Catch then logs it,
                    ' and the grids stay refilled while txtTotal keeps its old text. Example:
                    ' labour 100, misc 5 and expenses 20 give 125, formatted to the session's
                    ' decimal places.
                    Dim dMiscAmt As Double = CDbl(txtMiscAmt.Text)
                    total = totalLab + dMiscAmt + totalExp

                    txtTotal.Text = FormatCurrency(total, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
                    HideShowCombos()
                End If
            ElseIf Session("BudgetMode") = "Edit Activity" Then
                ' Activity branch mirroring the expense branch, using gridService, the
                ' BudgetActivity table and the BAID key.
                If gridService.SelectedItem.Cells(0).Text <> "" Then
                    pick = gridService.SelectedItem.Cells(0).Text

                    fs_SQL = "DELETE FROM BudgetActivity WHERE BAID  ='{" & pick.ToString.Replace("'", "''") & "}'"


                    intQryResult = gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)

                    If intQryResult > 0 Then
                        gp_ChangeIDHistoryAddRecord(1, "BudgetActivity", pick.ToString, pick.ToString, Session("gs_UserID").ToString())
                    End If
                    Try
                        WriteToEventLogFile(Session("gs_UserID").ToString(), "Budget", "Delete", Me.ddBudgetId.SelectedValue.Trim() & " " & Me.txtact.Text.Trim() & " " & Me.ddAGID.SelectedValue.Trim())
                    Catch ex As Exception

                    End Try


                    ' Page and selection reset for the activity grid, for the same reason as in
                    ' the expense branch.
                    gridService.CurrentPageIndex = 0
                    gridService.SelectedIndex = -1
                    fp_FillServiceGrid()
                    fp_FillExpenseGrid()
                    Dim total As Double = 0
                    Dim dMiscAmt As Double = CDbl(txtMiscAmt.Text)
                    total = totalLab + dMiscAmt + totalExp
                    txtTotal.Text = FormatCurrency(total, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
                    HideShowCombos()
                End If
            Else
                ' The alert's title comes from the session's custom budget label, and its message
                ' asks the user to pick a row.
                Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & _
                                     "','Please select a row to delete.'); </script>")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            pick = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' SelectedIndex is -1 when the budget list is empty or nothing is chosen, and in that case no
    ''' deletion is attempted.
    ''' </summary>
    Private Sub lnkDeleteBudget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDeleteBudget.Click
        If Not ddBudgetId.SelectedIndex = -1 Then
            fp_DeleteBudget()
        End If
    End Sub

    Private Sub fp_DeleteBudget()
        ' The ID is captured before fp_FillCombos repopulates ddBudgetId, because every later
        ' statement in this method must use the deleted budget's ID.
        Dim ID As String = ddBudgetId.SelectedValue

        ' The display text is kept in ViewState because the dropdown is refilled at 123, and the
        ' file-link count at 153 still needs the deleted budget's text.
        ViewState("budgIdSelItem") = ddBudgetId.SelectedItem.Text.Trim()
        Dim fileCount As Integer

        Dim intQryResult As Integer
        Try

            ' The budget row is deleted first, then its activities and expenses, then project
            ' references are cleared. Each statement runs on its own, so if a later one throws,
            ' the Catch logs the error and earlier deletions stay.
            fs_SQL = "DELETE FROM budget WHERE BudgetID='" & ID.Replace("'", "''") & "'"

            intQryResult = gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)

            If intQryResult > 0 Then
                gp_ChangeIDHistoryAddRecord(1, "budget", ID, ID, Session("gs_UserID").ToString())
            End If
            ' Refilling the combos right after the delete removes the deleted ID from the
            ' dropdown.
            fp_FillCombos()
            Try
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Budget", "Delete", ID & " ")
            Catch ex As Exception

            End Try


            'delete all the activity details and expense detail associated with this budget.


            fs_SQL = "DELETE FROM BudgetActivity WHERE BudgetID='" & ID.Replace("'", "''") & "'"

            ' Child activity rows are deleted whatever count the parent delete returned, so
            ' orphans left by an earlier run are also removed.
            intQryResult = gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
            gridService.CurrentPageIndex = 0
            gridService.SelectedIndex = -1
            ' The service grid is rebound after its rows are removed, starting at page one with no
            ' selection.
            fp_FillServiceGrid()

            fs_SQL = "DELETE FROM BudgetExpense WHERE BudgetID='" & ID.Replace("'", "''") & "'"

            intQryResult = gf_ExecuteQuery(Session("cnGlobal"), fs_SQL)
            GridExpense.CurrentPageIndex = 0
            GridExpense.SelectedIndex = -1
            ' fp_SelectBudgetDetails runs after both grids are reset, so the form shows whichever
            ' budget the refilled dropdown now selects.
            fp_FillExpenseGrid()
            fp_SelectBudgetDetails()


            ' updating project table with null where it is same as the budget id 
            intQryResult = gf_ExecuteQuery(Session("cnGlobal"), "Update Project set BudgetID=NULL WHERE BudgetID='" & ID.Replace("'", "''") & "'")

            ' fileCount is filled by the call, using the saved display text rather than the ID.
            gf_GetLinkFilesCount(FileAttachmentEntryType.Budget, ViewState("budgIdSelItem"), fileCount)
            If fileCount > 0 Then
                ' The \n inside the text is a JavaScript escape, so the confirm box shows two
                ' lines; the answer is tied to the hid_f hidden field.
                Confirm("There are one or more files linked." & "\n" & "The links to the file(s) will be removed. ", "hid_f", Session("Budget_CustomLabel"), "Ok", "Cancel", "false")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' An empty SelectedValue means no budget is chosen. Otherwise the ID is escaped with
    ''' EscapeDataString before it is placed in the popup's query string.
    ''' </summary>
    Private Sub lnkCreateEst_Click(sender As Object, e As EventArgs) Handles lnkCreateEst.Click
        If ddBudgetId.SelectedValue <> "" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language=Javascript> var Nwnd=window.open('../Budget/ConvertBudgettoEstimate.aspx?Budgetid=" + System.Uri.EscapeDataString(ddBudgetId.SelectedValue) + "','CreateNewEstimateFromBudget','status=0,top=300,left=250,toolbar=0,height=230,scrollbars=0,resizable=0, width=400');Nwnd.focus();</script>")
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language = Javascript> BRINOMEXShowModalAlert('" & Session("Budget_CustomLabel") & _
                                     "','No budget to convert'); </script>")
        End If
    End Sub

    ''' <summary>
    ''' Toggling vendors rebuilds the employee combo, reloads the budget details, and then reopens
    ''' the entry form if a new activity or expense was in progress, so the pending add mode
    ''' survives the postback.
    ''' </summary>
    Private Sub chkShowVendors_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowVendors.CheckedChanged
        fp_FillEmpCombo()
        fp_FillEmpCombo()
        fp_SelectBudgetDetails()
        HideShowCombos()
        If Session("BudgetMode") = "New Activity" Then
            fp_AddActivity()

        ElseIf Session("BudgetMode") = "New Expense" Then
            fp_AddExpense()
        End If
    End Sub

    ''' <summary>
    ''' The report file path is built from the session reports folder.
    ''' </summary>
    Private Sub lnkPrintBud_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrintBud.Click
        '... Get the report name
        Dim lsReportName As String = Session("ReportsPath") & "\Budget" & "\" & "Budget Details.rpt"

        '... Get the report selection criteria
        Dim lsSelectionFormula As String = ""

        ' A dropdown with no selection returns an empty string rather than Nothing here, so the
        ' formula then matches BudgetID=''.
        If ddBudgetId.SelectedValue IsNot Nothing Then
            lsSelectionFormula = "({Budget.BudgetID}='" & ddBudgetId.SelectedValue.Replace("'", "''") & "')"
        End If

        '... Print the report
        gp_PrintReportWithFilters(lsReportName, lsSelectionFormula, Nothing, Nothing)
    End Sub

#Region "Expense Grid Functions"

    ''' <summary>
    ''' Two sorting paths exist: a project-to-budget "Main" view that reloads through
    ''' fp_GetBudgetDetailsForMain, and the normal path that re-runs the cached SQL from session.
    ''' </summary>
    Private Sub GridExpense_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles GridExpense.SortCommand
        Try
            Dim lsSortOrder As String

            ' In the Main view, order is toggled in ViewState. It starts as ASC and is flipped
            ' before use, so the first click sorts DESC and the second sorts ASC.
            If Request.QueryString("ProjectToBudget") IsNot Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" AndAlso Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "Main" Then
                Dim lsOrderBy As String = " ORDER BY "
                If ViewState("MainSortOrderExp") Is Nothing Then
                    ViewState("MainSortOrderExp") = "ASC"
                End If
                If ViewState("MainSortOrderExp") = "ASC" Then ViewState("MainSortOrderExp") = "DESC" Else ViewState("MainSortOrderExp") = "ASC"
                lsOrderBy += e.SortExpression.ToString & " " & ViewState("MainSortOrderExp")
                ' The expense order goes in the third argument and the service order in the
                ' second, as in gridService_SortCommand.
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", lsOrderBy)
                fp_disableDDsforMain(False)
                Exit Sub
            End If

            ' Clicking the same field again flips the stored order. A new field always starts ASC
            ' but leaves LastSortOrder untouched, so its next click flips from whatever order the
            ' previous field had stored.
            If Session("BudgGridExp_LastSortField") = e.SortExpression.ToString Then

                If Session("BudgGridExp_LastSortOrder") = "ASC" Then
                    lsSortOrder = e.SortExpression.ToString & " DESC"
                    Session("BudgGridExp_LastSortOrder") = "DESC"
                Else
                    lsSortOrder = e.SortExpression.ToString & " ASC"
                    Session("BudgGridExp_LastSortOrder") = "ASC"
                End If
            Else
                lsSortOrder = e.SortExpression.ToString & " ASC"
            End If

            Session("fs_BudgExpOrderBy") = " ORDER BY " & lsSortOrder
            ' The base query cached in session gets the new ORDER BY appended; the ORDER BY itself
            ' is also cached so later refills can reuse it.
            fs_SQL = Session("ls_BudgExpSql") & Session("fs_BudgExpOrderBy") & ";"

            'call the data grid bind procedure
            f_Dt = gf_GetDataTable(Session("cnGlobal"), fs_SQL, , 10, CInt(Session("MaximumRecords")), True)

            gp_BindGrid(GridExpense, f_Dt)

            ' The amount column is refilled after binding, because binding replaces the grid rows.
            fp_FillAmtGridColumn("Expenses", Nothing)

            'save the last sort field in session
            Session("BudgGridExp_LastSortField") = e.SortExpression.ToString

            'dont highlight any rows in the grid
            GridExpense.SelectedIndex = -1


            ' save the setting in the database
            gf_WriteSettings(Session("cnGlobal"), "BUDGEXP_GRID_SORTFLD", lsSortOrder, True, Session("gs_UserID").ToUpper)

        Catch ex As Exception
            'log the error
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region

#Region "Service Grid Functions"


    ''' <summary>
    ''' Same logic as GridExpense_SortCommand, but for activities, using its own session and
    ''' ViewState keys; exceptions here are ignored without logging.
    ''' </summary>
    Private Sub gridService_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridService.SortCommand

        Try
            Dim lsSortOrder As String
            If Request.QueryString("ProjectToBudget") IsNot Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" AndAlso Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "Main" Then

                Dim lsOrderBy As String = " ORDER BY "
                If ViewState("MainSortOrder") Is Nothing Then
                    ViewState("MainSortOrder") = "ASC"
                End If
                If ViewState("MainSortOrder") = "ASC" Then ViewState("MainSortOrder") = "DESC" Else ViewState("MainSortOrder") = "ASC"
                lsOrderBy += e.SortExpression.ToString & " " & ViewState("MainSortOrder")
                ' Service order is passed in the second argument. fp_disableDDsforMain gets True
                ' for the service tab and False for the expense tab.
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, lsOrderBy, "")
                fp_disableDDsforMain(True)
                Exit Sub
            End If

            If Session("BudgGridServ_LastSortField") = e.SortExpression.ToString Then

                If Session("BudgGridServ_LastSortOrder") = "ASC" Then
                    lsSortOrder = e.SortExpression.ToString & " DESC"
                    Session("BudgGridServ_LastSortOrder") = "DESC"
                Else
                    lsSortOrder = e.SortExpression.ToString & " ASC"
                    Session("BudgGridServ_LastSortOrder") = "ASC"
                End If
            Else
                lsSortOrder = e.SortExpression.ToString & " ASC"
            End If

            Session("fs_BudgServOrderBy") = " ORDER BY " & lsSortOrder
            fs_SQL = Session("ls_BudgServSql") & Session("fs_BudgServOrderBy") & ";"

            'call the data grid bind procedure
            f_Dt = gf_GetDataTable(Session("cnGlobal"), fs_SQL, , 10, CInt(Session("MaximumRecords")), True)

            gp_BindGrid(gridService, f_Dt)

            fp_FillAmtGridColumn("Services", Nothing)

            'save the last sort field in session
            Session("BudgGridServ_LastSortField") = e.SortExpression.ToString

            'dont highlight any rows in the grid
            gridService.SelectedIndex = -1

            ' save the setting in the database
            gf_WriteSettings(Session("cnGlobal"), "BUDGSERV_GRID_SORTFLD", lsSortOrder, True, Session("gs_UserID").ToUpper)

        Catch ex As Exception
            'do nothing
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' fp_CancelBud first copies the mode into ViewState. When that mode was not an edit, the add
    ''' form for the visible grid is reopened, and the saved mode is then cleared.
    ''' </summary>
    Private Sub lnkCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        fp_CancelBud()
        ' ViewState("BudgetMode") holds a string here, because fp_CancelBud concatenates the
        ' session value with "" before storing it.
        If Not ViewState("BudgetMode").ToString().Contains("Edit") Then
            If GridExpense.Visible Then
                fp_AddExpense()
            Else
                fp_AddActivity()
            End If
            ViewState("BudgetMode") = ""
        End If
    End Sub


    ''' <summary>
    ''' Returns the toolbar to browse state: Save and Cancel are off, New and Create Estimate follow
    ''' the session's add permission, both grid selections are cleared, and the mode is moved from
    ''' session to ViewState.
    ''' </summary>
    Sub fp_CancelBud()
        lnkSave.Enabled = False
        lnkNew.Enabled = Session("AllowAddNew_Budget")
        lnkCreateEst.Enabled = Session("AllowAddNew_Budget")
        lnkCancel.Enabled = False
        HideShowCombos()

        gridService.SelectedIndex = -1
        GridExpense.SelectedIndex = -1

        If Session("BudgetMode") = "New Expense" Then

        ElseIf Session("BudgetMode") = "New Activity" Then

        End If
        ' Concatenating with "" turns a missing session value into an empty string before it is
        ' saved.
        ViewState("BudgetMode") = Session("BudgetMode") & ""
        Session("BudgetMode") = ""
    End Sub


    Private Sub fp_EnableControls()
    End Sub
    ''' <summary>
    ''' Switches to the activity grid, refreshes controls and data, and then resumes any pending new
    ''' activity or new expense entry.
    ''' </summary>
    Private Sub pf_btnserviceClick()

        fp_EnableControls()

        GridExpense.Visible = False
        gridService.Visible = True
        fp_ShowHideControls()
        HideShowCombos()
        fp_FillServiceGrid()
        If Session("BudgetMode") = "New Activity" Then
            fp_AddActivity()

        ElseIf Session("BudgetMode") = "New Expense" Then
            fp_AddExpense()
        End If
    End Sub

    ''' <summary>
    ''' With ProjectToBudget=true, pType "Main" loads project-wide details and locks the dropdowns,
    ''' while "NonMain" selects the budget passed in budgetVal and opens a new activity. Without it,
    ''' the handler just opens a new activity.
    ''' </summary>
    Protected Sub btnService_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnService.Click
        lnkAddNewItem.ToolTip = "Add new " & Session("Activity_CustomLabel")
        If Request.QueryString("ProjectToBudget") IsNot Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then
            If Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "Main" Then
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", "")
                fp_disableDDsforMain(True)
            ElseIf Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "NonMain" Then
                ' FindByValue returns Nothing when the value is absent, and Contains(Nothing) is
                ' False, so the selection changes only when budgetVal is in the list.
                If ddBudgetId.Items.Contains(ddBudgetId.Items.FindByValue(Request.QueryString("budgetVal"))) Then
                    ddBudgetId.SelectedValue = Request.QueryString("budgetVal")
                End If
                fp_SelectBudgetDetails()
                ' The details are loaded before cancel resets the toolbar and mode, and then the
                ' add form is opened.
                fp_CancelBud()
                fp_EnableControls()
                fp_AddActivity()
            End If

            GridExpense.Visible = False
            gridService.Visible = True

            fp_VisibleColumns()
        Else
            fp_CancelBud()
            fp_EnableControls()
            fp_AddActivity()


        End If

    End Sub
    ''' <summary>
    ''' Expense counterpart of btnService_Click. It also records the tab in hdnCurrentTab, and the
    ''' tooltip uses the expense custom label.
    ''' </summary>
    Protected Sub btnExpense_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExpense.Click
        lnkAddNewItem.ToolTip = "Add new " & Session("EC_CustomLabel")
        hdnCurrentTab.Value = "btnExpense"
        If Request.QueryString("ProjectToBudget") IsNot Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then
            If Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "Main" Then
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", "")
                fp_disableDDsforMain(False)
            ElseIf Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "NonMain" Then
                If ddBudgetId.Items.Contains(ddBudgetId.Items.FindByValue(Request.QueryString("budgetVal"))) Then
                    ddBudgetId.SelectedValue = Request.QueryString("budgetVal")
                End If
                fp_SelectBudgetDetails()
                fp_CancelBud()
                fp_EnableControls()
                fp_AddExpense()
            End If

            GridExpense.Visible = True
            gridService.Visible = False

            fp_VisibleColumns()
        Else
            fp_CancelBud()
            fp_EnableControls()
            fp_AddExpense()

        End If

    End Sub

#Region "Link Button Events"
    ''' <summary>
    ''' Resets the form, opens a blank activity entry, hides the grid for new-item entry, and
    ''' disables Update because no saved row is being edited.
    ''' </summary>
    Protected Sub lnkAddNewAct_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        fp_CancelBud()
        fp_EnableControls()
        fp_AddActivity()
        HideControls("Hide Grid", "New")
        lnkUpdate.Enabled = False
    End Sub
    ''' <summary>
    ''' Expense version of lnkAddNewAct_Click, with the same order of steps.
    ''' </summary>
    Protected Sub lnkAddNewExp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        fp_CancelBud()
        fp_EnableControls()
        fp_AddExpense()
        HideControls("Hide Grid", "New")
        lnkUpdate.Enabled = False
    End Sub
#End Region

#Region "Textbox Events"
    ''' <summary>
    ''' An empty employee ID does nothing. Otherwise the employee group is cleared so that only one
    ''' of the two applies.
    ''' </summary>
    Protected Sub txtEmp_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmp.TextChanged

        If txtEmp.Text <> "" Then
            ddEmpGroupId.SelectedValue = ""
            Try
                If gridService.Visible Then
                    ' Rates are looked up only on the activity tab. The expense tab just refreshes
                    ' the expense code instead.
                    fs_SQL = "SELECT * FROM Employee WHERE EmployeeID = '" & txtEmp.Text.Trim.Replace("'", "''") & "'"
                    f_Reader = gf_ExecuteReader(fs_SQL, Session("cnGlobal"))
                    ' Every returned row overwrites the rates, so if several rows match, the last
                    ' one wins; if none match, the rates keep their old values.
                    While f_Reader.Read
                        txtRate.Text = f_Reader("EmpBillRate") & ""
                        TxtCostRate.Text = f_Reader("EmpCostRate") & ""
                    End While
                    ' Hours are reset to 0 whenever a new employee is entered on the activity tab.
                    txtHrs.Text = 0

                    gp_CloseReader(f_Reader)

                    fp_ActivityCode()

                Else
                    fp_ExpenseCode()
                End If

                If txtExp.Visible Then
                    txtExp.Focus()
                Else
                    txtact.Focus()
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                ' The reader is closed again here, so it also gets closed when the lookup throws.
                gp_CloseReader(f_Reader)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' After the activity code is refreshed, Other1-3 take the activity's stored custom values and
    ''' types, and focus moves to the hours box.
    ''' </summary>
    Protected Sub txtact_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtact.TextChanged
        fp_ActivityCode()
        'Inherit Custom Values
        gp_HandleInheritedCustomValuesAndTypes("SELECT Activity.Other1,Activity.Other2,Activity.Other3 FROM Activity WHERE ActivityID = '" + txtact.Text.Replace("'", "''") + "';", TxtOther1, ViewState("Other1TypeBudgetActivity"), TxtOther2, ViewState("Other2TypeBudgetActivity"), TxtOther3, ViewState("Other3TypeBudgetActivity"), "Activity Code")
        txtHrs.Focus()
    End Sub
    ''' <summary>
    ''' Expense counterpart: Other1-3 are inherited from the Expense row with ExpID matching the
    ''' code, and focus moves to the units box.
    ''' </summary>
    Protected Sub txtExp_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtExp.TextChanged
        fp_ExpenseCode()
        'Inherit Custom Values
        gp_HandleInheritedCustomValuesAndTypes("SELECT Expense.Other1,Expense.Other2,Expense.Other3 FROM Expense WHERE ExpID = '" + txtExp.Text.Replace("'", "''") + "';", TxtOther1, ViewState("Other1TypeBudgetExpense"), TxtOther2, ViewState("Other2TypeBudgetExpense"), TxtOther3, ViewState("Other3TypeBudgetExpense"), "Expense Code")
        txtUnit.Focus()
    End Sub
#End Region

End Class
