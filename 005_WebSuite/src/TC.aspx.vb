' Code-behind for a time card page that validates entry dates and project limits, quick-adds or
' edits time entries, searches, bulk-approves and records which fields an edit changed. Quick
' entry copies its fields into the main edit controls and then runs the regular update or save
' path before refreshing the grid. Search and approval read the connection, data provider, user
' and filter strings from Session. Search also keeps its result in ViewState("CurrentList").
' Change tracking compares the stored row with a snapshot kept in ViewState("dt_TEBeforeChanges")
' and builds an automatic project note from the differences.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports Microsoft.Exchange.WebServices.Data
Imports System.Data.OleDb
Imports WebSuite.BQENUMS
Imports BQJSON

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page
#Region "Variables for Global Declarations"
#Region "Data Tables"
    ''' <summary>
    ''' Holds the latest quick-search result, which is bound to the grid and cached in ViewState.
    ''' </summary>
    Dim f_dt As DataTable
    ''' <summary>
    ''' Text of the automatic project note. fp_SetChangedFieldFlags resets it to empty and then
    ''' appends one sentence for each tracked field that changed.
    ''' </summary>
    Dim fs_AutomaticPJNote As String
#End Region
    ''' <summary>
    ''' Pre-edit snapshot of a time entry row, loaded from ViewState. Its columns are compared by
    ''' index with a fresh "Select *" row, so both must have the same column order.
    ''' </summary>
    Dim dt_TEBeforeChanges As DataTable
#End Region

#Region "Controls"
    Protected WithEvents chkFilters As System.Web.UI.WebControls.CheckBox
    Protected WithEvents gridTE As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmbViewBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtEmpProj2 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The hidden old billable and approved values are used when the matching quick-entry checkbox
    ''' is disabled. They go through CBool, so they must hold boolean-convertible text.
    ''' </summary>
    Protected WithEvents hdnOldBillable As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldApproved As System.Web.UI.WebControls.HiddenField
#End Region

#Region "Validation Functions"
    ''' <summary>
    ''' Gets the number of calendar days from the entry date to today, so a positive value means a
    ''' past date. For example, an entry 10 days old with DATE_ENT_OLDER = 7 gives 10 &gt; 7, which
    ''' shows an alert and returns False. An entry 3 days ahead gives -3, and its negation is
    ''' checked against DATE_ENT_GREATER. Today's date, or any date when the beyond-settings session
    ''' flag is true, returns True.
    ''' </summary>
    Private Function fp_AllowBeyondSysTime(ByVal ls_TEDate As String) As Boolean
        Dim ll_SecurityAddDelTEDayDiff As Integer
        Dim ls_msg As String

        Dim ll_DaysOld As Integer
        Dim ll_DaysAdv As Integer

        ' Converting Now through its short date string drops the time of day, so the difference
        ' counts whole days.
        ll_SecurityAddDelTEDayDiff = DateDiff(DateInterval.Day, CDate(ls_TEDate), CDate(Now.ToShortDateString))

        If Session("giTEAdjustDateBeyondSystemSettings") = False Then
            ll_DaysOld = Session("DATE_ENT_OLDER")
            ll_DaysAdv = Session("DATE_ENT_GREATER")
            Select Case ll_SecurityAddDelTEDayDiff
                Case Is > 0
                    If ll_SecurityAddDelTEDayDiff > ll_DaysOld Then
                        ls_msg = "Your security settings restrict you from recording a time entry "
                        ls_msg = ls_msg & "that is more than " & ll_DaysOld & " days old."
                        ' Both branches register the same script key, so at most one of these
                        ' alerts is emitted per request.
                        Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & ls_msg & "') </script>")
                        Return False
                    End If
                Case Is < 0
                    If -ll_SecurityAddDelTEDayDiff > ll_DaysAdv Then
                        ls_msg = "Your security settings restrict you from recording a time entry "
                        ls_msg = ls_msg & "that is more than " & ll_DaysAdv & " days in advance."
                        Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','" & ls_msg & "') </script>")
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function
    ''' <summary>
    ''' An empty scalar result, for example from an unknown project, is treated as False. Any other
    ''' result must convert with CBool.
    ''' </summary>
    Private Function PreventEntries(projID As String) As Boolean
        Dim ls_sql As String
        Dim res As Boolean
        ' Doubling single quotes keeps the project ID inside the SQL string literal.
        ls_sql = "SELECT PreventTEEL FROM Project WHERE ProjectID='" & projID.Trim().Replace("'", "''") & "'"
        Dim result As String
        result = gf_ExecuteQueryScalar(ls_sql, Session("CnGlobal"))
        If result <> "" Then
            res = CBool(result)
        Else
            res = False
        End If
        Return res
    End Function
    ''' <summary>
    ''' Falls back to "Hourly" when the query returns an empty contract type.
    ''' </summary>
    Private Function ProjContractType(projID As String) As String
        Dim ls_contype As String
        ls_contype = gf_ExecuteQueryScalar("Select ProjectConType from project where ProjectID='" & projID.Trim().Replace("'", "''") & "'", Session("CnGlobal"))
        If ls_contype <> "" Then
            Return ls_contype
        Else
            Return "Hourly"
        End If
    End Function
    '*******************************************************
    'Name: ff_ExceededToStopLimitPasteTE
    'Parameters: BQWS_TimeEntry.TimeEntry
    'Purpose: To Validate Project Hours/Dollars against the Project Limits
    ' w.r.t Security options
    '*******************************************************
    Private Function ff_ExceededToStopLimitPasteTE(ByVal obj As BQWS_TimeEntry.TimeEntry) As Boolean
        ' The result depends only on LockAtContractAmount. When it reports a lock, the entry
        ' object's own ReturnMessage is shown before returning True.
        Dim ll_res As Boolean = False
        If obj.LockAtContractAmount() Then
            Alert.Show(obj.ReturnMessage, "", False, "", Page.Title)
            ll_res = True
        Else
            ll_res = False
        End If
        Return ll_res
    End Function
#End Region

#Region "Quick Entry Add"
    ''' <summary>
    ''' Copies the quick-entry fields into the full edit controls so the normal save and update code
    ''' does the work. A non-empty txtQETEID means an existing entry is being edited; an empty one
    ''' means a new entry.
    ''' </summary>
    Private Sub btnQEAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnQEAdd.Click
        Dim lb_NewEntry As Boolean = False
        Try

            ' The memo is cleared so an earlier edit's memo is not saved with the quick entry.
            If txtTEMemo.Text <> String.Empty Then
                txtTEMemo.Text = ""
            End If

            txtEmpProj2.Text = txtQEEmpProj.Text.Trim()
            txtActivity.Text = txtQEActivity.Text
            txtTEDescription.Text = txtQEDescription.Text

            If Me.txtQETEID.Value <> "" Then
                'Check if the original Actual Hours and Billable Hours are equal
                If Me.hdnQEAHrs_original.Value = Me.hdnQEBHrs_original.Value Then
                    ' When the original actual and billable hours matched, both take the new quick
                    ' hours. The flags come from the quick checkboxes, or from the hidden old
                    ' values when those checkboxes are disabled.
                    Me.txtaHours.Text = Me.txtQEAHrs.Text
                    Me.txtTEHours.Text = Me.txtQEAHrs.Text
                    'Billable flag 
                    If Me.chkQEBillable.Enabled = False Then
                        Me.chkBillable.Checked = CBool(Me.hdnOldBillable.Value)
                    Else
                        Me.chkBillable.Checked = Me.chkQEBillable.Checked
                    End If
                    'Approved Flag
                    If Me.chkQEApprove.Enabled = False Then
                        Me.chkApproved.Checked = CBool(Me.hdnOldApproved.Value)
                    Else
                        Me.chkApproved.Checked = Me.chkQEApprove.Checked
                    End If
                Else
                    ' When they differed, only actual hours change and billable hours keep their
                    ' original value. For example, original 8 actual and 6 billable with quick
                    ' hours 7 gives aHours 7 and TEHours 6.
                    Me.txtaHours.Text = Me.txtQEAHrs.Text
                    Me.txtTEHours.Text = Me.hdnQEBHrs_original.Value
                End If
                'Modify the record- Click on Save button
                fp_cmdUpdateClick(Nothing)
            Else
                ' The new entry's ID is assigned before saving. lb_NewEntry lets the Catch block
                ' clear it on failure, so a retry is again treated as a new entry.
                Me.txtQETEID.Value = System.Guid.NewGuid().ToString
                lb_NewEntry = True
                Me.txtaHours.Text = Me.txtQEAHrs.Text
                Me.txtTEHours.Text = Me.txtQEAHrs.Text
                'Billable flag 
                Me.chkBillable.Checked = Me.chkQEBillable.Checked
                'Approved Flag
                Me.chkApproved.Checked = Me.chkQEApprove.Checked
                'Add a record***********
                fp_SaveClick(True)
            End If

            'Refresh the data grid
            fp_Refresh(gridTE.CurrentPageIndex)

            'Clear the values so that it is ready for the next entry
            Me.txtQETEID.Value = ""
            ' After the refresh, the quick fields are reset so the next click starts a new entry.
            Me.txtQEAHrs.Text = ""
            Me.chkQEApprove.Checked = False
        Catch ex As Exception
            ' Only a new entry's ID is cleared on failure. An edited entry keeps its ID, so
            ' resubmitting it repeats the update.
            If lb_NewEntry Then
                Me.txtQETEID.Value = ""
            End If
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show(ex.Message, "", False, "", Page.Title)
        End Try

    End Sub
#End Region


#Region "Clear All"
    ''' <summary>
    ''' Drops the cached lookup tables and the project manager filter from Session and unchecks the
    ''' filter box, so later loads rebuild them.
    ''' </summary>
    Private Sub fp_ClearAll()
        chkFilters.Checked = False

        Session("TcSVEmpVenTableAJAX") = Nothing
        Session("TcSVEmployeeTableAJAX") = Nothing
        Session("TcSVVendorTableAJAX") = Nothing
        Session("TcSVProjectTableAJAX") = Nothing
        Session("TcSVActivityTableAJAX") = Nothing
        Session("TcSVIncomeExpenseAccountTableAJAX") = Nothing
        Context.Session("gs_ProjManagerFilter") = Nothing
    End Sub
#End Region

#Region "Search"
    ''' <summary>
    ''' Views 0 and 2 search on ProjectID and the other views search on EmployeeID; the other three
    ''' fields are the same. Empty search text runs a full refresh and discards the cached list
    ''' instead.
    ''' </summary>
    Private Sub fp_Search()

        Dim ls_SearchFieldArray() As String
        Dim sModule As String

        If (cmbViewBy.SelectedIndex = 0 Or (cmbViewBy.SelectedIndex = 2)) Then
            ls_SearchFieldArray = New String(3) {"TimeEntry.ProjectID", "TimeEntry.ProjectName", "TimeEntry.ActivityID", "TimeEntry.TEDescription"}
        Else
            ls_SearchFieldArray = New String(3) {"TimeEntry.EmployeeID", "TimeEntry.ProjectName", "TimeEntry.ActivityID", "TimeEntry.TEDescription"}
        End If

        ' Request.Form returns Nothing when the argument is absent, and that case becomes an empty
        ' string.
        sModule = IIf(Request.Form(postEventArgumentID) Is Nothing, String.Empty, Request.Form(postEventArgumentID))

        If sModule = "" Then
            fp_CallRefresh()
            ViewState("CurrentList") = Nothing
        Else
            ' The query is the session select, where, employee filter and manager filter
            ' concatenated in that order, matched as whole words.
            f_dt = gf_QuickSearch(Session("TCSV_Select") & Session("TCSV_Where") & Session("gs_EmpFilter") & Session("gs_ProjManagerFilter"), sModule, ls_SearchFieldArray, "MATCH_WHOLE")
            If Not f_dt Is Nothing Then
                ' Results always start on the first page. A zero-row result still gets a virtual
                ' item count of 1.
                gridTE.CurrentPageIndex = 0
                gridTE.VirtualItemCount = f_dt.Rows.Count
                If f_dt.Rows.Count = 0 Then
                    gridTE.VirtualItemCount = 1
                End If
                BindGrid(gridTE, f_dt, True)
                ViewState("CurrentList") = f_dt
                fp_ShowHideHoursColumns()
                fp_ColorCoding()
                gp_BindSubmitImages(f_dt, gridTE, False)
                fp_Bind_VendorBillImage()
                ' Clears any selection, since row positions no longer match the previous list.
                gridTE.SelectedIndex = -1
            End If

        End If


    End Sub
#End Region

#Region "Approve Time Entries"
    ''' <summary>
    ''' Refused when the page is opened with ShowTimeEntryDetails, because that view holds billed
    ''' entries. For each checked row, the entry is loaded by TEID, marked approved by the current
    ''' user and updated. On success, a workflow record is written and a notification is sent.
    ''' </summary>
    Private Sub fp_ApproveTime()

        If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" Then
            Alert.Show("Billed Time entry(s) cannot be approved", "", False, "", Page.Title)
            Exit Sub
        End If

        Dim i As Integer = 0
        Dim iItem As DataGridItem
        Dim ls_chkBox_col As CheckBox
        ' Sized for every grid row and trimmed later to the number of checked entries that loaded.
        Dim ls_approve_array(gridTE.Items.Count - 1) As String

        Dim TimeEntry As BQWS_TimeEntry.TimeEntry
        Dim ha As Double
        Dim ls_recipient() As String

        Try

            For Each iItem In gridTE.Items
                ' Relies on the grid layout: the checkbox is the second control of cell 1, and the
                ' TEID is the text of cell 2.
                ls_chkBox_col = iItem.Cells(1).Controls(1)
                If ls_chkBox_col.Checked = True Then
                    ls_approve_array(i) = iItem.Cells(2).Text

                    TimeEntry = Nothing
                    ' A JET provider uses the Access database type, and any other provider uses
                    ' SQL.
                    If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                        TimeEntry = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
                    Else
                        TimeEntry = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
                    End If
                    TimeEntry.TEID = ls_approve_array(i)
                    If TimeEntry.GetTimeEntryDetails(TimeEntry.TEID) Then
                        TimeEntry.IsApproved = True
                        TimeEntry.ApprovedBy = Session("gs_UserID")
                        ' Defaults to an increment of "15" when no session value exists. An empty
                        ' MinTimeIncrement is set to "0.25" in Session before conversion.
                        TimeEntry.SSTimeIncr = If(System.Web.HttpContext.Current.Session("SSTimeIncr") Is Nothing, "15", System.Web.HttpContext.Current.Session("SSTimeIncr") & "")
                        If Session("MinTimeIncrement") = "" Then
                            Session("MinTimeIncrement") = "0.25"
                        End If
                        TimeEntry.MinimumTimeIncrement = CType(CType(gf_ConvertUSNumToGlobalDecimal(Session("MinTimeIncrement")), System.Decimal), System.Double)
                        ' Each setting is read as text, converted to Boolean and then stored as a
                        ' string on the entry.
                        TimeEntry.EvaluateTEBillableOnly = CType(CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMTIMECARD_B_HOURS_ONLY", "0", False, "", False)), String)
                        TimeEntry.EvaluateApplyToBHoursOnly = CType(CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMTIMECARD_EVALTEBILLABLEHRSONLY", "-1", False, "", False)), String)

                        ' Actual hours are passed back unchanged, so only the approval fields
                        ' differ in the update.
                        ha = TimeEntry.aHours
                        If TimeEntry.UpdateTimeEntry(ha, True) Then
                            gf_WriteToWorkFlow(TimeEntry.TEID, enTables.TimeEntries, enWorkFlowAction.Approve, _
                                                Session("gs_userID").ToString.Trim, TimeEntry.EmployeeID, "", "Billing and Payroll", Nothing, Nothing, "", -1)
                            ls_recipient = Nothing
                            If TimeEntry.EmployeeID <> "" Then
                                If gf_BuildListOfUsersForEmailAndNotification(ls_recipient, TimeEntry.EmployeeID) Then
                                    gf_SendNotification(Me.Page, ls_recipient, Session("gs_UserID"), "APPROVE TIME", CType(Session("cnGlobal"), OleDbConnection), "", Nothing)
                                End If
                            End If
                        End If

                        ' The counter advances whenever the details load, even if the update
                        ' failed. For example, 5 rows with 2 checked and loaded leaves an array of
                        ' length 2.
                        i = i + 1
                    End If

                End If
            Next

            ' When nothing was counted, ReDim to -1 leaves an empty array, which triggers the
            ' selection alert instead of a refresh.
            ReDim Preserve ls_approve_array(i - 1)
            If ls_approve_array.Length < 1 Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please select the time entries to be approved.'); </script>")
                Exit Sub
            Else
                fp_Refresh(0)
            End If

        Catch ex As Exception
            ' Errors are logged without an alert, so a failure partway through leaves earlier rows
            ' approved.
            gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub
#End Region

    Private Sub lnkClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClear.Click
        fp_ClearAll()
    End Sub
#Region " Search "
    Private Sub cmdSearch_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        fp_Search()
    End Sub

#End Region
#Region "Approve Time"
    Private Sub lnkApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkApprove.Click
        fp_ApproveTime()
    End Sub
#End Region 'Approve

#Region "Changed Field Flags"
    '******************************************************************************
    'Procedure:     fp_SetChangedFieldFlags()
    'Parameters:    None
    'Purpose:       Establishes which fields have been changed after clic is clicked
    '******************************************************************************
    Private Sub fp_SetChangedFieldFlags()

        Dim ls_SQL As String = ""
        Dim adt_LogTable As DataTable = Nothing
        Dim li_Cntr As Integer
        Dim ls_ChangedFields As String
        Dim ls_OldValue, ls_NewValue As String
        Dim lg_TEID As Guid

        ' Reloads the saved row by TEID. Jet needs the {guid {...}} literal, and other providers
        ' get a quoted, braced GUID. A TEID that does not parse leaves the table Nothing, so
        ' nothing is compared.
        ls_SQL = "Select * from TimeEntry Where TEID="

        If txtTEID.Text.Trim <> "" Then
            If Guid.TryParse(txtTEID.Text.Trim, lg_TEID) Then
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    ls_SQL = ls_SQL & " {guid {" & lg_TEID.ToString("D") & "}}"
                Else
                    ls_SQL = ls_SQL & " '{" & lg_TEID.ToString("D") & "}'"
                End If

                adt_LogTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_SQL, True)
            End If

            ' The snapshot must have been stored in ViewState before the edit. Without it, the
            ' loop exits at once and the note stays empty.
            dt_TEBeforeChanges = Me.ViewState("dt_TEBeforeChanges")

            ls_ChangedFields = "|"
            fs_AutomaticPJNote = ""

            If Not adt_LogTable Is Nothing Then

                ' Compares row 0 of both tables column by column as strings and collects changed
                ' column names as "|A|B|".
                For li_Cntr = 0 To adt_LogTable.Columns.Count - 1 Step 1

                    If dt_TEBeforeChanges Is Nothing Then Exit For

                    ls_OldValue = dt_TEBeforeChanges.Rows(0).Item(li_Cntr).ToString
                    ls_NewValue = adt_LogTable.Rows(0).Item(li_Cntr).ToString

                    If ls_OldValue.CompareTo(ls_NewValue) <> 0 Then

                        ls_ChangedFields = ls_ChangedFields & adt_LogTable.Columns(li_Cntr).ColumnName & "|"
                        ' A changed TEID means the rows are different entries, so comparison stops
                        ' there.
                        If adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "TEID" AndAlso ls_NewValue <> ls_OldValue Then
                            Exit For
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "EMPLOYEEID" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " EmployeeID from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "PROJECTID" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " ProjectID from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "ACTIVITYID" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " ActivityID from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "TEDATE" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Date from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "TEHOURS" Then

                            ' For example, TEHours going from 8 to 6 appends " Hours
                            ' increased/decreased from 8 to 6." to the note.
                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Hours increased/decreased from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "TEBILLRATE" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Bill Rate increased/decreased from " & ls_OldValue & " to " & ls_NewValue & "."
                        ElseIf adt_LogTable.Columns(li_Cntr).ColumnName.ToUpper = "TECOSTRATE" Then

                            fs_AutomaticPJNote = fs_AutomaticPJNote & " Cost Rate increased/decreased from " & ls_OldValue & " to " & ls_NewValue & "."

                        End If

                    End If

                Next

            End If

        End If

    End Sub
#End Region

#Region "Update Rates"
    Private Sub lnkUpdateRates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdateRates.Click
        fp_UpdateRates()
    End Sub
#End Region


End Class
