' Handles submitting, saving, creating and closing time entries on the TC1_AJAX page, and looks up
' fee-schedule minimum hours. fp_SubmitAll reads the checked grid rows and stores their TEIDs in
' session. It then either redirects to SubmitForm.aspx or resolves an approver for each entry,
' updates its approval fields and writes the changed rows back through an OleDb adapter before
' sending notifications. fp_SaveClick applies permission checks, then calls fp_Save, which
' validates fields and calls saveTimeEntry. After a successful save in add-new mode, fp_New resets
' the form. Session keys and ViewState flags carry settings and state between these methods and
' across postbacks.
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Configuration
Imports System.Web
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.SqlServer.Server

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the control passed to fp_New as its sender; it is Nothing when fp_New runs after a
    ''' save.
    ''' </summary>
    Private _RequestingControl As Object

    ''' <summary>
    ''' Submits the checked time entries for approval: collects their TEIDs, picks a submit-to
    ''' target, assigns an approver and approval status to each row, saves the rows and sends
    ''' notifications.
    ''' </summary>
    Private Sub fp_SubmitAll()
        Me.MaintainScrollPositionOnPostBack = False
        Dim ls_TEID As String
        Dim ls_ApprID As String
        Dim lrows() As DataRow
        Dim lds As DataSet
        Dim ldAdapter As OleDbDataAdapter
        Dim ls_SQL As String
        Dim ls_ConfirmMessage As String
        Dim li_CurrentTEIDIndex As Integer
        Dim ls_NotifyUser As String
        Dim ls_SubmitTo As String
        Dim ls_ProjectID As String
        Dim lCheckbox As System.Web.UI.WebControls.CheckBox
        Dim lICell As System.Web.UI.WebControls.DataGridItem

        If gridTE.Items.Count = 0 Then
            Exit Sub
        End If

        ' A non-empty ShowTimeEntryDetails query value means the grid holds billed entries, so
        ' submitting is refused.
        If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing Then
            If Not Request.QueryString("ShowTimeEntryDetails") = "" Then
                Alert.Show("Billed time entries cannot be submitted", "", False, "", Page.Title)
                Exit Sub
            End If
        End If

        'Collect the checked TEIDs
        Session.Item("SubmitTEIDs") = Nothing
        Session.Item("SubmitFilterOn") = Nothing

        li_CurrentTEIDIndex = 0

        ' Sized to the full grid and later trimmed. For example, with 10 rows of which 3 are
        ' checked, the TEIDs fill indexes 0 to 2 and the ReDim keeps 3 elements.
        Dim ls_SubmitTEIDs(gridTE.Items.Count() - 1) As String
        For Each lICell In gridTE.Items
            ' Each row's checkbox is the second control in cell 1, and its TEID is the text of
            ' cell 2.
            lCheckbox = CType(lICell.Cells(1).Controls(1), System.Web.UI.WebControls.CheckBox)
            If lCheckbox.Checked Then
                ls_SubmitTEIDs(li_CurrentTEIDIndex) = lICell.Cells(2).Text
                li_CurrentTEIDIndex = li_CurrentTEIDIndex + 1
            End If
        Next
        ' When nothing is checked the index is still 0, so this ReDim to -1 leaves an empty array,
        ' which the length check below catches.
        ReDim Preserve ls_SubmitTEIDs(li_CurrentTEIDIndex - 1)

        If ls_SubmitTEIDs.Length < 1 Then
            ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','None of the time records have been selected.'); </script>")
            Exit Sub
        End If

        ' Session keys are set only after at least one entry is confirmed selected; the clearing
        ' above ensures no stale list survives an early exit.
        Session.Add("SubmitTEIDs", ls_SubmitTEIDs)
        Session.Add("SubmitFilterOn", chkFilters.Checked)
        Session.Add("AJAX", True)

        fp_SaveDisplaySettings()

        ls_ProjectID = ""
        ' View-by index 0 or 2 reads the id from txtEmpProj, and index 1 reads it from
        ' txtEmpProj2.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            ls_ProjectID = txtEmpProj.Text
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            ls_ProjectID = txtEmpProj2.Text
        End If

        ls_SubmitTo = ""
        ' When submit options are not shown, the default target comes from the Employee record: 1
        ' maps to CM, 2 to PM and 3 to EM. Blank, 0 or any other value leaves the target empty.
        If Session.Item("gi_ShowSubmitOptionsWhenSubmittingTime") = False Then
            'get the default submit to value
            ls_SubmitTo = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" + ls_ProjectID.Replace("'", "''") + "';", Session.Item("cnGlobal"))
            If Not ls_SubmitTo = "" And Not ls_SubmitTo = "0" Then
                Select Case ls_SubmitTo
                    Case "1"
                        ls_SubmitTo = "CM"
                    Case "2"
                        ls_SubmitTo = "PM"
                    Case "3"
                        ls_SubmitTo = "EM"
                    Case Else
                        ls_SubmitTo = ""
                End Select
            End If
        End If

        ' An empty target sends the user to SubmitForm.aspx to choose one. Response.Redirect ends
        ' the current response, so the approval code below runs only when a default target was
        ' found.
        If ls_SubmitTo = "" Then
            If cmbViewBy.SelectedValue <> Session.Item("gs_Project_CusLabels_0") Then
                Session.Item("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" + ls_ProjectID.Replace("'", "''") + "';", Session.Item("cnGlobal"))
            End If
            Session("FROM_TCSV") = True
            Response.Redirect("SubmitForm.aspx")

        Else
            Select Case ls_SubmitTo
                Case "CM"
                    ls_SubmitTo = "CM"
                Case "PM"
                    ls_SubmitTo = "PM"
                Case "EM"
                    ls_SubmitTo = "EM"
            End Select
        End If
        ' Reads the TEIDs back from the session entry stored above.
        Dim ls_PostParameters() As String = Session.Item("SubmitTEIDs")
        'load TE records into a Dataset
        lds = New DataSet

        ' Query selects all rows
        ls_SQL = "SELECT TimeEntry.ProjectID, TimeEntry.EmployeeID,TimeEntry.TEPosted, TimeEntry.LastUpdated,"
        ls_SQL = ls_SQL & "TimeEntry.TEBillStatus,TimeEntry.TEID,TimeEntry.ApprovedBy, TimeEntry.ApprovalStatus FROM TimeEntry "
        ls_SQL = ls_SQL + Session.Item("TCSV_Where")
        ' The command builder derives from this SELECT the UPDATE command that ldAdapter.Update
        ' uses at the end of the method.
        ldAdapter = New OleDbDataAdapter(ls_SQL, CType(Session.Item("cnGlobal"), OleDbConnection))
        Dim scb As OleDbCommandBuilder = New OleDbCommandBuilder(ldAdapter)
        ' Turning constraints off keeps DataSet constraint checks from rejecting the fill or the
        ' later row edits.
        lds.EnforceConstraints = False
        ldAdapter.Fill(lds, "dataTE")

        ls_ConfirmMessage = "Selected entries were successfully Submitted for Approval"

        ls_NotifyUser = ""
        ls_ApprID = ""
        ' Holds one approver id per submitted TEID, in the same order, for the notification call.
        Dim lalist As Array = Array.CreateInstance(GetType(String), li_CurrentTEIDIndex)
        Dim li_alistindex As Int16 = 0
        For Each ls_TEID In ls_PostParameters
            If ls_TEID IsNot Nothing Then
                ' Finds the loaded row for this TEID; only the first match is processed.
                lrows = lds.Tables("dataTE").Select("TEID='" & ls_TEID.ToString() & "'")
                If lrows.Length > 0 Then
                    If (lrows IsNot Nothing) AndAlso (lrows.Length > 0) Then
                        ' Runs the workflow step for the row before its approval fields are
                        ' edited.
                        gp_ProcessWorkFlow(Nothing, lrows(0), "TimeEntry", ls_SubmitTo, Nothing)
                    End If

                    lrows(0).BeginEdit()

                    'Setting the ApprovalStatus and ApprovedBy Field
                    ls_ApprID = ""

                    ' CM uses the client's employee for the row's project and falls back to the
                    ' project's employee when that is blank.
                    If ls_SubmitTo = "CM" Then
                        ls_ApprID = gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON Project.ClientID = Client.ClientID WHERE Project.ProjectID ='" & Trim(lrows(0).Item("ProjectID")).Replace("'", "''") & "'", Session.Item("cnGlobal"))
                        If ls_ApprID.Trim() = "" Then
                            ls_ApprID = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Trim(lrows(0).Item("ProjectID")).Replace("'", "''") & "'", Session.Item("cnGlobal"))
                        End If
                    End If

                    If ls_SubmitTo = "PM" Then
                        ls_ApprID = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Trim(lrows(0).Item("ProjectID")).Replace("'", "''") & "'", Session.Item("cnGlobal"))
                    End If

                    ' EM uses the current user's manager. The project's employee is used instead
                    ' when the user is SUPERVISOR or no manager is found.
                    If ls_SubmitTo = "EM" Then
                        If Session.Item("gs_UserID").ToUpper <> "SUPERVISOR" Then
                            ls_ApprID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & CStr(Session.Item("gs_UserID")).Replace("'", "''") & "';", Session.Item("cnGlobal"))
                        End If
                        If ls_ApprID.Trim() = "" Or Session.Item("gs_UserID").ToUpper = "SUPERVISOR" Then
                            ls_ApprID = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Trim(lrows(0).Item("ProjectID")).Replace("'", "''") & "'", Session.Item("cnGlobal"))
                        End If
                    End If
                    ' Status transitions: null, 0 or 4 become 1 with the new approver. A status of
                    ' 1 becomes 3 only when the approver changes (for example, approver A stored
                    ' and B resolved). Any other status is left unchanged.
                    If IsDBNull(lrows(0).Item("ApprovalStatus")) Then
                        lrows(0).Item("ApprovalStatus") = 1
                        lrows(0).Item("ApprovedBy") = ls_ApprID
                    ElseIf lrows(0).Item("ApprovalStatus") = 0 Then
                        lrows(0).Item("ApprovalStatus") = 1
                        lrows(0).Item("ApprovedBy") = ls_ApprID
                    ElseIf lrows(0).Item("ApprovalStatus") = 1 Then
                        If ls_ApprID <> lrows(0).Item("ApprovedBy") Then
                            lrows(0).Item("ApprovalStatus") = 3
                            lrows(0).Item("ApprovedBy") = ls_ApprID
                        End If
                    ElseIf lrows(0).Item("ApprovalStatus") = 4 Then
                        lrows(0).Item("ApprovalStatus") = 1
                        lrows(0).Item("ApprovedBy") = ls_ApprID
                    End If
                    'log the last updated date
                    lrows(0).Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    lrows(0).EndEdit()
                Else
                    ls_ConfirmMessage = "Some of the Entries were skipped because they were already Approved"
                End If
            End If
            ' Records this TEID's approver in lalist, at the same position the TEID has in the
            ' submitted list.
            lalist(li_alistindex) = ls_ApprID
            li_alistindex = li_alistindex + 1
        Next

        ' Only modified rows are sent to the database, and notifications go out only when at least
        ' one row changed.
        If lds.HasChanges(DataRowState.Modified) Then
            ldAdapter.Update(lds.Tables("dataTE").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent))
            If lalist.Length > 0 Then
                gf_SendNotification(Page, lalist, Session.Item("gs_UserID"), "SUBMIT TIME", Session.Item("cnGlobal"), "Submit", Nothing)
            End If
        End If
        lrows = Nothing


    End Sub
    ''' <summary>
    ''' Reloads the grid, then persists the current display settings.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        fp_CallRefresh()
        fp_SaveDisplaySettings()
    End Sub

    ''' <summary>
    ''' Does nothing until an id has been entered in txtEmpProj; otherwise refreshes starting from
    ''' index 0.
    ''' </summary>
    Private Sub fp_CallRefresh()
        If txtEmpProj.Text = String.Empty Then
            Exit Sub
        End If
        fp_Refresh(0)
    End Sub

    Private Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click
        fp_cmdUpdateClick(sender)
    End Sub

    ''' <summary>
    ''' Resets to the first page before applying the new page size, so the grid is never bound with
    ''' a page index beyond the new page count.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        gridTE.CurrentPageIndex = 0
        gridTE.PageSize = ddRows.SelectedValue

        BindGrid(gridTE, f_dt, False)

        fp_ShowHideHoursColumns()
        fp_Refresh(0)
    End Sub

    ''' <summary>
    ''' When the page was opened from invoice details, it closes the window, asks the opener to
    ''' refresh and clears the flag; otherwise it navigates home.
    ''' </summary>
    Private Sub fp_Close()
        If Session.Item("CalledFromInvoiceDetails") = True Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "MyWin", "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
            Session.Item("CalledFromInvoiceDetails") = Nothing
        Else
            fp_NavigateToHome()
        End If

    End Sub

    ''' <summary>
    ''' Restores the user's saved TEMoreSectionState into a hidden field, starts a new entry, then
    ''' registers a startup script that re-enables controls that a billed entry may have disabled.
    ''' </summary>
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click

        hdnTEMoreSectionState.Value = gf_GetSettings(HttpContext.Current.Session.Item("cnGlobal"), "TEMoreSectionState", "", True, HttpContext.Current.Session.Item("gs_UserID"), False)
        hdnisBilledSelected.Value = "False"

        fp_New(sender)
        'To disable all Controllers on Billed Entry
        Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('EnableAllControls'); </script>")
    End Sub

    ''' <summary>
    ''' Puts the form into new-entry mode. It clears the cached LastAjax* values and the link-file
    ''' id, unlocks editing, hides links that need a saved entry and reloads classifications.
    ''' </summary>
    Private Sub fp_New(ByVal sender As Object)
        ViewState("TELinkedToAP") = False
        _RequestingControl = sender
        Session.Item("NewEntry") = True
        Session.Item("TC1_AJAX_LinkFileGuid") = Nothing
        Session.Item("gs_TC1FocusID") = ""

        Session.Item("LastAjaxSenderID") = Nothing
        Session.Item("LastAjaxEmployeeID") = Nothing
        Session.Item("LastAjaxProjectID") = Nothing
        Session.Item("LastAjaxFilterOn") = Nothing
        Session.Item("LastAjaxActivityID") = Nothing
        fp_LockForEdit(False)
        fp_HideEditPanel(False)
        fp_NewTE()
        txtTEMemo.Enabled = True 'Memo should be unlocked always
        pnlViewBy.Enabled = True 'Upper Grid should be unlocked for New record
        lstcmbEmp1.Visible = True 'Enabling Upper Grid Dropdown
        lnkAttachFiles.Visible = False
        lnkWorkFlow.Visible = False
        fp_PopulateClassification()
        hdnIsLocked.Value = False
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_SaveClick(False)
    End Sub

    ''' <summary>
    ''' Enforces DCAA and self-editing rules, saves through fp_Save, then sets button states from
    ''' the result; quick-add saves skip the button changes.
    ''' </summary>
    Private Sub fp_SaveClick(Optional pIsQuickAdd As Boolean = False)
        Dim AJAXSaveTE As Boolean

        ' Under DCAA compliance or self-editing-only, the employee id field must match the
        ' logged-in user: txtEmpProj unless view-by index is 1, txtEmpProj2 when it is 1. A
        ' mismatch stops the save, with a message only under DCAA.
        If ViewState("DCAA_Compliant") = True OrElse Session.Item("giTE_SelfEditingOnly") = True Then
            If cmbViewBy.SelectedIndex <> 1 Then
                If Session.Item("gs_UserID") <> txtEmpProj.Text.Trim Then
                    If ViewState("DCAA_Compliant") = True Then
                        Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot save time entry with this" & Session.Item("gs_Employee_CusLabels_0") & "ID.", "", False, "", Page.Title)
                    End If
                    Exit Sub
                End If
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                If Session.Item("gs_UserID") <> txtEmpProj2.Text.Trim Then
                    If ViewState("DCAA_Compliant") = True Then
                        Alert.Show("DCAA Compliant setting is enabled in 'Global Setting' screen. You cannot save time entry with this " & Session.Item("gs_Employee_CusLabels_0") & " ID.", "", False, "", Page.Title)
                    End If
                    Exit Sub
                End If
            End If
        End If
        AJAXSaveTE = fp_Save(pIsQuickAdd)

        If AJAXSaveTE Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
        End If

        ' Quick-add saves return here, before the main form's buttons are touched.
        If pIsQuickAdd Then Exit Sub

        lnkSave.Enabled = False

        ' A failed save leaves the form editable so the user can correct it and save again.
        If AJAXSaveTE = False Then
            lnkSave.Enabled = True
            lnkUpdate.Enabled = False
            lnkPrint.Enabled = True
            lnkDelete.Enabled = False
            lnkCancelAll.Enabled = True 'To make it enable for New mode
            Exit Sub
        Else
            ' In add-new mode a successful save starts the next blank entry immediately. Otherwise
            ' the saved entry is covered and switched to update mode.
            If Session.Item("RBAddNewModeTE") = True Then
                fp_New(Nothing)
            Else
                ImgCover.Visible = True
                lnkDelete.Enabled = False
                lnkUpdate.Enabled = True
                lnkSave.Enabled = False
                lnkNew.Enabled = True
            End If
        End If

        ' Blocks the client-side click as well, since a disabled link's onclick script can still
        ' run.
        If lnkDelete.Enabled = False Then
            lnkDelete.Attributes.Add("onclick", "javascript:return false;")
        End If
    End Sub

    ''' <summary>
    ''' Validates the entry and calls saveTimeEntry. Returns True on success; every Exit Function
    ''' path returns False, the Boolean default.
    ''' </summary>
    Private Function fp_Save(Optional pIsQuickAdd As Boolean = False) As Boolean
        txtBufferState.Value = "0"
        ' Required fields are the activity and both id boxes; if any is blank, Save is re-enabled
        ' and the user is alerted.
        If (txtActivity.Text.Trim.Equals(String.Empty) Or txtEmpProj.Text.Trim.Equals(String.Empty) Or txtEmpProj2.Text.Trim.Equals(String.Empty)) Then
            lnkSave.Enabled = True
            ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Please enter required fields.'); </script>")
            Exit Function
        End If

        ' Activity
        If Not gf_IsActivityExists(txtActivity.Text.Trim()) Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(TC1_AJAX), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','The Activity you entered does not exist.'); </script>")
            txtActivity.Text = ""
            Exit Function
        End If

        ' When this setting is on, gf_AllowTimeExpAfterProjectStartDate returning True for the
        ' project and date blocks the save.
        If ViewState("ALLOW_ENTRY_ON_AND_AFTER_PSD") = True Then
            Dim ProjStartDateStr As String
            Dim ProjectID As String

            If pIsQuickAdd Then
                ProjStartDateStr = txtQEDate.Text.Trim

                ProjectID = txtQEEmpProj.Text.Trim
            Else
                ProjStartDateStr = txtTEDate.Text.Trim
            End If
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                ProjectID = txtEmpProj2.Text.Trim
            Else
                ProjectID = txtEmpProj.Text.Trim
            End If

            If gf_AllowTimeExpAfterProjectStartDate(ProjectID, ProjStartDateStr) Then
                Alert.Show("Your settings prevent you from entering a date before " & Session.Item("gs_Project_CusLabels_0") & " start date.", "alert", False, "MID", "Information")
                Exit Function
            End If
        End If

        Dim AllowZeroHourEntry As Boolean
        Dim txtFields() As System.Web.UI.WebControls.TextBox = {txtOther1, txtOther2, txtOther3, txtOther4, txtOther5, txtOther6}
        Dim fieldTypes() As String = {Session("Other1TypeAct").ToString(), Session("Other2TypeAct").ToString(), Session("Other3TypeAct").ToString(), Session("Other4TypeAct").ToString(), Session("Other5TypeAct").ToString(), Session("Other6TypeAct").ToString()}
        ' A failed custom-field check only moves focus to the first field; the save continues.
        If Not fp_ValidateActivity_CustomFields(txtFields, fieldTypes) Then
            txtOther1.Focus()
        End If
        ' Whichever hours box is hidden is given the visible box's value, so both hold the same
        ' hours before saving.
        If txtaHours.Attributes.CssStyle("display") = "none" Then
            txtaHours.Text = txtTEHours.Text
        End If
        If txtTEHours.Attributes.CssStyle("display") = "none" Then
            txtTEHours.Text = txtaHours.Text
        End If


        AllowZeroHourEntry = gf_GetSettings(Session.Item("cnGlobal"), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "0", False, "", False)

        ' Resets the change markers for all six custom fields to No after validation.
        hdnTrackManuallyCustomChange.Value = "C1-No|C2-No|C3-No|C4-No|C5-No|C6-No"

        ' Both branches save the same way; only the non-zero branch returns straight after a
        ' quick-add save, before resetting the form.
        If AllowZeroHourEntry = True Then
            If saveTimeEntry(pIsQuickAdd) = False Then
                Return False
            End If
            If Session.Item("RBAddNewModeTE") = True Then
                fp_New(Nothing)
            Else
                lnkSave.Enabled = False
                lnkAttachFiles.Visible = True
                lnkWorkFlow.Visible = True
            End If
            Return True
        Else
            If saveTimeEntry(pIsQuickAdd) = False Then
                Return False
            End If

            If pIsQuickAdd Then Return True

            If Session.Item("RBAddNewModeTE") = True Then
                fp_New(Nothing)
            Else
                lnkSave.Enabled = False
                lnkAttachFiles.Visible = True
                lnkWorkFlow.Visible = True
            End If
            Return True
        End If


    End Function

    ''' <summary>
    ''' Returns the FSMinHours value of a fee-schedule detail row matching the schedule, employee or
    ''' employee group, and activity or activity group, or an empty string when pFSID is blank or
    ''' nothing matches.
    ''' </summary>
    Function ff_SearchFeeSchedMinHours(ByVal pFSID As String, ByVal pEmpID As String, ByVal pEmpGroup As String, ByVal pActID As String, ByVal pActivityGroup As String) As String
        Dim ls_RowFilter As String = ""
        Dim li_RowIndex As Integer = 0
        Dim ls_SQLString As String = ""
        Dim ls_MinHours As String
        Dim ldv_dv As DataView = Nothing

        ' Appending an empty string turns Nothing arguments into empty strings, so the blank
        ' checks below work for both.
        pFSID = pFSID & ""
        pEmpID = pEmpID & ""
        pEmpGroup = pEmpGroup & ""
        pActID = pActID & ""
        pActivityGroup = pActivityGroup & ""

        ls_MinHours = ""
        If Not pFSID = "" Then
            ' The first UNION branch expands employee groups into EGEmployeeID rows, and the
            ' second expands activity groups into AGActivityID rows. This lets the row filter
            ' match an id either directly or through group membership.
            ls_SQLString = "SELECT FeeScheduleDetail.FSID, FeeScheduleDetail.ActivityID, FeeScheduleDetail.FSBillRate, " & _
                                   "FeeScheduleDetail.FSOTMulti, FeeScheduleDetail.EmployeeID, FeeScheduleDetail.FSDirectMulti, " & _
                                   "FeeScheduleDetail.EGID, FeeScheduleDetail.AGID, FeeScheduleDetail.FSBRMarkup, FeeScheduleDetail.FSCostRate, " & _
                                   "FeeScheduleDetail.FSMinHours, EmployeeGroupDetail.EmployeeID AS EGEmployeeID, " & _
                                   "NULL as AGActivityID " & _
                                   "FROM FeeScheduleDetail LEFT JOIN EmployeeGroupDetail ON " & _
                                   "FeeScheduleDetail.EGID = EmployeeGroupDetail.EGID "
            ls_SQLString = ls_SQLString & "WHERE (((FeeScheduleDetail.FSID)='" & pFSID.Replace("'", "''") & "'))"
            ls_SQLString = ls_SQLString & " UNION "
            ls_SQLString = ls_SQLString & "SELECT FeeScheduleDetail.FSID, FeeScheduleDetail.ActivityID, FeeScheduleDetail.FSBillRate, " & _
                                   "FeeScheduleDetail.FSOTMulti, FeeScheduleDetail.EmployeeID, FeeScheduleDetail.FSDirectMulti, " & _
                                   "FeeScheduleDetail.EGID, FeeScheduleDetail.AGID, FeeScheduleDetail.FSBRMarkup, FeeScheduleDetail.FSCostRate, " & _
                                   "FeeScheduleDetail.FSMinHours, NULL as EGEmployeeID, " & _
                                   "ActivityGroupDetail.ActivityID AS AGActivityID " & _
                                   "FROM FeeScheduleDetail LEFT JOIN ActivityGroupDetail ON " & _
                                   "FeeScheduleDetail.AGID = ActivityGroupDetail.AGID "
            ls_SQLString = ls_SQLString & "WHERE (((FeeScheduleDetail.FSID)='" & pFSID.Replace("'", "''") & "'));"
            ' Assigns the page field f_dt, the same field ddRows_SelectedIndexChanged binds to the
            ' grid.
            f_dt = gf_GetDataTable2(Session.Item("cnGlobal"), ls_SQLString, True)
            ldv_dv = New DataView(f_dt)
        End If

        ' For example, pFSID FS1 and pEmpID E1 give FSID = 'FS1' AND ((EmployeeID = 'E1') OR
        ' (EGEmployeeID = 'E1')). Each extra non-blank argument adds another AND clause.
        ls_RowFilter = "FSID = '" & Trim(pFSID) & "'"
        If Not pEmpID = "" Then
            ls_RowFilter = ls_RowFilter & " AND ((EmployeeID = '" & Trim(pEmpID) & "') OR (EGEmployeeID = '" & Trim(pEmpID) & "'))"
        End If
        If Not pEmpGroup = "" Then
            ls_RowFilter = ls_RowFilter & " AND EGID = '" & Trim(pEmpGroup) & "'"
        End If
        If Not pActID = "" Then
            ls_RowFilter = ls_RowFilter & " AND ((ActivityID = '" & Trim(pActID) & "') OR (AGActivityID = '" & Trim(pActID) & "'))"
        End If
        If Not pActivityGroup = "" Then
            ls_RowFilter = ls_RowFilter & " AND AGID = '" & Trim(pActivityGroup) & "'"
        End If

        ' No view exists when pFSID was blank, so the empty result is returned.
        If ldv_dv Is Nothing Then
            Return ls_MinHours
        End If

        ldv_dv.RowFilter = ls_RowFilter

        'Select those rows which satisfies row filter
        If ldv_dv.Count > 0 Then
            ' DataView.Find searches on the Sort key, so sorting by FSID is required before
            ' finding a row with this schedule id.
            ldv_dv.Sort = "FSID"
            li_RowIndex = ldv_dv.Find(Trim(pFSID))
            If li_RowIndex >= 0 Then
                ls_MinHours = ldv_dv.Item(li_RowIndex).Item("FSMinHours") & ""
            Else
                ls_MinHours = ""
            End If
        Else
            ls_MinHours = ""
        End If

        Return ls_MinHours
    End Function

End Class
