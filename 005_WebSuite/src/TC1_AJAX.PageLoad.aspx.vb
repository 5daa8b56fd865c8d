' Serves the load of an AJAX time-card page. Every request first checks that the stored session ID
' matches and that time-card permission is granted, and stops the response if either fails. It
' then points a data-table helper at Access or SQL and maps the two ID text boxes to employee and
' project according to the view-by choice. A first load, or a load after session expiry, clears
' cached lookup tables and earlier AJAX state in Session, reads settings and security, builds the
' default query pieces, reloads the lookup tables into Session and applies dashboard, invoice,
' operation and reminder requests from the query string. A postback restores the project name and
' can replay a search. fp_ValidateEntry registers client script that locks editing for billed or
' AP-linked entries.
#Region "Namespaces"
Imports System
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports WebSuite.BQWEBAPP
Imports WebSuite.AJAXEngine
Imports System.Globalization
Imports Microsoft.Exchange.WebServices.Data
Imports System.Security.Principal
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports Microsoft.VisualBasic
Imports System.Web.UI.Page
#End Region

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

#Region "Page Load"
    ''' <summary>
    ''' Session and ViewState carry all state between this handler and the helpers it calls. An
    ''' error handler is installed only on the first-load path, so on a postback any error
    ''' propagates instead of being logged.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Dim lapsTime As String = ""
        Dim monthName As String = ""
        Dim yearName As String = ""

        Session("Timercount") = Now
        gp_HandleSessionTimeout(ViewState)
        ' Response.End stops the page, so nothing below runs for an expired session. Because the
        ' comparison is late-bound, a missing Session("ID") compares as an empty string and never
        ' equals the non-empty SessionID, so it counts as expired.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' A missing permission key converts to False in this late-bound comparison, so it blocks
        ' the page just like an explicit False.
        If Session("MainSecurity_TC") = False Then
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        Session("IS_FRMTC1_LOADED") = True
        lblProjectName.Text = Session("gs_Project_CusLabels_0") & " Name:"
        lblActivityID.Text = Session("Activity_CustomLabel") & ":"


        ' Only "JET", in any letter case, selects the Access database type. Every other provider
        ' value selects SQL.
        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            obj_GetDataTable = New GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            obj_GetDataTable = New GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        'Temporary assignment of empId and projId for table fetch
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            ' View-by index 0 (employee) and index 2 (the item labelled for vendors) keep the
            ' employee ID in txtEmpProj and the project ID in txtEmpProj2. Index 1 (project) swaps
            ' the two boxes.
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj2.Text
        Else
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj2.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj.Text
        End If
        txtDecPlaces.Value = HttpContext.Current.Session("DecimalPlacesForAmounts")

        gp_AddGlobalClientVar(Page)
        ' Both flags are reset on every load as the string "False". Late-bound comparison treats
        ' that string as the Boolean False, so the checks further down still work until the
        ' submitted-time path stores True.
        ViewState("DashBoard_ShowSubmittedTime") = "False"
        ViewState("FromSearch") = "False"

        ' This block runs on a first load and also on a postback after the session expired. Other
        ' postbacks take the Else branch near the end.
        If Not Page.IsPostBack Or Session("SessionExpired") = "True" Then
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            ' The pattern is lowered and the year is shortened for the client. For example,
            ' "M/d/yyyy" becomes "m/d/yyyy" and then "m/d/yy".
            currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            gp_FillNumofGridRowsDropdown(ddRows) 'Populate grid row dropdown with options

            gp_MessageAlert(3, Page, False)

            ' Clearing the cached lookup tables makes sure they are rebuilt from the database
            ' further down, instead of carrying over from an earlier visit.
            Session("TcSVEmpVenTableAJAX") = Nothing
            Session("TcSVEmployeeTableAJAX") = Nothing
            Session("TcSVVendorTableAJAX") = Nothing
            Session("TcSVProjectTableAJAX") = Nothing
            Session("TcSVActivityTableAJAX") = Nothing
            Session("TcSVIncomeExpenseAccountTableAJAX") = Nothing


            ' The last-AJAX values are cleared so that this load does not start from an earlier
            ' visit's selection.
            Context.Session("LastAjaxSenderID") = Nothing
            Context.Session("LastAjaxEmployeeID") = Nothing
            Context.Session("LastAjaxProjectID") = Nothing
            Context.Session("LastAjaxFilterOn") = Nothing
            Context.Session("LastAjaxActivityID") = Nothing
            Context.Session("gs_ProjManagerFilter") = Nothing

            hdnIsLocked.Value = False
            ' Labels and captions are filled only when the session has not expired. An
            ' expired-session load skips this UI setup.
            If Session("SessionExpired") = "False" Then
                lblCompany.Text = Session("CoName")
                Session("ReturnURL") = "TimeExpense/TC1_ajax.aspx"
                cmbViewBy.Items(0).Text = Session("gs_Employee_CusLabels_0")
                cmbViewBy.Items(1).Text = Session("gs_Project_CusLabels_0")
                cmbViewBy.Items(2).Text = Session("VNDRCustonLabel")
                chkFlag1.Text = Session("TECustomLabelFlag1")
                chkFlag2.Text = Session("TECustomLabelFlag2")
                chkFlag3.Text = Session("TECustomLabelFlag3")
                'Setting controls styles for mac browser.
                fp_ControlStylesforMAC()
            End If


            Session("TCViewMode") = "View"
            Session("ReturnURL") = "TimeExpense/TC1_AJAX.aspx"

            fp_GetTimeCardUserSecurity(Session("gs_UserID"))
            fp_GetOtherSettings()
            fp_GetCustomLabelAndTypes_CustomFields()

            If Session("SessionExpired") = "False" Then
                PopulateStartTimeAndEndTimeCombos(ddStartTime, ddStopTime, Session("SSTimeIncr"), True)
            End If

            ' gs_EmpFilter, built here, is appended to the default query below and also passed to
            ' the data-table helper.
            fp_BuildEmpMgrFilterString()
            If Session("gi_TEAllow_RUD_ProjMgrOnly") Then
                ' The filter keeps only entries that the user owns or that belong to a project the
                ' user manages. Single quotes are doubled so the ID stays inside the SQL literal,
                ' so "ab'c" becomes 'ab''c'.
                Session("gs_ProjManagerFilter") = " AND (TimeEntry.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR Project.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            Dim b_UseFilters As Boolean = chkFilters.Checked
            Session("TCSV_Select") = ff_GetSelectQueryPart("LOAD")
            ' The default WHERE matches only entries with an empty EmployeeID. As a result, the
            ' initial query selects no real employee's time.
            Session("TCSV_Where") = " WHERE TimeEntry.EmployeeID = '' "
            ' The order of the pieces matters. Both filters start with " AND", so they must follow
            ' the WHERE clause and come before the ORDER BY text.
            Session("TCSV_sSQL") = Session("TCSV_Select") &
                                   Session("TCSV_Where") &
                                   Session("gs_EmpFilter") &
                                   Session("gs_ProjManagerFilter") &
                                   Session("TCSV_OrderBy") & ";"

            Session("TCSV_CurrentProjectID") = ""
            Session("TCSV_CurrentEmployeeID") = ""
            Session("TCSV_CurrentActivityID") = ""

            If Session("SessionExpired") = "False" Then

                gp_FillDateRangeOptionsTimeExp(cmbPeriod)
                gp_FillTimeExpenseMoreFiltersOptions(ddApplyFilters, "TE")
                fp_GetLastUserInfo()
                fp_ControlAttributes()

                ' A system-wide DoNotShowTotalsSys of True hides the totals panel and disables its
                ' checkbox. Otherwise the checkbox alone decides whether the panel shows.
                If Session("DoNotShowTotalsSys") IsNot Nothing Then
                    If Session("DoNotShowTotalsSys") = True Then
                        chkShowTotals.Enabled = False
                        chkShowTotals.Checked = False
                        pnlTotal.Style("visibility") = "hidden"
                        pnlTotal.Style("display") = "none"
                        lblQuickEntry.Style("top") = "99px"
                    Else
                        If chkShowTotals.Checked = True Then
                            pnlTotal.Style("visibility") = "visible"
                            pnlTotal.Style("display") = "block"
                        Else
                            pnlTotal.Style("display") = "none"
                        End If
                    End If
                Else
                    If chkShowTotals.Checked = True Then
                        pnlTotal.Style("visibility") = "visible"
                        pnlTotal.Style("display") = "block"
                    Else
                        pnlTotal.Style("display") = "none"
                    End If
                End If

                ' A hidden grid hides the totals panel no matter what was decided above.
                If gridTE.Visible = False Then
                    pnlTotal.Style("visibility") = "hidden"
                End If

            End If

            Session("TCSV_ReFillDDs") = True
            Session("TCSV_LastProjectID") = ""
            Session("TCSV_LastEmployeeID") = ""
            Session("TCSV_LastActivityID") = ""

            ' The employee and project mapping is applied again so the helper sees the text box
            ' values as they stand after the setup calls above.
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                obj_GetDataTable.CurrentEmployeeID = txtEmpProj.Text
                obj_GetDataTable.CurrentProjectID = txtEmpProj2.Text

            Else
                obj_GetDataTable.CurrentEmployeeID = txtEmpProj2.Text
                obj_GetDataTable.CurrentProjectID = txtEmpProj.Text
            End If

            obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
            obj_GetDataTable.EmpFilter = Session("gs_EmpFilter")
            obj_GetDataTable.FiltersONOFF = chkFilters.Checked
            obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            ' When no limit is stored in Session, the lookups are capped at 1000 records.
            If Session("MaximumRecords") IsNot Nothing Then
                obj_GetDataTable.MaximumRecords = Session("MaximumRecords")
            Else

                obj_GetDataTable.MaximumRecords = 1000
            End If


            ' The project ID box depends on the view: txtEmpProj in project view, txtEmpProj2
            ' otherwise. When that box is empty, project control defaults to on.
            If cmbViewBy.SelectedIndex = 1 Then
                If txtEmpProj.Text <> "" Then
                    Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim, Session("cnGlobal"))
                Else
                    Session("UseProjectCtrl") = True
                End If
                chkMatchByName.Visible = False
            Else
                If txtEmpProj2.Text <> "" Then
                    Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj2.Text.Trim, Session("cnGlobal"))
                Else
                    Session("UseProjectCtrl") = True
                End If
            End If
            obj_GetDataTable.ProjectControl = CBool(Session("UseProjectCtrl"))
            obj_GetDataTable.SkipEmployeeControl = CBool(Session("giTE_SkipEmployeeControl"))
            obj_GetDataTable.ProjectControlOnEmployeeControl = CBool(Session("giTE_ApplyPConEC"))
            obj_GetDataTable.GetAllEmployeeData = CBool(Session("giTERUDNUrTEs"))
            obj_GetDataTable.EmployeeManagerSecurity = CBool(Session("gi_TEAllow_RUD_EmpMNGR"))
            obj_GetDataTable.ProjectManagerSecurity = CBool(Session("gi_TEAllow_RUD_ProjMgrOnly"))
            ' This reads the same account-display setting that was put into hdnAcctDisplayType
            ' above.
            obj_GetDataTable.AccountDisplayType = gf_GetSettings(Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Session("gs_UserID").ToUpper, False)

            ' Each lookup table is cached in Session. Only the EmpVen and Projects tables receive
            ' the current view index. The others pass 999 in its place.
            Session("TcSVEmpVenTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True)
            Session("TcSVEmployeeTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Session("TcSVVendorTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Session("TcSVProjectTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True)
            Session("TcSVActivityTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Session("TcSVIncomeExpenseAccountTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            'Eq-849 Added the project name table details into session
            Session("TcSVProjectNameTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "ByProjectName", 999, True)

            If Session("SessionExpired") = "False" Then
                'set Today's Date
                On Error Resume Next

                txtTEDate.Text = Session("UserLocaleTodayDate")

                'If user did not set both Date From and Date To, then copy creatDate to both.
                If txtDateFrom.Text = String.Empty Then txtDateFrom.Text = Date.Now.ToShortDateString
                If txtDateTo.Text = String.Empty Then txtDateTo.Text = Date.Now.ToShortDateString
                ' Past the dates, a failing step of the first load is logged (below), and the load
                ' goes on with the next step.
                On Error GoTo lbl_LoadError

                ' Every action link is enabled first, so that setSecurity then decides which links
                ' stay enabled.
                lnkCancelAll.Enabled = True
                lnkDelete.Enabled = True
                lnkSubmit.Enabled = True
                lnkPrint.Enabled = True
                lnkUpdate.Enabled = True
                lnkSave.Enabled = True

                setSecurity()

                ' This is the submitted-time view. It marks the dashboard flag, takes the employee
                ' ID from the query string when one is given, and filters to entries the current
                ' user approved. Refresh is then done through lnkRefresh_Click further down
                ' instead of fp_Refresh.
                If Session("ShowSubmitted") = True Then
                    ViewState("DashBoard_ShowSubmittedTime") = True
                    If Request.QueryString("ShowSubmittedEmpID") IsNot Nothing AndAlso Request.QueryString("ShowSubmittedEmpID") <> "" Then
                        Session("ShowSubmittedEmpID") = Request.QueryString("ShowSubmittedEmpID")
                    End If

                    If Session("ShowSubmittedEmpID") <> "" AndAlso Session("ShowSubmittedEmpID").ToString().Length > 0 Then
                        Dim flgSubmit As Boolean = False
                        ' An employee flagged isSub opens in the vendor-labelled view (index 2).
                        ' Other employees open in the employee view.
                        flgSubmit = gf_ExecuteQueryScalar("SELECT isSub FROM Employee WHERE EmployeeID='" & Replace(CStr(Session("ShowSubmittedEmpID")), "'", "''") & "';", Session("cnGlobal"))
                        If (flgSubmit = True) Then
                            cmbViewBy.SelectedIndex = 2
                        Else
                            cmbViewBy.SelectedIndex = 0
                        End If
                        ' Only the ID before the " |. " separator is kept, matching the ProjectID
                        ' + ' |. ' + ProjectName format. For example, "E01 |. Name" gives "E01".
                        txtEmpProj.Text = Split(Session("ShowSubmittedEmpID"), " |. ")(0)
                    ElseIf (CStr(Session("ShowSubmittedProjectID") & "").ToString().Length > 0) Then
                        cmbViewBy.SelectedIndex = 1
                        txtEmpProj.Text = Split(Session("ShowSubmittedProjectID"), " |. ")(0)
                    End If

                    Session("ApprovedBy") = " AND TimeEntry.ApprovedBy='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' "

                    cmbPeriod.SelectedValue = "All"

                    If Session("SelectSubmittedFilter") IsNot Nothing Then
                        ddApplyFilters.SelectedValue = Session("SelectSubmittedFilter")
                    Else
                        ddApplyFilters.SelectedValue = "Submitted"
                    End If
                    ' The stored IDs are cleared so the submitted-time request applies only to
                    ' this one load.
                    Session("ShowSubmittedEmpID") = ""
                    Session("ShowSubmittedProjectID") = ""
                End If
                ' A request that came from the invoice details page always opens in project view.
                If Me.Page.Request.UrlReferrer IsNot Nothing AndAlso Me.Page.Request.UrlReferrer.ToString.Contains("InvoiceDetails.aspx") Then
                    Session("CalledFromInvoiceDetails") = True
                    cmbViewBy.SelectedIndex = 1
                Else
                    Session("CalledFromInvoiceDetails") = False
                End If
                If ViewState("DashBoard_ShowSubmittedTime") = False Then
                    fp_Refresh(0)
                End If
                ' --- Force Add New
                If lnkNew.Enabled = True Then
                    ' The handler is called directly, so a first load opens a new entry whenever
                    ' the New link is still enabled after the security setup.
                    lnkNew_Click(lnkNew, Nothing)
                End If
                ' The memo-on-invoice option defaults to "-1" and the memo-on-journal option
                ' defaults to "0" when they are not set.
                chkMemoOnInvoice.Checked = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False)
                chkMemoOnJournal.Checked = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False)

                If Request.QueryString("operation") IsNot Nothing Then
                    If Request.QueryString("operation").ToString.ToUpper() = "SELECTENTRY" Then
                        FillTimeEntryDetails("SELECTENTRY")
                        fp_ControlAttributes()
                        ' Exit Sub here also skips hiding the edit panel, resetting NewEntry and
                        ' everything after this branch, including the paste-special and reminder
                        ' handling.
                        Exit Sub
                    End If
                End If
                If Request.QueryString("Success") IsNot Nothing AndAlso Request.QueryString("Success") = "True" Then
                    If Request.QueryString("WorkFlowAction") IsNot Nothing AndAlso Request.QueryString("WorkFlowAction") <> "" Then
                        ' JavaScriptStringEncode escapes the query-string text so it stays inside
                        ' the quoted JavaScript argument.
                        Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Selected Entry(s) " & HttpUtility.JavaScriptStringEncode(Request.QueryString("WorkFlowAction")) & "','MID'); </script>")
                    End If
                End If
                fp_HideEditPanel(True)

            End If
            ' Only the first-load path resets NewEntry. A postback reads it to decide whether the
            ' lock image is hidden.
            Session("NewEntry") = False
        Else
            If Session("NewEntry") = True Then
                ImgCover.Visible = False 'Hide the Locked Image when new entry
            End If
            ' The project name is read straight from the posted form data.
            txtProjectName.Text = Request.Form.Item("txtProjectName")
            ' postEventSourceID is the page's event-target form field. A client post whose target
            ' is "cmdSearch_Click" runs the search handler directly.
            If (Request.Form(postEventSourceID) IsNot Nothing AndAlso Request.Form(postEventSourceID) = "cmdSearch_Click") Then
                cmdSearch_Click(Nothing, Nothing)
            End If
        End If

        ' This runs on every load that reaches this point, whether it is a first load or a
        ' postback.
        fp_GetCurrentIDs()

        fb_ApplyToBHoursOnly = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_B_HOURS_ONLY", "0", False, "", False)
        fb_EvaluateTEBillableOnly = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_EVALTEBILLABLEHRSONLY", "-1", False, "", False)

        ' Get Current Sessions Global Settings on TimeCard Entry forms and  
        'Save Global Settings in Separate Sessions to keep them consitent untill a Save
        Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL") = CBool(gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_IGNORE_OT", "0", False, "", False))
        Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL_GlobalSettings") = Session("IGNORE_OTRatesFor_COMP_VAC_SICK_HOL")

        LnkPasteSpecial.Enabled = False
        ' Any value other than Nothing triggers the paste, even an empty string. "" fails the
        ' first test, but Not IsNothing is True. Nothing fails both tests. The key is cleared
        ' afterwards, so the paste runs only once.
        If Session("pastespecial_okdetails") <> "" Or Not (IsNothing(Session("pastespecial_okdetails"))) Then
            fbCopyAsIs = False
            fp_PasteTEntries(Nothing)
            Session("pastespecial_okdetails") = Nothing
        End If
        LnkPaste.ToolTip = "Copy selected entries"
        ' The quick-entry controls take their enabled state from the matching main controls.
        chkQEApprove.Enabled = chkApproved.Enabled
        chkQEBillable.Enabled = chkBillable.Enabled
        btnQEAdd.Enabled = lnkNew.Enabled

        ' Submitted-time mode refreshes here, instead of through the fp_Refresh call skipped
        ' earlier.
        If ViewState("DashBoard_ShowSubmittedTime") = True Then
            lnkRefresh_Click(Nothing, Nothing)
        End If

        If Not Page.IsPostBack Or Session("SessionExpired") = "True" Then
            'Reminder's Logic-----------------------------
            If Not Request.QueryString("FromReminders") Is Nothing AndAlso Request.QueryString("FromReminders") = "true" Then
                ' The view is changed and its handler runs before the ID is set and its handler
                ' runs. The ID box is then read under the view the reminder asked for.
                cmbViewBy.SelectedValue = Request.QueryString("viewBy")
                cmbViewBy_SelectedIndexChanged(Nothing, Nothing)
                txtEmpProj.Text = Request.QueryString("id")
                txtEmpProj_TextChanged(Nothing, Nothing)
                ' An unsubmitted-time reminder selects the "Un-Submitted" filter, and a time-entry
                ' reminder selects "Submitted". Any other reminder type leaves the filter
                ' unchanged.
                If Request.QueryString("reminder").ToString.ToUpper() = "UNSUBMITTEDTIMEENTRY" Then
                    ddApplyFilters.SelectedValue = "Un-Submitted"
                ElseIf Request.QueryString("reminder").ToString.ToUpper() = "TIMEENTRY" Then
                    ddApplyFilters.SelectedValue = "Submitted"
                End If
                lnkRefresh_Click(Nothing, Nothing)
            End If
            'End Reminder's Logic-------------------------
        End If
        ' Exit Sub keeps the normal path from falling into the error label.
        Exit Sub
lbl_LoadError:
        ' The error is logged without being rethrown. Resume Next continues at the statement after
        ' the one that failed, so once the handler is set the rest of the load still runs.
        gp_LogExceptionHandler(Err.GetException(), False, "")
        Resume Next
    End Sub
    ''' <summary>
    ''' Applies the client-side lock for the selected entry. An entry linked to AP takes precedence
    ''' over billed entries. If billed editing is allowed but updates are not, no script is
    ''' registered. All branches share the "Alert1Message" key, so only one script with that key is
    ''' registered for this page type.
    ''' </summary>
    Private Sub fp_ValidateEntry()
        'PR-432 Timecard enteries are editable in TRP Time Card entry screen
        If ViewState("TELinkedToAP") = True Then
            Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('LinkedToAP'); </script>")
        ElseIf hdnisBilledSelected.Value = "True" Then
            ' When billed edits are not allowed, Update is disabled and attachments stay
            ' available, and the client disables every element.
            If Session("gi_TEAllowBilledEdit") = False Then
                lnkUpdate.Enabled = False
                lnkAttachFiles.Enabled = True
                Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('Disable All'); </script>")
            ElseIf Session("giTEAllowUpdate") = True Then
                lnkUpdate.Enabled = True
                lnkAttachFiles.Enabled = True
                Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry(''); </script>")
            End If

        End If
    End Sub

#End Region

End Class
