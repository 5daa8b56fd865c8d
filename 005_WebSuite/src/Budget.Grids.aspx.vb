' Loads budget activity (service) and expense lines from their grids into one shared edit panel,
' and handles the page's close and update links. Selecting a row stores its key and an edit mode
' ("Edit Activity" or "Edit Expense") in Session and copies that row's columns into the edit
' controls. It then either hands off to lnkDelete_Click or switches the page to the edit panel.
' For a click on a service row, gridService_ItemCommand first records in ViewState whether the
' click was a select or a delete; the DataGrid raises it before SelectedIndexChanged, and the
' selection handler reads that value. lnkUpdate_Click later uses the Session mode to pick which
' update to run, and closing the page clears the session keys used here.
Imports System.Data.OleDb
Imports WELLEZA.Timelock.Utilities

Partial Public Class Budget
    Inherits BasePage

#Region "Declarations..."

    ''' <summary>
    ''' Edit-panel boxes shared by both grids: both selection handlers fill the tax,
    ''' percent-complete, Other and memo boxes, while txtMU is filled only for expenses.
    ''' </summary>
    Protected WithEvents TxtOther3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMU As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTax3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBudget_ItemMemo As System.Web.UI.WebControls.TextBox

#End Region '************************End of Declarations*************************************

#Region "Browse Budget related Procedures.."

#Region "MainGrid Events.."


    ''' <summary>
    ''' Loads the chosen BudgetActivity row into the edit panel, keyed by the GUID in cell 0 of the
    ''' selected grid row.
    ''' </summary>
    Private Sub gridService_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridService.SelectedIndexChanged
        'Declaration
        Dim ls_BudgMemo As String = ""

        ' Save is turned off for an existing row; lnkUpdate is enabled further down from
        ' AllowUpdate_Budget, and only when the delete path is not taken.
        lnkSave.Enabled = False

        lnkCancel.Enabled = True

        'Hide some controls so that tab will not be shown in Edit mode
        HideShowCombos()

        ' The mode and key stored next are what lnkUpdate_Click and lnkDelete_Click later read to
        ' know which table and row are in play.
        fp_ShowHideControls()
        'this stores the current Selection Mode i.e. Edit or New
        Session("BudgetMode") = "Edit Activity"

        'stores the BAID of the current selected row.
        Session("BAID") = mdlGProc.gf_IsGuidMalformed(gridService.SelectedItem.Cells(0).Text)

        fs_SQL = "SELECT * FROM BudgetActivity WHERE BAID = "

        ' Jet takes a GUID literal in the {guid {...}} form; other providers get the key as a
        ' quoted, braced string.
        If UCase(Session("gs_DataProvider").ToString) = "JET" Then

            fs_SQL += " {guid {" & Session("BAID") & "}};"

        Else

            fs_SQL += " '{" & Session("BAID") & "}';"

        End If

        Try

            ' Runs on the connection kept in Session("cnGlobal"); the reader is shared through the
            ' page-level f_Reader field.
            f_Reader = mdlGDataAccess.gf_ExecuteReader(fs_SQL, Session("cnGlobal"))

            While f_Reader.Read

                ' Concatenating with "" turns a DBNull column into an empty string, so null
                ' columns leave the boxes blank instead of failing.
                txtEmp.Text = f_Reader("EmployeeID") & ""
                ' A value that is not in the drop-down's items makes SelectedValue throw; the
                ' outer Catch logs it, and the remaining fields stay unloaded.
                ddEmpGroupId.SelectedValue = f_Reader("EGID") & ""
                txtact.Text = f_Reader("ActivityID") & ""
                ddAGID.SelectedValue = f_Reader("AGID") & ""
                txtDesc.Text = f_Reader("BADescription") & ""
                txtHrs.Text = f_Reader("BAHours") & ""
                txtRate.Text = f_Reader("BARate") & ""
                TxtCostRate.Text = f_Reader("BACostRate") & ""
                txtDone.Text = f_Reader("PercentComplete") & ""
                If txtDone.Text = "" Then

                End If

                ' The memo goes through CRTF2Text only when it is non-empty, so an empty or null
                ' memo skips the conversion.
                ls_BudgMemo = f_Reader("BAMemo") & ""

                If ls_BudgMemo <> "" Then

                    ls_BudgMemo = mdlGProc.CRTF2Text(ls_BudgMemo)
                End If

                txtBudget_ItemMemo.Text = ls_BudgMemo

                txtTax1.Text = f_Reader("BATax1_Rate") & ""
                txtTax2.Text = f_Reader("BATax2_Rate") & ""
                txtTax3.Text = f_Reader("BATax3_Rate") & ""

                TxtOther1.Text = f_Reader("Other1") & ""
                TxtOther2.Text = f_Reader("Other2") & ""
                TxtOther3.Text = f_Reader("Other3") & ""

                ''Validate Custom Fields based on its type.
                Try

                    ' Applies the custom-field types held in ViewState to the three Other boxes;
                    ' any exception is discarded so the row still loads.
                    Call mdlGProc.gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, ViewState("Other1TypeBudgetActivity"), ViewState("Other2TypeBudgetActivity"), ViewState("Other3TypeBudgetActivity"), Me.Page, True)

                Catch ex As Exception
                End Try

            End While

            ' Closed before the delete or edit step runs; the Finally call covers the path where
            ' an exception leaves the loop early.
            mdlGProc.gp_CloseReader(f_Reader)

            btnService.Enabled = True

            ' ActionSrvc was set by gridService_ItemCommand for this same click, so a delete click
            ' first loads the row and then deletes it using the session key set above.
            If ViewState("ActionSrvc") = "Delete" Then

                'delegate control to the deleting function
                lnkDelete_Click(Nothing, Nothing)

            Else

                HideControls("Hide Grid", "Edit")

                ' The edit panel allows updates only when the session permission flag allows it.
                lnkUpdate.Enabled = Session("AllowUpdate_Budget")

                'when a budget amount is lower than the fees,
                'Project to Cumulative link will not be displayed
                fp_ProjectInCumulative()

            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        Finally

            mdlGProc.gp_CloseReader(f_Reader)

        End Try
    End Sub

    ''' <summary>
    ''' Passes no sender or event data; lnkDelete_Click works from the page and session state set
    ''' for the row.
    ''' </summary>
    Protected Sub gridService_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridService.DeleteCommand

        'Call the Delete function
        lnkDelete_Click(Nothing, Nothing)


    End Sub


    ''' <summary>
    ''' Column positions are fixed here: expense columns 7 and 8 are formatted as Unit and Rate, so
    ''' reordering the grid's columns changes which values get formatted.
    ''' </summary>
    Private Sub gridExpense_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridExpense.Init
        mdlWebUI.gf_ApplyDecimalFormatterToGridColumn(New Object() {Me.GridExpense.Columns(7), Me.GridExpense.Columns(8)}, New Object() {"Unit", "Rate"}, False)
    End Sub

    ''' <summary>
    ''' Service columns 8 and 9 are both formatted as Rate, at Init so the formatting is in place
    ''' before the grid binds.
    ''' </summary>
    Private Sub gridService_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridService.Init
        mdlWebUI.gf_ApplyDecimalFormatterToGridColumn(New Object() {Me.gridService.Columns(8), Me.gridService.Columns(9)}, New Object() {"Rate", "Rate"}, False)
    End Sub

    ''' <summary>
    ''' Records which row action was clicked for the selection handler, or for AddActivity resets
    ''' the panel to a blank new activity.
    ''' </summary>
    Protected Sub gridService_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridService.ItemCommand

        Dim ls_RowCmd As String
        ls_RowCmd = e.CommandArgument.ToString

        If ls_RowCmd = "SelectRow" Then
            ViewState("ActionSrvc") = "Select"

        ElseIf ls_RowCmd = "DeleteRow" Then
            ViewState("ActionSrvc") = "Delete"

        ElseIf ls_RowCmd = "AddActivity" Then
            ' Order matters: the panel is cleared and re-enabled before fp_AddActivity prepares
            ' the new row, then shown in New mode with Update off because nothing is saved yet.
            fp_CancelBud()
            fp_EnableControls()
            fp_AddActivity()
            HideControls("Hide Grid", "New")
            lnkUpdate.Enabled = False

        End If

    End Sub

    Protected Sub gridService_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridService.ItemDataBound

        ' DataGrid renders an empty cell as "&nbsp;". Rows without a key in cell 0 get no confirm
        ' prompt and a disabled delete link.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If e.Item.Cells(0).Text.Replace("&nbsp;", "").Trim <> "" Then

                CType(e.Item.FindControl("imgDeleteButtonSrvc"), LinkButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete?');")

            Else

                CType(e.Item.FindControl("imgDeleteButtonSrvc"), LinkButton).Enabled = False

            End If
            ' The security flag is checked after the key check, so it disables the delete link
            ' even on rows that have a key.
            If Not (Session("DeleteRow_Budget")) Then

                CType(e.Item.FindControl("imgDeleteButtonSrvc"), LinkButton).Enabled = False
                CType(e.Item.FindControl("imgDeleteButtonSrvc"), LinkButton).ToolTip = "Delete disabled due to security reason,please contact system administrator."

            End If
            ' Rate columns are shown or hidden from ViewState flags on every data row; the header
            ' row gets a hiddenColumn CSS class instead.
            gridService.Columns.Item(mdlWebUI.GetDataGridBoundColumnIndexByName(gridService, "BARate")).Visible = ViewState("ShowBillRate")
            gridService.Columns.Item(mdlWebUI.GetDataGridBoundColumnIndexByName(gridService, "BACostRate")).Visible = ViewState("ShowCostRate")
        ElseIf e.Item.ItemType = ListItemType.Header Then
            If ViewState("ShowBillRate") = False Then

                gridService.Columns.Item(mdlWebUI.GetDataGridBoundColumnIndexByName(gridService, "BARate")).HeaderStyle.CssClass = "hiddenColumn"

            End If
            If ViewState("ShowCostRate") = False Then

                gridService.Columns.Item(mdlWebUI.GetDataGridBoundColumnIndexByName(gridService, "BACostRate")).HeaderStyle.CssClass = "hiddenColumn"

            End If
        End If
        ' The footer's add link is hidden entirely when the page is opened from the project as the
        ' Main budget; otherwise its state follows AllowUpdate_Budget, and a missing flag counts
        ' as not allowed.
        If e.Item.ItemType = ListItemType.Footer Then
            If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" AndAlso Not Request.QueryString("pType") Is Nothing AndAlso Request.QueryString("pType") = "Main" Then
                CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Visible = False
            Else
                If Session("AllowUpdate_Budget") = True Then
                    CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Enabled = True
                    CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).ToolTip = "Add new " & Session("Activity_CustomLabel")

                Else

                    CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Enabled = False
                    CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).ToolTip = "Add is disabled due to security reason"
                End If

                ' The edit panel's own add link is shown only when the footer link is enabled.
                lnkAddNewActPnlEdit.Visible = CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Enabled
                ' The footer link is made visible only when both the expense button and the add
                ' link are enabled.
                If btnExpense.Enabled And CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Enabled Then

                    CType(e.Item.FindControl("lnkAddNewAct"), LinkButton).Visible = True

                End If
            End If
        End If
    End Sub

    Protected Sub gridService_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridService.PageIndexChanged
        Try
            gridService.CurrentPageIndex = e.NewPageIndex

            ' In ProjectToBudget mode the grid is rebuilt from budProjectID, and
            ' fp_FillServiceGrid is skipped. The page index is already changed before either path
            ' runs, and any exception is logged.
            If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" AndAlso Not Request.QueryString("budProjectID") Is Nothing AndAlso Request.QueryString("budProjectID") <> "" Then
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString(), "", "")
                fp_disableDDsforMain(True)
                Exit Sub
            End If

            ' Normal mode rebinds the service grid at the new page index.
            fp_FillServiceGrid()

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub

    ''' <summary>
    ''' Loads the chosen BudgetExpense row into the shared edit panel, keyed by the text in cell 0
    ''' of the selected row.
    ''' </summary>
    Private Sub GridExpense_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridExpense.SelectedIndexChanged
        'Declaration
        Dim ls_ExpMemo As String
        ls_ExpMemo = ""

        lnkSave.Enabled = False

        lnkCancel.Enabled = True

        'Hide some controls so that tab will not be shown in Edit mode
        HideShowCombos()

        fp_ShowHideControls()

        'this stores the current Selection Mode i.e. Edit or New
        Session("BudgetMode") = "Edit Expense"

        'stores the BEID of the current selected row.
        Session("BEID") = GridExpense.SelectedItem.Cells(0).Text

        ' Single quotes in the key are doubled so the value stays inside the SQL string literal.
        fs_SQL = "Select * from BudgetExpense where BEID ='" & Session("BEID").ToString().Replace("'", "''") & "'"

        Try

            f_Reader = mdlGDataAccess.gf_ExecuteReader(fs_SQL, Session("cnGlobal"))

            While f_Reader.Read

                txtEmp.Text = f_Reader("EmployeeID") & ""
                ddEmpGroupId.SelectedValue = f_Reader("EGID") & ""
                txtExp.Text = f_Reader("ExpID") & ""
                ddXGID.SelectedValue = f_Reader("XGID") & ""
                txtDesc.Text = f_Reader("BEDescription") & ""
                txtUnit.Text = f_Reader("BEUnits") & ""
                txtCost.Text = f_Reader("BEAmt") & ""
                txtMU.Text = f_Reader("BEMarkup") & ""
                txtTax1.Text = f_Reader("BETax1_Rate") & ""
                txtTax2.Text = f_Reader("BETax2_Rate") & ""
                txtTax3.Text = f_Reader("BETax3_Rate") & ""
                txtDone.Text = f_Reader("PercentComplete") & ""

                TxtOther1.Text = f_Reader("Other1") & ""
                TxtOther2.Text = f_Reader("Other2") & ""
                TxtOther3.Text = f_Reader("Other3") & ""

                ''Validate Custom Fields based on its type.
                Try

                    Call mdlGProc.gf_ValidateCustomFields(TxtOther1, TxtOther2, TxtOther3, ViewState("Other1TypeBudgetExpense"), ViewState("Other2TypeBudgetExpense"), ViewState("Other3TypeBudgetExpense"), Me.Page, True)

                Catch ex As Exception
                End Try

                ' Markup and tax boxes hold percentages, each converted to a fraction, e.g. "15"
                ' gives 0.15 and an empty box gives 0.
                Dim ln_MSP As Double
                Dim ln_Tax1 As Double
                Dim ln_Tax2 As Double
                Dim ln_Tax3 As Double

                If txtDone.Text = "" Then

                End If
                If txtMU.Text <> "" Then
                    ' CDbl throws on non-numeric text; the outer Catch logs it and the memo and
                    ' the edit/delete step for this row are skipped.
                    ln_MSP = CDbl(txtMU.Text) / 100
                Else
                    ln_MSP = 0
                End If
                If txtTax1.Text <> "" Then
                    ln_Tax1 = CDbl(txtTax1.Text) / 100
                Else
                    ln_Tax1 = 0
                End If
                If txtTax2.Text <> "" Then
                    ln_Tax2 = CDbl(txtTax2.Text) / 100
                Else
                    ln_Tax2 = 0
                End If
                If txtTax3.Text <> "" Then
                    ln_Tax3 = CDbl(txtTax3.Text) / 100
                Else
                    ln_Tax3 = 0
                End If

                ls_ExpMemo = f_Reader("BEMemo") & ""

                If ls_ExpMemo <> "" Then

                    ls_ExpMemo = mdlGProc.CRTF2Text(ls_ExpMemo)

                End If

                txtBudget_ItemMemo.Text = ls_ExpMemo

            End While

            mdlGProc.gp_CloseReader(f_Reader)

            btnExpense.Enabled = True

            ' A Delete value in ActionExpense sends the freshly loaded expense row straight to
            ' lnkDelete_Click.
            If ViewState("ActionExpense") = "Delete" Then

                'delegate control to the deleting function
                lnkDelete_Click(Nothing, Nothing)

            Else

                HideControls("Hide Grid", "Edit")

                lnkUpdate.Enabled = Session("AllowUpdate_Budget")

                'when a budget amount is lower than the fees,
                'Project to Cumulative link will not be displayed
                fp_ProjectInCumulative()

            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        Finally

            mdlGProc.gp_CloseReader(f_Reader)

        End Try
    End Sub

#End Region
#End Region

#Region "Events..."
    ''' <summary>
    ''' With the edit panel open, Close returns to the grid view; otherwise it leaves the page.
    ''' </summary>
    Private Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click

        If pnlEditPanel.Style("display").ToLower = "block" Then

            HideControls("Hide Edit Panel", "Edit")

        Else
            fp_NavigateToHome()
        End If
    End Sub

    ''' <summary>
    ''' Clears cached data and session state, then registers a client script that calls
    ''' LogoutNavigator, passing true when the page was opened from an estimate or in
    ''' ProjectToBudget mode.
    ''' </summary>
    Private Sub fp_NavigateToHome()

        'Set data table to nothing.
        f_Dt = Nothing

        fp_KillSessionVariables()

        ' Scroll restore is turned off because the page is being left.
        MaintainScrollPositionOnPostBack = False

        Dim isBudg, isBillMain As Integer

        ' Comparing a string with Nothing in VB treats an empty value the same as a missing one,
        ' so an empty BgtCalledFrm gives isBudg = 0.
        If Request.Params("BgtCalledFrm") <> Nothing Then

            If Request.Params("BgtCalledFrm") = "Estimate" Then

                isBudg = 1

            Else


                isBudg = 0

            End If

        Else

            isBudg = 0

        End If

        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then

            isBillMain = 1

        Else

            isBillMain = 0

        End If

        ' Integer Or gives nonzero when either flag is 1, which VB reads as True.
        If (isBudg Or isBillMain) Then

            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language=Javascript> LogoutNavigator(true); </script>")

        Else

            Page.ClientScript.RegisterClientScriptBlock(GetType(Budget), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")

        End If


    End Sub

    ''' <summary>
    ''' Removes every session key this page uses for sorting, saved SQL, the row being edited,
    ''' permission flags and the cached ServiceTb and ExpenseTb tables; code that reads them
    ''' afterward gets Nothing.
    ''' </summary>
    Private Sub fp_KillSessionVariables()


        Session.Remove("fs_BudgExpOrderBy")

        Session.Remove("fs_BudgServOrderBy")

        Session.Remove("ls_BudgExpSql")

        'removing session values inserted in edit mode
        Session.Remove("BudgetMode")

        Session.Remove("BEID")

        Session.Remove("BAID")

        Session.Remove("BudgetID")

        Session.Remove("BudgGridExp_LastSortField")

        Session.Remove("BudgGridExp_LastSortOrder")

        Session.Remove("BudgGridServ_LastSortOrder")

        Session.Remove("BudgGridServ_LastSortField")

        Session.Remove("ls_BudgServSql")

        'Remove the secured fields
        Session.Remove("AllowToUse_Budget")

        Session.Remove("AllowToUse_Budget")

        Session.Remove("AllowUpdate_Budget")

        Session.Remove("AllowDelete_Budget")

        Session.Remove("AllowAddNew_Budget")
        Session.Remove("DeleteRow_Budget")
        Session.Remove("AllowReadUpdateDelete_Budget")

        Session.Remove("AllowPrint_Budget")

        Session.Remove("AllowUpdateApproved_Budget")
        Session.Remove("ServiceTb")
        Session.Remove("ExpenseTb")

        Session.Remove("AllowSubmit_Budget")

        Session.Remove("AllowApprove_Budget")


    End Sub

    ''' <summary>
    ''' In ProjectToBudget Main mode the update is chosen from the Session edit mode and the grid is
    ''' rebuilt from budProjectID; every other case goes to fp_UpdateBudget.
    ''' </summary>
    Private Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click

        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" AndAlso Not Request.QueryString("pType") Is Nothing AndAlso Request.QueryString("pType") = "Main" Then

            If Session("BudgetMode") = "Edit Activity" Then

                fp_UpdateBudgetActivity()
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString(), "", "")
                ' The activity path passes True to fp_disableDDsforMain and the expense path
                ' passes False.
                fp_disableDDsforMain(True)

            ElseIf Session("BudgetMode") = "Edit Expense" Then

                fp_UpdateBudgetExpense()
                fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString(), "", "")
                fp_disableDDsforMain(False)

            End If

            ' Runs even when BudgetMode matches neither edit mode, so only this refresh happens in
            ' that case.
            fp_ProjectInCumulative()

        Else

            fp_UpdateBudget()

        End If

    End Sub
#End Region

End Class
