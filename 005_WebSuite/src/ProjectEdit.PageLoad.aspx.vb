Imports System.Data.OleDb
Imports BQA.CLS
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Runs on every request. It first checks the session and the main project permission, and
    ''' either can end the response. It reloads settings and security when the session was renewed,
    ''' and does the full setup on first load. Postbacks only handle pending work. Add-new button
    ''' states, contract-type field visibility and session hand-off values are then set on every
    ''' request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim I As Integer = 0
        ' A stored session ID that differs from the current one means the session was renewed. The
        ' project mode is restored from the copy that the end of each load writes to ViewState,
        ' and a flag is set so the project settings are loaded again further down.
        If Not Session("ID") = Session.SessionID Then
            Session("ProjectMode") = ViewState("ProjectOPMode")
            ViewState("ProjectSessionRenew") = "True"
        End If

        ' The session-ID check below runs after this call, so it sees whatever this call leaves in
        ' Session.
        gp_HandleSessionTimeout(ViewState)

        If Not Session("ID") = Session.SessionID Then
            ' A session ID that still does not match after timeout handling ends the request with
            ' the expiry message. Response.End stops the rest of the page lifecycle, so nothing
            ' below runs.
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ''rev 90193 - if project security is not given,then blocking the project open
        If Session("MainSecurity_PROJECT") = False Then
            ' Users without main project security get only the permission message, and
            ' Response.End stops all further processing.
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Copies the session's decimal-place setting for amounts into the page on every request.
        txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")

        ' Hiding through CSS visibility instead of Visible=False keeps the control rendered, so
        ' its value still posts back with the form.
        txtpnl.Style.Add("visibility", "hidden")

        ' Reset to "0" on every request, postbacks included.
        txtTemp.Text = "0"
        txtTemp.Style.Add("visibility", "hidden")
        txtRulesPanelFlag.Style.Add("visibility", "hidden")

        gp_AddGlobalClientVar(Page)
        ' After a session renewal, settings, security and custom labels are loaded into the new
        ' session once. The flag is then set back to "False" so later requests skip this block.
        If ViewState("ProjectSessionRenew") = "True" Then
            ''To place the calls for getting all project settings for each session renew
            Call fp_GetProjectSettings()
            Call fp_GetProjectSecurity(Session("gs_UserID").ToString)
            Call fp_GetClientSecurity(Session("gs_UserID").ToString)
            Call fp_ImplementProjectSecurity()
            Call fp_GetProjectCustomLabel()
            ViewState("ProjectSessionRenew") = "False"
        End If
        If Not Page.IsPostBack Then
            ' The filter switch is a per-user setting. When it is on, the table is populated here,
            ' and it may be populated again below when dblPostBack is not set.
            chkFilters.Checked = CType(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FILTER_SWITCH_PROJECT", "0", True, Session("gs_UserID").ToString, False), Boolean)
            If chkFilters.Checked Then
                fp_PopulateAjaxTable(False)
            End If
            ' The short date pattern is lowercased and its four-digit year is shortened. For
            ' example, "M/d/yyyy" becomes "m/d/yy".
            currentDateCulture.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateCulture.Value = currentDateCulture.Value.Replace("yyyy", "yy")
            ' The date range options must be filled before fp_GetProjectSettings, because that
            ' method selects the saved filter by its text in this dropdown.
            gp_FillDateRangeOptions(ddDateRange)
            ' These default bounds are overwritten by fp_GetProjectSettings below whenever it
            ' succeeds, because it writes the from and to dates from the saved filter.
            txtFromDate.Text = gf_ConvertDateToString("1", "1", "1970")
            txtToDate.Text = gf_ConvertDateToString("1", "1", "2099")
            ''To place the calls for getting all project settings for each page refresh
            Call fp_GetProjectSettings()
            Call fp_GetProjectSecurity(Session("gs_UserID").ToString)
            Call fp_GetClientSecurity(Session("gs_UserID").ToString)
            Call fp_ImplementProjectSecurity()
            Call fp_BindAccountCombo()
            gp_FillClassList(ddClassList, False)
            ' Each first load starts the grid in ascending order.
            Session("pfs_LastSortOrder") = "ASC"

            If Not Session("dblPostBack") Then
                fp_PopulateAjaxTable(False)
            End If

            ' Custom labels must be loaded before the label texts below are built from the session
            ' values they set.
            Call fp_GetProjectCustomLabel()
            Call proFillLstGroup()
            ''Following function added here will fill the various groups available,into a new independent multiselect dropdown
            Call fp_FillProjGroups()
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")

            lnkBudget.Text = Session("Budget_CustomLabel") & ":"
            lnkEstimate.Text = Session("Estimate_CustomLabel") & ":"
            Label14.Text = Session("Client_CustomLabel") & ":"

            ' The attachment-link captions use the module custom labels kept in session.
            chkTElnkInv.Text = "Link " & Session("TECustomLabel") & " Attachments to Invoices"
            chkELlnkInv.Text = "Link " & Session("ELCustomLabel") & " Attachments to Invoices"

            Call fp_HideShowControls()

            ' The page defaults to project-level display. The phase code, phase box and phase
            ' label are hidden.
            lblID.Visible = True
            lblProject.Visible = True
            btnCreatePhase.Visible = True

            lblProjCode.Visible = False
            txtPhase.Visible = False
            lblProjPhase.Visible = False

            Call fp_PopulateCombos()

            ' A ProjectID parameter means an existing project is edited. Without one, the page
            ' prepares a new project through fp_ClickNew.
            If Request.Params("ProjectID") <> Nothing Then
                fs_projectLevel = gf_GetLevelOfProject(Request.Params("ProjectID").ToString.Trim)

                ' Stored in a hidden field so the phased/non-phased state is available in the
                ' page.
                fb_HasProjectPhases = fp_HasPhases()
                hdnIsPhasedProject.Value = fb_HasProjectPhases

                ' For projects with phases, the root project ID is kept as both the next and the
                ' root project before phase navigation is initialised.
                If gf_NumberOfPhasesInProject(Request.Params("ProjectID").ToString.Trim) > 0 Then

                    ViewState("NextProject") = Request.Params("ProjectID").ToString.Trim()
                    ViewState("RootProject") = ViewState("NextProject")

                    Call InitialiseNavigatePhases(Request.Params("ProjectID").ToString.Trim, True)
                End If

                ''Saving the display settings of the grid
                If Request.Params("pRowindex") <> Nothing Then

                    ' Grid position from the calling list is kept so it can be restored.
                    ' Integer.Parse throws on a non-numeric value, and no handler surrounds this
                    ' step.
                    ViewState("rowIndex") = Integer.Parse(Request.Params("pRowindex"))
                    If Request.Params("RowIndexForSelection") IsNot Nothing Then
                        ViewState("RowIndexForSelection") = Integer.Parse(Request.Params("RowIndexForSelection"))
                    End If
                    ViewState("CurrentPageNo") = Request.Params("CurrentPageNo")

                End If
                gp_GetLstGroup(Request.Params("ProjectID").ToString.Trim, "Project", lstGroups)
                ' Loads the project record into the controls. The hidden "previous" values that
                ' follow are captured only after this, so they hold the loaded values.
                fp_ProcessControlData(True, True, Request.Params("ProjectID").ToString.Trim, False)

                'To store the last value that was set by the user before the screen posts back to refresh the total of contract amount accordingly
                ContractAmountValue.Value = txtContractAmt.Text
                ' The previous contract type and status are kept so a later postback can compare
                ' them with the user's new selection.
                hdnPrevContractType.Value = cmbContractType.SelectedValue
                hdnPrevProjectStatus.Value = cmbStatus.SelectedValue

                txtName.Focus()
                '2874 - code added to show popup after ajax call
                imgGroups.Attributes.Add("onclick", "javascript:document.getElementById('txtProjGrp').value='';gf_showHidePannel('" + PnlProjectGroups.ID + "','200','92')")
                ' The Memorize link appears only when the user holds the memorized-invoice
                ' permission.
                lnkMemorize.Visible = gf_GetSingleSecuritySetting(SecurityModuleID.MemorizedInvoices, 1)
                ' The cumulative-data option only makes sense for phased projects, so it is hidden
                ' and disabled otherwise.
                If fb_HasProjectPhases = False Then
                    chkCumulativeData.Enabled = False
                    chkCumulativeData.Visible = False
                End If
                ' The billing schedule is disabled for all four recurring contract types.
                If cmbContractType.SelectedValue = "Recurring" OrElse cmbContractType.SelectedValue = "Recurring With Cap" OrElse cmbContractType.SelectedValue = "Recurring + Expense" OrElse cmbContractType.SelectedValue = "Recurring + Hourly" Then
                    imgBillingSchedule.Enabled = False
                End If
                ' The loaded client and manager are kept so later changes can be detected against
                ' them.
                hdnPrevClient.Value = txtClientAjax.Text
                Call RetainOldInvTemplateValues()
                hdnOldMangerID.Value = txtMangr.Text
            Else
                ' For a new project, New is disabled because the page is already in add mode. The
                ' groups popup and Memorize link are removed because there is no saved project
                ' yet.
                fp_ClickNew()
                ContractAmountValue.Value = txtContractAmt.Text
                lnkNew.Enabled = False
                imgGroups.Attributes.Remove("onclick")
                lnkMemorize.Visible = False
            End If
            ' These steps run for both new and existing projects, after the project data has been
            ' loaded.
            Call fp_ControlAttributes()
            Call fp_EnableDisableControls()
            Call fp_RefreshProjectTotals()
            Call Chk_Auto_Inc()

            ' Terms and currency lists are filled only when nothing is selected after loading, so
            ' a value set from the project record is not replaced.
            If ddProjectTerm.SelectedValue = "" Then
                gp_FillTermsCombo(ddProjectTerm, False, True)
            Else
                ''do nothing
            End If

            If ddProjectCurrency.SelectedValue = "" Then
                gp_FillCurrencyCombo(ddProjectCurrency)
            Else
                ''do nothing
            End If

            Call fp_FillClientContactDropdown()
            Call fp_GetAttachmentsAndTasksCount()
            ' The loaded status is stored in session for use outside this load.
            Session("ProjectStatus") = cmbStatus.SelectedValue

            ''To handle naviagtion from reminders module (clicking on alerts module will nav to eithere invoice,ret,estimate
            '' or project screen)
            If Request.QueryString("FromReminders") IsNot Nothing AndAlso Request.QueryString("FromReminders") = "true" Then

                ' A retainage reminder opens the billing tab: panel "2" with btnBilling as the
                ' current tab. The script is then called with true.
                If Request.QueryString("isRetReminder") IsNot Nothing AndAlso Request.QueryString("isRetReminder") = "true" Then
                    txtpnl.Text = "2"
                    hdnCurrentTab.Value = "btnBilling"
                    ' Both branches register under the same key, and they are exclusive, so only
                    ' one startup script is emitted per request.
                    Page.ClientScript.RegisterStartupScript(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> fp_AddLeftMarginToMainDiv(true); </script>")
                Else
                    Page.ClientScript.RegisterStartupScript(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> fp_AddLeftMarginToMainDiv(); </script>")
                End If
            End If
            ' Stores the notes count for the project shown in lblID.
            ViewState("NotesText") = gf_GetNotesCount(lblID.Text, enTables.Projects)
        Else

            ' On postback, any pending clone ID is cleared.
            If Session("NewPCloneID") <> "" Then
                Session("NewPCloneID") = ""
            End If

            ' When the hidden flag reads "True", the project is saved first and contract amounts
            ' and percentages are then recalculated from the saved data.
            If hdnContractAmountPhaseChanged.Value = "True" Then
                fp_Update()
                fp_RecalcContractAmountsAndPercentages()
            End If

            If Not Session("dblPostBack") Then
                fp_PopulateAjaxTable(False)
            End If

        End If
        ' Runs on every request, postbacks included.
        lnkClone.ToolTip = "Clone Current " & Session("gs_Project_CusLabels_0") & ""
        ' Add-new buttons follow main module security. Except for client, the add-new rights
        ' cached by fp_GetProjectSecurity also apply. If main security is True but add-new is
        ' False, the first branch matches and the button stays disabled.
        If Session("MainSecurity_CLIENT") = False Then
            cmdAddNewClient.Enabled = False
        ElseIf Session("MainSecurity_CLIENT") = True Then
            cmdAddNewClient.Enabled = True
        End If
        If Session("MainSecurity_SFS") = False Or Session("AllowAddNew_SFS") = False Then
            cmdAddNewSFS.Enabled = False
        ElseIf Session("MainSecurity_SFS") = True Then
            cmdAddNewSFS.Enabled = True
        End If
        If Session("MainSecurity_EFS") = False Or Session("AllowAddNew_EFS") = False Then
            cmdAddNewEFS.Enabled = False
        ElseIf Session("MainSecurity_EFS") = True Then
            cmdAddNewEFS.Enabled = True
        End If
        If Session("MainSecurity_BUDGET") = False Or Session("AllowAddNew_Budget") = False Then
            cmdAddNewBudget.Enabled = False
        ElseIf Session("MainSecurity_BUDGET") = True Then
            cmdAddNewBudget.Enabled = True
        End If
        If Session("MainSecurity_ESTIMATE") = False Or Session("AllowAddNew_Estimate") = False Then
            cmdAddNewEstimate.Enabled = False
        ElseIf Session("MainSecurity_ESTIMATE") = True Then
            cmdAddNewEstimate.Enabled = True
        End If
        ' "Cost + Fixed Fee" shows the fixed fee amount. "Cost + Percentage" shows the percentage
        ' box together with the fixed fee label. Any other type hides all four controls.
        If cmbContractType.SelectedValue = "Cost + Fixed Fee" Then
            lblPercent.Visible = False
            txtFixedFeePercentage.Visible = False
            lblFixedFee.Visible = True
            txtFixedFee.Visible = True
        ElseIf cmbContractType.SelectedValue = "Cost + Percentage" Then
            txtFixedFee.Visible = False
            lblPercent.Visible = True
            lblFixedFee.Visible = True
            txtFixedFeePercentage.Visible = True
        Else
            lblPercent.Visible = False
            lblFixedFee.Visible = False
            txtFixedFee.Visible = False
            txtFixedFeePercentage.Visible = False
        End If

        Try

            Dim strQuery As String = "SELECT COUNT(*) FROM ProjectJournal WHERE ProjectID = '" & Replace(Request.Params("ProjectID"), "'", "''") & "'"
            I = gf_ExecuteQueryScalar(strQuery, Session("cnGlobal"))

        Catch ex As Exception

        End Try

        ' The view-by values and return URL are left in session for screens opened from here.
        Session("ViewBYAssign") = Session("gs_Project_CusLabels_0")
        Session("Viewby") = Session("gs_Project_CusLabels_0")
        Session("ReturnURLPC") = "Project\ProjectEdit.aspx"
        ' Saved on every request so that a renewed session can restore the mode at the start of
        ' the next load.
        ViewState("ProjectOPMode") = Session("ProjectMode")
        ' When RefillClass is set, the class list is rebuilt and the project is reloaded once. The
        ' flag is then cleared so the refill does not repeat.
        If Not Session("RefillClass") Is Nothing AndAlso Session("RefillClass") = True Then
            gp_FillClassList(ddClassList, False)
            If Not Request.Params("ProjectID") Is Nothing Then
                fp_ProcessControlData(True, True, Request.Params("ProjectID").ToString.Trim, False)
            End If
            Session("RefillClass") = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets the attachment and task link tooltips from their counts. Attachments are looked up by
    ''' Session("ProjectID"), while tasks use the ProjectID query-string value, or an empty string
    ''' when it is absent.
    ''' </summary>
    Private Sub fp_GetAttachmentsAndTasksCount()
        Dim sToolTip As String
        Dim sViewTasksToolTip As String
        Dim iLevel As Integer = 3 ' projects level attachment code is = 3
        Dim sAssignedID As String = Session("ProjectID").ToString
        Dim AttachmentCount As Integer = 0
        'Get Attachemtns Count
        sToolTip = gf_GetLinkFilesCount(iLevel, sAssignedID, AttachmentCount)
        lnkAttachFiles.ToolTip = sToolTip

        'Get Tasks Count

        Dim iTaskAppliesTo As Integer = 3 ' projects level code is = 3
        Dim sTaskAssignedID As String = IIf(Request.QueryString("ProjectID") = Nothing, "", Request.QueryString("ProjectID"))
        Dim ProjTasksCount As Integer = 0
        sViewTasksToolTip = gf_GetTodoListsCount(iTaskAppliesTo, sTaskAssignedID, ProjTasksCount)
        lnkViewTasks.ToolTip = sViewTasksToolTip

    End Sub

    ''' <summary>
    ''' The task links take the opposite of the code box's enabled state.
    ''' </summary>
    Private Sub fp_EnableDisableControls()
        'Rename button then  can't change mode to add 
        If Not txtCode.Enabled Then
            lnkTasks.Enabled = True
            lnkViewTasks.Enabled = True
        Else
            lnkTasks.Enabled = False
            lnkViewTasks.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Loads per-company and per-user settings into session and fields, then restores the last
    ''' date-range filter. Any exception is swallowed, so settings read before a failure stay set
    ''' and later ones are skipped.
    ''' </summary>
    Private Sub fp_GetProjectSettings()

        Try
            Dim StartDate As DateTime
            Dim EndDate As DateTime
            Dim forcedSelection As String

            ' The stored setting is converted to Boolean for use by Chk_Auto_Inc and others.
            Session("chk_Auto_Inc_Proj_Code") = CType(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AUTO_PROJECTID", "0", False, "", False), Boolean)
            Session("pfs_OrderBy") = " ORDER BY " & gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_GRID_SORTFLD", "ProjectID", True, Session("gs_UserID") & "".ToUpper, False)
            fs_MaxRecords = CType(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MAX_RECORDS", Session("MaximumRecords"), False, "", False), Integer)
            ' Autocomplete is read only once per session, because the cached value is reused on
            ' later calls.
            If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
                Session("TURN_OFF_AUTOCOMPLETE") = CType(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper, False), Boolean)
            End If

            ' The last filter is read from settings only when it is not yet cached, with "This
            ' Year" as the default.
            If Session("LAST_FILTER_PROJECT_ACCOUNT") Is Nothing AndAlso String.IsNullOrEmpty(Session("LAST_FILTER_PROJECT_ACCOUNT")) Then
                Session("LAST_FILTER_PROJECT_ACCOUNT") = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "LAST_FILTER_PROJECT_ACCOUNT", "This Year", True, Session("gs_UserID").ToUpper, False)
            End If
            ' A custom filter is stored as "text|from|to". For example, "Custom|A|B" selects the
            ' item with text "Custom", sets the from date to A and the to date to B.
            If (Session("LAST_FILTER_PROJECT_ACCOUNT").ToString.Contains("Custom")) Then

                ''if previous selction is custom, then user entered date range
                Dim forcedSelection_arr As String()
                forcedSelection = Session("LAST_FILTER_PROJECT_ACCOUNT").ToString
                forcedSelection_arr = forcedSelection.Split("|")
                ddDateRange.SelectedIndex = ddDateRange.Items.IndexOf(ddDateRange.Items.FindByText(forcedSelection_arr(0)))
                txtFromDate.Text = forcedSelection_arr(1)
                txtToDate.Text = forcedSelection_arr(2)
            Else
                ' A named range is selected by its text. gp_selStaticDate supplies the bounds
                ' through StartDate and EndDate, which are then written into the date boxes.
                ddDateRange.SelectedIndex = ddDateRange.Items.IndexOf(ddDateRange.Items.FindByText(Session("LAST_FILTER_PROJECT_ACCOUNT")))
                gp_selStaticDate(ddDateRange.SelectedItem.Text, StartDate, EndDate)
                txtFromDate.Text = StartDate
                txtToDate.Text = EndDate
            End If

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Caches the project permissions in session. Every flag starts as True. When security is on
    ''' and the user is not SUPERVISOR, the settings string is parsed so that a 0 at an index turns
    ''' the matching flag off. Any exception leaves the flags as already set.
    ''' </summary>
    Private Sub fp_GetProjectSecurity(ByVal UID As String)
        Dim Ctr As Short
        Dim Ctr2 As Short
        Dim sSec As String
        ' Declared with upper bound 18, so there are 19 slots, indexes 0 to 18.
        Dim ModuleSec(18) As Byte 'Number of module security settings

        'Initialize ModuleSec
        For Ctr = 0 To ModuleSec.Length - 1
            ' "1" converts to the byte 1, so every setting defaults to allowed.
            ModuleSec(Ctr) = "1".ToString
        Next Ctr
        Session("AllowToUse_Proj") = True
        Session("AllowUpdate_Proj") = True
        Session("AllowDelete_Proj") = True
        Session("AllowAddNew_Proj") = True
        Session("AllowReadUpdateDeleteAll_Proj") = True
        Session("AllowGroupToUse_Proj") = True
        Session("AllowGroupUpdate_Proj") = True
        Session("AllowGroupDelete_Proj") = True
        Session("AccessToAccTab_Proj") = True
        Session("AllowSetBillingInfo_Proj") = True
        Session("AccessToDetailTab_Proj") = True
        Session("Show_Proj_History") = True
        Session("giProject_SkipEmployeeControl") = True
        Session("Show_ContractAmount") = True
        Session("Show_CostRelatedInfo") = True
        Session("AllowEditAccounts_Proj") = True
        Session("AllowEditClass_Proj") = True
        Try
            'Get Security information
            'If Current user is supervisor then Allow to use & update           
            If Session("gb_SecurityOn") = True And Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                'Get Security settings for Administration form
                sSec = gf_GetSecuritySettings(16, UID, Session("cnGlobal"), True, False)

                'Fix the user security settings to correct for the addition of Users <> group security
                sSec = sSec.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                ' Mid from position 2 with length minus 2 drops both the first and last
                ' characters. For example, "|1|0|1|" becomes "1|0|1".
                If Left(sSec, 1) = "|" Then
                    'Remove the first separator char. 
                    sSec = Mid(sSec, 2, sSec.Length - 2)
                End If

                'Extract settings from string
                For Ctr = 0 To Len(Trim(sSec)) - 1 Step 2
                    Try
                        ' Each even position holds one digit. For example, "1|0|1" yields
                        ' ModuleSec(0)=1, (1)=0 and (2)=1. A non-digit leaves the default 1. An
                        ' index past 18 throws, and the inner Try absorbs it.
                        ModuleSec(Ctr2) = "1".ToString
                    Catch ex As Exception
                    End Try

                    Try
                        ModuleSec(Ctr2) = CByte(sSec.Substring(Ctr, 1))
                    Catch ex As Exception
                    End Try
                    Ctr2 += 1
                Next

                'Cache then essential security settings
                'Main Security
                If ModuleSec(0) = 0 Then
                    Session("AllowToUse_Proj") = False 'Allow to use
                End If

                ' A user without use rights is stopped here, before any other flag is set.
                If Session("AllowToUse_Proj") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If

                If ModuleSec(1) = 0 Then
                    Session("AllowUpdate_Proj") = False 'Allow to update
                End If

                If ModuleSec(2) = 0 Then
                    Session("AllowDelete_Proj") = False 'Allow to delete
                End If

                If ModuleSec(3) = 0 Then
                    Session("AllowAddNew_Proj") = False 'Allow to add new
                End If

                If ModuleSec(4) = 0 Then
                    Session("AllowReadUpdateDeleteAll_Proj") = False 'Allow to update all
                End If

                'Group Security
                If ModuleSec(5) = 0 Then
                    Session("AllowGroupToUse_Proj") = False 'Allow to use
                End If
                If ModuleSec(6) = 0 Then
                    Session("AllowGroupUpdate_Proj") = False 'Allow to update
                End If
                If ModuleSec(7) = 0 Then
                    Session("AllowGroupDelete_Proj") = False 'Allow to delete
                End If

                'Tab Security
                If ModuleSec(9) = 0 Then
                    Session("AccessToAccTab_Proj") = False 'Access to Accounts tab 
                End If
                'billing
                If ModuleSec(10) = 0 Then
                    Session("AllowSetBillingInfo_Proj") = False 'Allow to Set billing info 
                End If

                If ModuleSec(11) = 0 Then
                    Session("AccessToDetailTab_Proj") = False 'Allow to Access Detail tab
                End If
                If ModuleSec(13) = 0 Then
                    Session("Show_Proj_History") = False 'Show Project History
                End If
                ' The BAS and LITE flavors always skip employee control. Other flavors take it
                ' from index 14, where CBool(0) is False.
                If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                    Session("giProject_SkipEmployeeControl") = True
                Else
                    Session("giProject_SkipEmployeeControl") = CBool(ModuleSec(14))
                End If

                If ModuleSec(15) = 0 Then
                    Session("Show_ContractAmount") = False 'Show Contract Amount
                End If
                If ModuleSec(16) = 0 Then
                    Session("Show_CostRelatedInfo") = False 'Show Cost Related Info
                End If

                If ModuleSec(17) = 0 Then
                    Session("AllowEditAccounts_Proj") = False 'Show Edit options for Accounts ddl box
                End If
                If ModuleSec(18) = 0 Then
                    Session("AllowEditClass_Proj") = False 'Show Edit options for Class ddl box
                End If
            End If

            'Cache non-visible security settings even though they may be allow
            Session("AllowRead_Class") = gf_GetSingleSecuritySetting(SecurityModuleID.Classes, 0)
            ' These rights are computed whether or not security is on. Page_Load reads the add-new
            ' values to enable or disable the matching add-new buttons.
            Session("AllowAddNew_SFS") = gf_GetSingleSecuritySetting(SecurityModuleID.ServiceFeeSchedule, 3)
            Session("AllowAddNew_EFS") = gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseFeeSchedule, 3)
            Session("AllowAddNew_Estimate") = gf_GetSingleSecuritySetting(SecurityModuleID.Estimate, 3)
            Session("AllowAddNew_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 3)
        Catch ex As Exception
        End Try
    End Sub

End Class
