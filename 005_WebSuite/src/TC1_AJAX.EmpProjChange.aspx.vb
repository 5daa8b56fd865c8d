' Code-behind for a time-entry grid page that wires per-row client scripts during grid binding,
' resets the editor on cancel, and reloads lookup data when the employee or project box changes.
' The header row is bound before item rows, so the header checkbox client id saved in ViewState
' there is ready when each row builds its edit script. A change in either entry box clears the
' quick-entry fields, configures obj_GetDataTable from Session settings and the view-by choice,
' and caches the lookup tables it returns in Session. In VIEW mode the grid is then refreshed
' unless ViewState flags say otherwise. After all events, LoadComplete runs fp_ValidateEntry.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class TC1_AJAX
    Inherits System.Web.UI.Page


#Region "Grid Events"

    ''' <summary>
    ''' ItemDataBound event handler for the grid. Adds the select all functionality to the header
    ''' The select all would select or unselect the check boxes based on the first one's checked status when clicked
    ''' Also adds the client side script for delete, adds tooltip to the rows with created date and dynamic masking
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub gridTE_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridTE.ItemDataBound


        Select Case e.Item.ItemType
            Case ListItemType.Header
                'Added for Select All Div Position
                If Not DirectCast(e.Item.FindControl("chkSelectHeader"), CheckBox) Is Nothing Then
                    ' The client script gets the header checkbox id, the row checkbox id
                    ' 'chkSelected', the grid id and 3.
                    DirectCast(e.Item.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" + DirectCast(e.Item.FindControl("chkSelectHeader"), CheckBox).ClientID + "','chkSelected','gridTE',3)")
                    ' Item rows later in the same binding pass read this id to build their
                    ' edit-link scripts.
                    ViewState("chkSelectHeader") = DirectCast(e.Item.FindControl("chkSelectHeader"), CheckBox).ClientID
                End If

            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
                ' Rows start with no tooltip; only rows matching a pasted id get one below.
                e.Item.ToolTip = ""
                If Not DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton) Is Nothing Then
                    ' The row checkbox client id goes to gfConfirm, and a false return cancels the
                    ' link's postback in the browser.
                    DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Attributes.Add("onclick", "javascript: return gfConfirm('" & DirectCast(e.Item.FindControl("chkSelected"), CheckBox).ClientID & "');")
                    ' The Session value is turned into a Boolean by late binding.
                    DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Enabled = Session("giTEAllowDelete")
                    '' select event if click on cell or image
                    DirectCast(e.Item.FindControl("imgEdit"), LinkButton).Attributes.Add("onclick", "javascript:document.getElementById('" & ViewState("chkSelectHeader") & "').checked=false;selectAllChk('" & ViewState("chkSelectHeader") & "','chkSelected','gridTE',3);ResetScrollPosition();")

                    '[Start]Code for reset the Background color for Pasted Entries 
                    If Not IsNothing(ViewState("ls_PastedeGuidIDs")) Then
                        ' Cell 2 holds the row id, and the match is a substring test on the
                        ' comma-separated list kept in ViewState.
                        If ViewState("ls_PastedeGuidIDs").ToString().Contains(e.Item.Cells(2).Text.Trim()) Then
                            e.Item.CssClass = "BQGridNewSelectedRow"
                            e.Item.ToolTip = "Pasted Entries"
                            ' Removes "id," from the list so later rows don't match it again; for
                            ' example "A1,B2," becomes "B2," after row A1 is bound.
                            ViewState("ls_PastedeGuidIDs") = ViewState("ls_PastedeGuidIDs").ToString().Replace(e.Item.Cells(2).Text.Trim() & ",", "")
                        End If
                    End If
                    '[End]
                End If

                '' added tool tip for grid cell cratedOn
                If Not e.Item.DataItem Is Nothing Then
                    ' Rows with an empty CreatedOn get no cell tooltip.
                    If DataBinder.Eval(e.Item.DataItem, "CreatedOn").ToString <> "" Then
                        Dim li_idx As Integer
                        Dim ls_toolTip As String
                        ls_toolTip = mdlGProc.gf_ConvertUTCDateTimeToLocalTime(DataBinder.Eval(e.Item.DataItem, "CreatedOn").ToString)
                        ' The column is found by its bound field name rather than a fixed index.
                        li_idx = mdlWebUI.GetDataGridBoundColumnIndexByName(gridTE, "CreatedOn")
                        ' A title attribute on the cell gives a browser tooltip on that cell
                        ' alone, apart from the row ToolTip.
                        e.Item.Cells(li_idx).Attributes.Add("title", ls_toolTip)
                    End If

                    ' Per the comment below, a non-empty transaction id marks the row as billed.
                    If DirectCast(e.Item.FindControl("hdnTransactionID"), HiddenField).Value <> "" Then
                        'If the Enry is Billed. Make the Edit/delete LinkButtons different   
                        If Session("gi_TEAllowBilledEdit") = False Then
                            DirectCast(e.Item.FindControl("imgEdit"), LinkButton).Attributes.Remove("onclick")
                            DirectCast(e.Item.FindControl("imgEdit"), LinkButton).Attributes.Add("onclick", "Javascipt:showMessageOnBilledEntries('edit');return false;")
                            ' lnkAttachFiles, lnkUpdate and lnkNew are page-level links, so one
                            ' billed row enables them for the whole page.
                            lnkAttachFiles.Enabled = True
                        ElseIf Session("giTEAllowUpdate") = True Then 'Billed Enteris Allowed to Edi/Update so Leave it Open for Retrun
                            lnkUpdate.Enabled = True
                            lnkAttachFiles.Enabled = True
                            DirectCast(e.Item.FindControl("imgEdit"), LinkButton).Enabled = True
                            DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Enabled = True
                        End If
                        ' In every billed row the delete link shows a message and returns false,
                        ' replacing the gfConfirm script added above, whichever branch ran.
                        DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Attributes.Remove("onclick")
                        DirectCast(e.Item.FindControl("imgDeleteButton"), LinkButton).Attributes.Add("onclick", "Javascipt:showMessageOnBilledEntries('delete');return false;")
                    End If
                End If

        End Select
    End Sub

    Private Sub lnkCancelAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancelAll.Click
        ' The sender is passed on so the cancel routine can record which control asked for it.
        fp_CancelALL(sender)
    End Sub

    ''' <summary>
    ''' Sets the focus back to grid after cancel and clear all information
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Private Sub fp_CancelALL(ByVal sender As Object)
        'Added for RI ID: 1916 Clear All Fields before entering Data New Row
        lnkUpdate.Enabled = False
        lnkDelete.Enabled = False
        lnkSave.Enabled = False
        ' lnkNew is enabled before setSecurity, so the check below fires lnkNew_Click only if
        ' setSecurity left it enabled.
        lnkNew.Enabled = True
        lnkCancelAll.Enabled = False
        ImgCover.Visible = True
        setSecurity()

        If lnkNew.Enabled = True Then
            lnkNew_Click(lnkNew, Nothing)
        End If

        ' Records the control that triggered the cancel before the panel is hidden and the grid
        ' refreshed.
        _RequestingControl = sender
        fp_HideEditPanel(True)
        ' Refreshes from the first page, index 0, not the current one.
        fp_Refresh(0)
        txtBufferState.Value = "0"
    End Sub

    ''' <summary>
    ''' Handles the change event of the Employee Project control 
    ''' refreshes the search results and enables the Dynamic Memo selection if applicable
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub txtEmpProj_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmpProj.TextChanged, txtEmpProj2.TextChanged


        ' The quick-entry fields are cleared only while this hidden field is empty.
        If hdnClearQuickEntry.Value = "" Then
            fp_ClearQuickEnrtyCntrls()
        End If
        fp_txtEmpProjTextChange(sender)
        ' Appending "" turns a Nothing Session value into an empty string, so ToUpper does not
        ' fail.
        If (Session("TCViewMode") & "".ToString()).ToUpper() = "VIEW" Then
            If (String.IsNullOrEmpty(ViewState("CopyEntriesClicked"))) OrElse ViewState("CopyEntriesClicked") = "False" Then
                ' A ViewState flag that is Nothing compares as "" and not "False", so the refresh
                ' needs every flag set to "False" explicitly and hdnSubmitClicked to be "false".
                If ViewState("DashBoard_ShowSubmittedTime") = "False" AndAlso ViewState("FromSearch") = "False" AndAlso hdnSubmitClicked.Value = "false" Then
                    fp_Refresh(gridTE.CurrentPageIndex)
                End If
            End If

            If ViewState("DashBoard_ShowSubmittedTime") = "True" Then
                ' The dashboard submitted-time view forces the filter to "Show All".
                ddApplyFilters.SelectedValue = "Show All"
            End If
        End If
        ' Resetting the flag lets the next text change refresh the grid again.
        hdnSubmitClicked.Value = "false"
    End Sub

    ' Added for RI ID#195
    Private Sub fp_ClearQuickEnrtyCntrls()
        txtQEDate.Text = ""
        txtQEEmpProj.Text = ""
        txtQEActivity.Text = ""
        txtQEDescription.Text = ""
        txtQEAHrs.Text = ""

    End Sub
    Private Sub fp_txtEmpProjTextChange(ByVal sender As Object)
        Dim ls_EmpID As String = ""
        Dim ls_ProjID As String = ""

        ' With view-by index 0 or 2, txtEmpProj holds the employee and txtEmpProj2 the project;
        ' the else branch swaps them.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj2.Text
            ls_EmpID = txtEmpProj.Text.Trim
            ls_ProjID = txtEmpProj2.Text.Trim

            ' Focus moves from the first box to the second, and from the second to the activity
            ' box.
            If Not sender Is Nothing Then
                If DirectCast(sender, TextBox).ID = "txtEmpProj" Then
                    Session("gs_TC1FocusID") = "txtEmpProj2"
                Else
                    Session("gs_TC1FocusID") = "txtActivity"
                End If
            End If
        Else
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj2.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj.Text
            ls_EmpID = txtEmpProj2.Text.Trim
            ls_ProjID = txtEmpProj.Text.Trim
            If DirectCast(sender, TextBox).ID = "txtEmpProj" Then
                Session("gs_TC1FocusID") = "txtEmpProj2"
            Else
                Session("gs_TC1FocusID") = "txtActivity"
            End If

        End If

        obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
        obj_GetDataTable.EmpFilter = Session("gs_EmpFilter")

        obj_GetDataTable.FiltersONOFF = chkFilters.Checked
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"

        If Session("MaximumRecords") IsNot Nothing Then
            obj_GetDataTable.MaximumRecords = Session("MaximumRecords")
        Else
            ' Without a Session setting, the lookup is capped at 1000 records.
            obj_GetDataTable.MaximumRecords = 1000
        End If
        ' Project control is checked on whichever box holds the project for the view; an empty box
        ' defaults it to True.
        If cmbViewBy.SelectedIndex = 1 Then
            If txtEmpProj.Text <> "" Then
                Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            Else
                Session("UseProjectCtrl") = True
            End If
        Else
            If txtEmpProj2.Text <> "" Then
                Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj2.Text.Trim, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            Else
                Session("UseProjectCtrl") = True
            End If
        End If

        obj_GetDataTable.ProjectControl = Session("UseProjectCtrl")
        obj_GetDataTable.SkipEmployeeControl = Session("giTE_SkipEmployeeControl")
        obj_GetDataTable.ProjectControlOnEmployeeControl = Session("giTE_ApplyPConEC")
        obj_GetDataTable.GetAllEmployeeData = Session("giTERUDNUrTEs")
        obj_GetDataTable.EmployeeManagerSecurity = Session("gi_TEAllow_RUD_EmpMNGR")
        obj_GetDataTable.ProjectManagerSecurity = Session("gi_TEAllow_RUD_ProjMgrOnly")
        ' The EmpVen and Projects tables get the view-by index as an argument, while the other
        ' tables get 999.
        Session("TcSVEmpVenTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True) ' Added 1 for viewby
        Session("TcSVEmployeeTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVVendorTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVProjectTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True)
        Session("TcSVActivityTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVIncomeExpenseAccountTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
        ' A second Projects table is fetched with the "ByProjectName" argument and cached under
        ' its own key.
        Session("TcSVProjectNameTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "ByProjectName", 999, True)

        fp_SaveDisplaySettings()
        ' Classification is filled only when blank: a non-empty result from
        ' gf_CheckSFSClassification is used as is, otherwise gf_GetClassification is called with
        ' an empty first argument, and both branches pass the same values.
        If txtClassification.Text.Trim = "" Then
            Dim ls_Return As String = gf_CheckSFSClassification(ls_ProjID, txtActivity.Text.Trim, ls_EmpID)
            If ls_Return = "" Then
                If cmbViewBy.SelectedIndex = 1 Then ''          If employee only view then get proj to get external classification
                    txtClassification.Text = gf_GetClassification(ls_Return.Trim, ls_ProjID, ls_EmpID)
                Else                                ''          if proj Only View         then get emp to get external class
                    txtClassification.Text = gf_GetClassification(ls_Return.Trim, ls_ProjID, ls_EmpID)
                End If
            Else
                txtClassification.Text = ls_Return
            End If
        End If

        'If this is a new record and is being edited by the owner of time record 
        'Ensure that chkApprove is available but unchecked 
        If (Session("TCViewMode") & "".ToString()).ToUpper() = "NEW" Then
            ' In NEW mode with security on, an owner who may not approve their own time gets
            ' chkApproved cleared and disabled; both sides of And are always evaluated.
            If Session("gb_SecurityOn") = True Then
                If ls_EmpID.ToUpper = Session("gs_UserID").ToString.ToUpper And Session("gi_TEAllowApproveOwnTime") = False Then
                    chkApproved.Checked = False
                    chkApproved.Enabled = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' LoadComplete runs after the postback event handlers, so validation sees the values they set.
    ''' </summary>
    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        'Validate the Popup Ctrl Entries
        fp_ValidateEntry()
    End Sub

#End Region


End Class
