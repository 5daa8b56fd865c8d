' Code-behind for a time card page. Its handlers react to grid paging, sorting, selection and
' deletion, to the view selector, to the filter links and to the filters checkbox, and pass the
' work to fp_ helper routines. The page and those helpers share state through Session keys: the
' current and last employee, project and activity IDs, the employee filter, the sort order, the
' view mode and cached lookup tables. cmbViewBy decides what the boxes hold: in views 0 and 2,
' txtEmpProj holds the employee and txtEmpProj2 the project, and view 1 swaps them. fp_NewTE
' clears the entry form for a new entry and then calls fp_SetStartTimeCombo, which can propose a
' start time from the employee's last stop time that day.
Imports System.Data.OleDb
Imports WebSuite.AJAXEngine
Imports WebSuite.BQENUMS

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lookup-table loader; chkFilters_CheckedChanged copies the session settings into its
    ''' properties before each GetDataTable call, because the calls depend on them.
    ''' </summary>
    Dim obj_GetDataTable As AJAXEngine.GetDataTables

    Private Sub chkFilters_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFilters.CheckedChanged
        ' Any failing statement, such as converting a missing session value, is skipped and
        ' execution continues with the next one, so some cached tables may stay Nothing.
        On Error Resume Next
        Dim chkFiltersChecked As Boolean
        chkFiltersChecked = chkFilters.Checked

        ' The cached tables are cleared first, so a load that fails leaves Nothing under its key
        ' instead of a table built under the old filter setting.
        Session("TcSVEmpVenTableAJAX") = Nothing
        Session("TcSVEmployeeTableAJAX") = Nothing
        Session("TcSVVendorTableAJAX") = Nothing
        Session("TcSVProjectTableAJAX") = Nothing
        Session("TcSVActivityTableAJAX") = Nothing
        Session("TcSVProjectNameTableAJAX") = Nothing
        Session("TcSVIncomeExpenseAccountTableAJAX") = Nothing

        obj_GetDataTable.CurrentEmployeeID = Session("TCSV_CurrentEmployeeID")
        obj_GetDataTable.CurrentProjectID = Session("TCSV_CurrentProjectID")
        obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
        obj_GetDataTable.EmpFilter = Session("gs_EmpFilter")
        obj_GetDataTable.FiltersONOFF = chkFilters.Checked
        ' Each project shows as ID and name joined by " |. ", for example "P1 |. Name";
        ' fp_GetCurrentIDs splits on "|. " to get "P1" back.
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"

        ' Falls back to 1000 rows when the session has no limit.
        If Session("MaximumRecords") IsNot Nothing Then obj_GetDataTable.MaximumRecords = Session("MaximumRecords") Else obj_GetDataTable.MaximumRecords = 1000

        ' In the project-first view, txtEmpProj holds a project ID, so project control is looked
        ' up for that project; an empty box keeps whatever UseProjectCtrl held before.
        If cmbViewBy.SelectedIndex = 1 Then
            If txtEmpProj.Text <> "" Then Session("UseProjectCtrl") = gf_IsProjectControlON(txtEmpProj.Text.Trim, Session("cnGlobal"))
        End If

        ' ProjectControl is off when UseProjectCtrl was never set.
        If Session("UseProjectCtrl") IsNot Nothing Then obj_GetDataTable.ProjectControl = Session("UseProjectCtrl") Else obj_GetDataTable.ProjectControl = False
        obj_GetDataTable.SkipEmployeeControl = Session("giTE_SkipEmployeeControl")
        obj_GetDataTable.ProjectControlOnEmployeeControl = Session("giTE_ApplyPConEC")
        obj_GetDataTable.GetAllEmployeeData = Session("giTERUDNUrTEs")
        obj_GetDataTable.EmployeeManagerSecurity = Session("gi_TEAllow_RUD_EmpMNGR")
        obj_GetDataTable.ProjectManagerSecurity = Session("gi_TEAllow_RUD_ProjMgrOnly")

        ' The employee/vendor and project tables get the view index, so their content follows the
        ' chosen view; the other four tables pass the fixed value 999.
        Session("TcSVEmpVenTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.EmpVen, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True)
        Session("TcSVEmployeeTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.Employees, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVVendorTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.Vendors, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVProjectTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.Projects, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", cmbViewBy.SelectedIndex, True)

        Session("TcSVActivityTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.Activities, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", 999, True)
        Session("TcSVIncomeExpenseAccountTableAJAX") = obj_GetDataTable.GetDataTable(BQWS_TableName.IncomeExpenseAccount, BQWS_Status.Active, BQWS_CallingPage.TimeCardPage, "", 999, True)

        ' Runs after the reload so the IDs typed in the boxes are stored as the current IDs for
        ' the next loads.
        fp_GetCurrentIDs()

    End Sub
    Private Sub lnkDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        ' An empty txtTEID means no entry is loaded in the edit panel, so there is nothing to
        ' delete and the panel stays as it is.
        If txtTEID.Text.Trim.Equals(String.Empty) Then
            Exit Sub
        Else
            fp_DeleteTE()
            fp_HideEditPanel(True)
        End If

    End Sub

    ' The grid's own delete button deletes its row the way the Delete link deletes the checked rows.
    Private Sub gridTE_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridTE.DeleteCommand
        CType(e.Item.FindControl("chkSelected"), CheckBox).Checked = True
        fp_DeleteTE()
    End Sub

    Private Sub gridTE_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridTE.SelectedIndexChanged
        FillTimeEntryDetails("")
    End Sub

    Private Sub gridTE_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridTE.PageIndexChanged
        ' SelectedIndex counts rows within the shown page, so it is cleared before moving to
        ' another page.
        gridTE.SelectedIndex = -1
        fp_Refresh(e.NewPageIndex)
    End Sub

    ' fp_Refresh builds the list query again with TCSV_OrderBy.
    Private Sub gridTE_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridTE.SortCommand
        ' A new sort replaces the previous ORDER BY rather than adding to it.
        Session("TCSV_OrderBy") = "ORDER BY " & e.SortExpression & " "
        ' Sorting always goes back to the first page.
        fp_Refresh(0)
    End Sub

    ''' <summary>
    ''' The first and second boxes change meaning with the view (employee, project or vendor
    ''' first), so both are emptied and the grid loads again for the new view.
    ''' </summary>
    Private Sub cmbViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbViewBy.SelectedIndexChanged
        txtEmpProj.Text = ""
        txtEmpProj2.Text = ""
        ' The settings are saved before the refresh so that the new view is the one kept.
        fp_SaveDisplaySettings()
        fp_Refresh(0)
    End Sub

    Private Sub lnkSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        fp_SubmitAll()
    End Sub

    ' The filter links go to the filter pages, which come back through ReturnURL; the view decides
    ' which page each box's link opens.
    Private Sub LnkEmpProjFilters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkEmpProjFilters.Click
        ' In view 1 the first box holds projects, so its link opens the project filter page;
        ' otherwise it opens the employee filter page. The second box's link does the reverse.
        fp_GoToFilter(If(cmbViewBy.SelectedIndex = 1, "ProjectBI", "Employee"))
    End Sub

    Private Sub lnkEmpProj2Filters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkEmpProj2Filters.Click
        fp_GoToFilter(If(cmbViewBy.SelectedIndex = 1, "Employee", "ProjectBI"))
    End Sub

    Private Sub lnkActivityFilters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkActivityFilters.Click
        fp_GoToFilter("Activity")
    End Sub

    Private Sub fp_GoToFilter(ByVal pFilter As String)
        ' ReturnURL and the display settings must be stored before Response.Redirect, because the
        ' redirect ends the current response.
        Session("ReturnURL") = "TimeExpense/TC1_AJAX.aspx"
        fp_SaveDisplaySettings()
        Response.Redirect("../Filters/FilterPage" & pFilter & ".aspx")
    End Sub

    ''' <summary>
    ''' Limits the list to the user's own entries when the user may not see others' time, adding
    ''' the entries of staff whose EmpManager is this user when the manager right is set (on the
    ''' dashboard's submitted list, ShowOnlyEmployee stands for the user). Missing rights show all.
    ''' </summary>
    Private Sub fp_BuildEmpMgrFilterString()
        ' Single quotes are doubled so the user ID can sit inside an SQL string literal, for
        ' example AB'C becomes AB''C.
        Dim ls_User As String = Replace(CStr(Session("gs_UserID")), "'", "''")
        ' A missing right or a True value leaves the filter empty, so no employee restriction is
        ' added.
        If Session("giTERUDNUrTEs") Is Nothing OrElse Session("giTERUDNUrTEs") = True Then
            Session("gs_EmpFilter") = ""
        ElseIf Session("gi_TEAllow_RUD_EmpMNGR") = True Then
            Dim ls_Own As String = ls_User
            ' Only the "own entries" part switches to ShowOnlyEmployee; the manager part still
            ' matches on the logged-in user.
            If Session("ShowSubmitted") = True AndAlso Session("ShowOnlyEmployee") <> "" Then ls_Own = Replace(CStr(Session("ShowOnlyEmployee")), "'", "''")
            ' For user U1 this gives " AND ((TimeEntry.EmployeeID='U1') OR (TimeEntry.EmployeeID
            ' IN ( SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='U1')) )", which is
            ' meant to follow an existing WHERE clause.
            Session("gs_EmpFilter") = " AND ((TimeEntry.EmployeeID='" & ls_Own & "') OR (TimeEntry.EmployeeID IN ( SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & ls_User & "')) )"
        Else
            Session("gs_EmpFilter") = " AND (TimeEntry.EmployeeID='" & ls_User & "') "
        End If
    End Sub

    ' The classification picker lists the classifications (list 31 of ListHandler).
    Private Sub fp_ControlAttributes()
        ' The Boolean chkFilters.Checked is joined into the script as the text True or False in
        ' the flts parameter.
        lstClassification.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=31&ReqObj=0&reqtextbxName=txtClassification&flts=" & chkFilters.Checked & "','divFullList','txtClassification');")
    End Sub

    ''' <summary>
    ''' An empty classification takes the activity's for this employee and project, else the
    ''' employee's or project's, as a change of employee or project gives it.
    ''' </summary>
    Private Sub fp_PopulateClassification()
        ' View 1 is project-first, so the employee and project IDs are read from the swapped
        ' boxes.
        Dim lb_ProjFirst As Boolean = cmbViewBy.SelectedIndex = 1
        Dim ls_EmpID As String = If(lb_ProjFirst, txtEmpProj2.Text, txtEmpProj.Text).Trim
        Dim ls_ProjID As String = If(lb_ProjFirst, txtEmpProj.Text, txtEmpProj2.Text).Trim
        ' A classification already typed is kept, and without a project nothing is looked up.
        If txtClassification.Text.Trim <> "" Or ls_ProjID = "" Then Exit Sub
        txtClassification.Text = gf_CheckSFSClassification(ls_ProjID, txtActivity.Text.Trim, ls_EmpID)
        ' The second lookup runs only when the activity-based one returns an empty string.
        If txtClassification.Text = "" Then txtClassification.Text = gf_GetClassification("", ls_ProjID, ls_EmpID)
    End Sub
    Private Sub fp_GetCurrentIDs()
        ' The previous IDs are copied to the Last keys before the boxes overwrite the Current
        ' keys, so both values stay available after this call.
        Session("TCSV_LastProjectID") = Session("TCSV_CurrentProjectID")
        Session("TCSV_LastEmployeeID") = Session("TCSV_CurrentEmployeeID")
        Session("TCSV_LastActivityID") = Session("TCSV_CurrentActivityID")

        Dim sSelText As String
        ' Views 0 and 2 read the employee from txtEmpProj and the project from txtEmpProj2; view 1
        ' reads them the other way round.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            'Project / Employee
            If Not txtEmpProj2 Is Nothing Then
                If txtEmpProj2.Text <> "" Then
                    sSelText = txtEmpProj2.Text
                    ' Text such as "P1 |. Name" keeps only "P1", with trailing spaces removed;
                    ' text without the separator is taken whole. An empty box leaves the session
                    ' ID unchanged.
                    If sSelText.IndexOf("|. ") <> -1 Then
                        Session("TCSV_CurrentProjectID") = sSelText.Substring(0, sSelText.IndexOf("|. ")).TrimEnd()
                    Else
                        Session("TCSV_CurrentProjectID") = sSelText
                    End If
                End If
            End If

            If Not txtEmpProj Is Nothing Then
                If txtEmpProj.Text <> "" Then
                    sSelText = txtEmpProj.Text
                    If sSelText.IndexOf("|. ") <> -1 Then
                        Session("TCSV_CurrentEmployeeID") = sSelText.Substring(0, sSelText.IndexOf("|. ")).TrimEnd()
                    Else
                        Session("TCSV_CurrentEmployeeID") = sSelText
                    End If
                End If
            End If

        ElseIf cmbViewBy.SelectedIndex = 1 Then

            If Not txtEmpProj Is Nothing Then
                If txtEmpProj.Text <> "" Then
                    sSelText = txtEmpProj.Text
                    If sSelText.IndexOf("|. ") <> -1 Then
                        Session("TCSV_CurrentProjectID") = sSelText.Substring(0, sSelText.IndexOf("|. ")).TrimEnd()
                    Else
                        Session("TCSV_CurrentProjectID") = sSelText
                    End If
                End If
            End If

            If Not txtEmpProj2 Is Nothing Then
                If txtEmpProj2.Text <> "" Then
                    sSelText = txtEmpProj2.Text
                    If sSelText.IndexOf("|. ") <> -1 Then
                        Session("TCSV_CurrentEmployeeID") = sSelText.Substring(0, sSelText.IndexOf("|. ")).TrimEnd()
                    Else
                        Session("TCSV_CurrentEmployeeID") = sSelText
                    End If
                End If
            End If
            ' The activity ID is read only in this project-first branch; in views 0 and 2,
            ' TCSV_CurrentActivityID keeps its earlier value.
            If Not txtActivity Is Nothing Then
                If txtActivity.Text <> "" Then
                    sSelText = txtActivity.Text
                    If sSelText.IndexOf("|. ") <> -1 Then
                        Session("TCSV_CurrentActivityID") = sSelText.Substring(0, sSelText.IndexOf("|. ")).TrimEnd()
                    Else
                        Session("TCSV_CurrentActivityID") = sSelText
                    End If
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns True only when the project, the employee and the activity each exist; the checks
    ''' stop at the first one that is missing, so at most three queries run.
    ''' </summary>
    Private Function ReqFieldVal(ByVal Proj As String, ByVal Act As String, ByVal Emp As String) As Boolean

        Dim oVal As Object
        oVal = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PROJECT WHERE PROJECTID = '" & Replace(Proj, "'", "''") & "'", Session("CnGlobal"))
        If oVal = "" Or oVal = 0 Then Return False
        oVal = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM EMPLOYEE WHERE EMPLOYEEID = '" & Replace(Emp, "'", "''") & "'", Session("CnGlobal"))
        If oVal = "" Or oVal = 0 Then Return False
        oVal = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM ACTIVITY WHERE ACTIVITYID = '" & Replace(Act, "'", "''") & "'", Session("CnGlobal"))
        If oVal = "" Or oVal = 0 Then Return False

        Return True

    End Function

    Private Sub fp_NewTE()


        ' fp_SetStartTimeCombo acts only in "New" mode, so this must be set before it is called
        ' further down.
        Session("TCViewMode") = "New"

        ' txtEmpProj is not cleared, so a new entry keeps the same first-box employee or project.
        ImgCover.Visible = False

        txtEmpProj2.Text = String.Empty
        txtActivity.Text = String.Empty
        txtTEDescription.Text = ""
        Dim sSQL As String
        ' In views 0 and 2 the project name is cleared; in view 1 it is filled from the first
        ' box's project ID, but only when the name is empty.
        If (cmbViewBy.SelectedIndex = 0) Or (cmbViewBy.SelectedIndex = 2) Then
            txtProjectName.Text = "" ' select by project and employee
        Else
            If Not txtEmpProj.Text.Trim = "" And txtProjectName.Text.Trim = "" Then ' Select by project name
                sSQL = "SELECT ProjectName FROM Project WHERE ProjectID = '" & Replace(txtEmpProj.Text.Trim, "'", "''") & "';"
                txtProjectName.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            End If
        End If
        txtaHours.Text = ""
        txtTEHours.Text = ""
        txtTECostRate.Text = ""
        txtTEBillRate.Text = ""


        ' When the setting is on, each tax field is shown with a default of 0; otherwise the box
        ' is hidden through its CSS style and its label is hidden.
        If Session("ShowTax1FieldforTE") = True Then
            txtTETax1.Text = "0"
            txtTETax1.Visible = True
            lblTETax1.Visible = True
        Else
            SetVisibilityCssStyle(txtTETax1, False)
            lblTETax1.Visible = False
        End If

        If Session("ShowTax2FieldforTE") = True Then
            txtTETax2.Text = "0"
            txtTETax2.Visible = True
            lblTETax2.Visible = True
        Else
            SetVisibilityCssStyle(txtTETax2, False)
            lblTETax2.Visible = False
        End If

        If Session("ShowTax3FieldforTE") = True Then
            txtTETax3.Text = "0"
            txtTETax3.Visible = True
            lblTETax3.Visible = True
        Else
            SetVisibilityCssStyle(txtTETax3, False)
            lblTETax3.Visible = False
        End If

        chkFlag1.Checked = False
        chkFlag2.Checked = False
        chkFlag3.Checked = False
        chkOT.Checked = False
        chkXtra.Checked = False
        chkSubmit.Checked = False
        chkApproved.Checked = False
        txtTEMemo.Text = ""
        txtTEID.Text = ""
        chkComp.Checked = False
        lnkSave.Enabled = True
        lnkUpdate.Enabled = False
        lnkPrint.Enabled = True
        lnkDelete.Enabled = False
        lnkCancelAll.Enabled = True

        setSecurity()
        ' lnkUpdate is disabled again after setSecurity, so a new entry cannot be updated whatever
        ' setSecurity set.
        lnkUpdate.Enabled = False
        If Session("HasCustomField1") = "True" Then
            txtTEOther1.Text = ""
        End If
        txtOther1.Text = ""
        txtOther2.Text = ""
        txtOther3.Text = ""
        txtOther4.Text = ""
        txtOther5.Text = ""
        txtOther6.Text = ""
        txtClassification.Text = ""
        txtIncomeAccount.Text = Nothing
        txtExpenseAccount.Text = Nothing
        txtClass.Text = ""
        imgVB.ImageUrl = ""
        imgVB.Attributes.Remove("onclick")
        lblVB.Visible = False
        imgVB.Visible = False
        Session("Other1TypeAct") = ""
        Session("Other2TypeAct") = ""
        Session("Other3TypeAct") = ""
        Session("Other4TypeAct") = ""
        Session("Other5TypeAct") = ""
        Session("Other6TypeAct") = ""
        ' Without a stored setting, memo-on-invoice uses "-1" and memo-on-journal uses "0" as the
        ' default values.
        chkMemoOnInvoice.Checked = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False)
        chkMemoOnJournal.Checked = gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False)
        ' The time lists are refilled before fp_SetStartTimeCombo picks items from them.
        PopulateStartTimeAndEndTimeCombos(ddStartTime, ddStopTime, Session("SSTimeIncr"), True)

        fp_SetStartTimeCombo()

        txtQEActivity.Text = ""
        txtQEEmpProj.Text = ""
        txtQEDescription.Text = ""
        txtQEAHrs.Text = ""

    End Sub
    ''' <summary>
    ''' Works only in "New" mode, with SHOW_START_STOP on and an employee entered; in view 1 the
    ''' employee comes from txtEmpProj2, otherwise from txtEmpProj.
    ''' </summary>
    Private Sub fp_SetStartTimeCombo(Optional ByVal pOverwriteDefaultStartStopTime As Boolean = True)

        Dim sSQL As String
        Dim sRetVal As String
        Dim sDefaultStartTimeSetting As String
        Dim sDefaultStopTimeSetting As String
        Dim sLastStopTime As String
        Dim dTE_Date As String
        Dim dTE_StopTime As String
        Dim sEntity As String = ""
        Dim sEmpProj As String = ""

        If cmbViewBy.SelectedIndex = 1 Then
            sEmpProj = txtEmpProj2.Text.Trim
        Else
            sEmpProj = txtEmpProj.Text.Trim
        End If

        If sEmpProj <> "" Then
            If Session("TCViewMode") = "New" Then

                If Session("SHOW_START_STOP") = True Then

                    ' Replace last used start and stop times by default start and stop times
                    If pOverwriteDefaultStartStopTime = True Then
                        If Session("DEFAULT_TC_START_TIME_FLAG") = True Then
                            sDefaultStartTimeSetting = gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_START_TIME_VALUE", "", True, UCase(Session("gs_UserID")), False)
                            If sDefaultStartTimeSetting <> "" Then
                                ' The missing-item handler runs before SelectedValue is set,
                                ' because setting a value that is not in the list raises an
                                ' exception.
                                gf_HandleMissingComboItem(ddStartTime, sDefaultStartTimeSetting, False, True)
                                ddStartTime.SelectedValue = sDefaultStartTimeSetting
                            End If
                        End If
                        If Session("DEFAULT_TC_STOP_TIME_FLAG") = True Then
                            sDefaultStopTimeSetting = gf_GetSettings(Session("cnGlobal"), "DEFAULT_TC_STOP_TIME_VALUE", "", True, UCase(Session("gs_UserID")), False)
                            If sDefaultStopTimeSetting <> "" Then
                                gf_HandleMissingComboItem(ddStopTime, sDefaultStopTimeSetting, False, True)
                                ddStopTime.SelectedValue = sDefaultStopTimeSetting
                            End If
                        End If
                    End If

                    ' End of section: Replace last used start and stop times by default start and stop times

                    Dim iTimeHour As Integer
                    Dim iTimeMinutes As Integer
                    Dim iLastStopTime As String
                    Dim diLastStopTime As Double
                    Dim sStartTime As Date

                    'Place stop time for start time
                    If Session("AUTOFILL_START_TIME_FLAG") = True Then
                        ' A bad date, a non-numeric stop time or a failed query is caught and
                        ' ignored, which leaves the current selection in place.
                        Try
                            dTE_Date = txtTEDate.Text.Trim

                            ' Looks up the latest stop time of this employee on the entry date;
                            ' the SQL provider takes a quoted date, and any other provider takes a
                            ' #date# literal.
                            sSQL = "SELECT TOP 1 StopTime FROM TimeEntry WHERE EmployeeID='" + Replace(sEmpProj, "'", "''") + "'"

                            If UCase(Context.Session("gs_DataProvider")) = "SQL" Then
                                sSQL = sSQL + " AND TEDate='" + MakeUSDATE(dTE_Date, False) + "'"
                            Else
                                sSQL = sSQL + " AND TEDate=#" + MakeUSDATE(dTE_Date, False) + "#"
                            End If

                            sSQL = sSQL + " ORDER BY StopTime Desc;"

                            iLastStopTime = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))

                            If iLastStopTime <> "" Then

                                ' StopTime is handled as minutes after midnight: 1050 gives 1050 \
                                ' 60 = 17 hours and 30 minutes, which the branches below turn into
                                ' "05:30 PM".
                                diLastStopTime = CDbl(iLastStopTime)
                                iTimeHour = CInt(diLastStopTime \ 60)
                                iTimeMinutes = CInt(diLastStopTime - iTimeHour * 60)

                                If iTimeHour = 0 Then
                                    sStartTime = Format(12, "00") & ":" & Format(iTimeMinutes, "00") & " AM"
                                ElseIf iTimeHour = 12 Then
                                    sStartTime = Format(12, "00") & ":" & Format(iTimeMinutes, "00") & " PM"
                                ElseIf iTimeHour >= 1 And iTimeHour <= 11 Then
                                    sStartTime = Format(iTimeHour, "00") & ":" & Format(iTimeMinutes, "00") & " AM"
                                ElseIf iTimeHour > 12 And iTimeHour <= 23 Then
                                    sStartTime = Format(iTimeHour - 12, "00") & ":" & Format(iTimeMinutes, "00") & " PM"
                                End If

                                Dim objValue = Nothing
                                ' The Date is formatted as "h:mm tt", for example "5:30 PM", and
                                ' only a list item with exactly that value is selected; the stop
                                ' time is then cleared.
                                objValue = ddStartTime.Items.FindByValue(sStartTime.ToString("h:mm tt", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                                If (Not objValue Is Nothing) Then
                                    ddStartTime.SelectedValue = objValue.ToString
                                    ddStopTime.SelectedValue = Nothing
                                End If

                            End If
                        Catch ex As Exception

                        End Try

                    End If

                    If Not ddStartTime.SelectedValue Is Nothing AndAlso Not ddStopTime.SelectedValue Is Nothing Then
                        ' Registers a startup script that calls calculatetime with
                        ' MinTimeIncrement, so the browser works out the hours once the page
                        ' loads.
                        Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "GetHours", "<script language=Javascript> calculatetime('" + Session("MinTimeIncrement") + "'); </script>")
                    End If
                End If

            End If
        End If


    End Sub

End Class
