Imports System.Web.Mail
Imports System.Web.UI
Imports BQExchange
Imports System.Web.UI.HtmlControls
Imports WebSuite.AJAXEngine
Imports WebSuite.AllocateHrsUnits.Project_AllocateHrsUnits

Namespace AllocateHrsUnits
    Partial Public Class Project_AllocateHrsUnits
        Inherits BasePage

#Region "CodeSection1 - Object Declarations"

#End Region


#Region "CodeSection1 - Update the Allocation record"

        ''' <summary>
        ''' Copies the form fields into Obj_ProjCtrl2, validates the dates, saves the record, then
        ''' runs both notification passes. The method returns early, before the save and before the
        ''' event-log line at the end, when no line is selected, when employee or project is blank,
        ''' or when the dates are reversed.
        ''' </summary>
        Private Sub fp_UpdateAllocation()

            '11/10/2010 - Restrict update when updated by mistake without navigating from different record or clicking on New button

            ''07/30/2008 - Cannot update allocation record directly
            If lineid.Value.Length = 0 Then Exit Sub

            '11/20/2009 - do not update data if employee name and project are blank

            If txtEmployee.Text.Trim.Equals(String.Empty) Or txtProject.Text.Trim.Equals(String.Empty) Then
                ' Both employee and project are required; with either one blank, nothing is saved
                ' or logged.
                Exit Sub
            End If

            ' EmployeeID and ProjectID are always overwritten, while the optional fields below are
            ' set only when their boxes are filled. An empty box therefore leaves whatever value
            ' Obj_ProjCtrl2 already holds.
            Obj_ProjCtrl2.EmployeeID = txtEmployee.Text
            Obj_ProjCtrl2.ProjectID = txtProject.Text

            If Not txtActivity.Text = "" Then

                ' An activity code goes into exactly one of ExpenseID or ActivityID, and the other
                ' is blanked. The choice depends on whether hdnActivity marks it as an expense or
                ' expense group.
                If hdnActivity.Value.Trim = "Expense" OrElse hdnActivity.Value.Trim = "ExpenseGroup" Then
                    Obj_ProjCtrl2.ExpenseID = txtActivity.Text
                    Obj_ProjCtrl2.ActivityID = ""
                Else
                    Obj_ProjCtrl2.ActivityID = txtActivity.Text
                    Obj_ProjCtrl2.ExpenseID = ""
                End If

            End If

            Obj_ProjCtrl2.LineID = lineid.Value

            If Not hdnItemDescription.Value.Trim = "" Then
                Obj_ProjCtrl2.ItemDescription = hdnItemDescription.Value.Trim
            End If

            If Not txtControlUnits.Text = "" Then
                ' ControlHours and ControlUnits both come from txtControlUnits, so they always
                ' carry the same number. CDbl throws on text that is not numeric.
                Obj_ProjCtrl2.ControlHours = CDbl(txtControlUnits.Text)
            End If

            If Not txtControlUnits.Text = "" Then
                Obj_ProjCtrl2.ControlUnits = CDbl(txtControlUnits.Text)
            End If
            Dim fs_StartDate As String
            Dim fs_EndDate As String

            fs_StartDate = txtStartDate.Text
            fs_EndDate = txtEndDate.Text

            '08/06/2008 - Validation that start date cannot be later than end date

            If Not fs_StartDate = "" And Not fs_EndDate = "" Then
                If Not fs_StartDate = fs_EndDate Then
                    ' A start later than the end shows an alert and leaves the method before
                    ' anything is saved.
                    If CDate(fs_StartDate) > CDate(fs_EndDate) Then
                        Alert.Show("Start Date of the Task cannot be after End Date", "", False, "", Page.Title)
                        Exit Sub
                    End If
                End If
                If Not fs_StartDate = fs_EndDate Then
                    If CDate(fs_EndDate) < CDate(fs_StartDate) Then
                        Alert.Show("End Date of the Task cannot be before Start Date", "", False, "", Page.Title)
                        Exit Sub
                    End If
                End If
            End If

            ' The raw entered dates are stored before the delay adjustment below is given the same
            ' strings.
            Obj_ProjCtrl2.StartDate = fs_StartDate
            Obj_ProjCtrl2.EndDate = fs_EndDate

            If txtEmployee.Text <> "" Then

                ' IsEmpGroup is set explicitly in both cases, so switching from a group to a
                ' single employee clears the stored group flag.
                If hdnEmployee.Value.Trim = "IsGroup" Then
                    Obj_ProjCtrl2.IsEmpGroup = True
                Else
                    '8/4/2008 - Ticket # 1380
                    'While updating a record, the current optionvalue of employee field was not being updated to the table.
                    Obj_ProjCtrl2.IsEmpGroup = False
                End If

            End If

            If txtActivity.Text <> "" Then

                ' An ExpenseGroup sets IsGroup and IsExpGroup, an ActivityGroup sets IsGroup only,
                ' and a plain activity or expense clears both flags.
                If hdnActivity.Value.Trim = "ExpenseGroup" OrElse hdnActivity.Value.Trim = "ActivityGroup" Then
                    Obj_ProjCtrl2.IsGroup = True
                    If hdnActivity.Value.Trim = "ExpenseGroup" Then
                        Obj_ProjCtrl2.IsExpGroup = True
                    Else
                        Obj_ProjCtrl2.IsExpGroup = False
                    End If
                Else
                    '8/4/2008 - Ticket # 1380
                    Obj_ProjCtrl2.IsGroup = False
                    Obj_ProjCtrl2.IsExpGroup = False
                End If
            End If

            ' CInt throws if the selected priority value or the delay text is not numeric.
            If Not ddPriority.SelectedItem.Value = "" Then
                Obj_ProjCtrl2.Priority = CInt(ddPriority.SelectedItem.Value)
            End If


            If Not (txtDelay.Text.Trim = "") Then
                Obj_ProjCtrl2.Delay = CInt(txtDelay.Text.Trim)
            End If

            ' The predecessor list may have no selection, so SelectedItem is checked for Nothing
            ' before its Value is read.
            If Not (ddPredecessorTask.SelectedItem Is Nothing) Then
                If Not ddPredecessorTask.SelectedItem.Value = "" Then
                    Obj_ProjCtrl2.PredecessorTask = ddPredecessorTask.SelectedItem.Value
                End If
            End If


            If Not (txtPercentComplete.Text.Trim = "") Then
                Obj_ProjCtrl2.PercentComplete = CInt(txtPercentComplete.Text.Trim)
            End If

            If Not txtAllocateMemo.Text = "" Then
                Obj_ProjCtrl2.AllocateMemo = txtAllocateMemo.Text
            End If

            ' fp_CheckIfDateChanged and the delay adjustment run before fb_EndDateChanged is
            ' tested and before the save, which keeps this order.
            fp_CheckIfDateChanged()

            fp_AdjustStartAndEndDateForDelay(Obj_ProjCtrl2, fs_StartDate, fs_EndDate)

            If fb_EndDateChanged Then
                ' When the end date changed and fp_CheckConflict finds dependent tasks, only a
                ' client-side confirm is registered, with its answer going to
                ' hid_UpdateDependentTasks. The save below still runs in this request either way.
                If fp_CheckConflict(lineid.Value, fs_EndDate) Then
                    BQJavaScriptGlobalLib.Confirm("The Start Date of other tasks that are dependent on this task will change. Do you want to update the dependent tasks automatically?", "hid_UpdateDependentTasks", "Allocate", "Ok", "Cancel", "false")
                End If
            End If

            ' On a successful save, the ALLOCATION pass runs before the NOTIFICATIONS pass. Both
            ' receive values read back from Obj_ProjCtrl2, and ControlHours becomes the "Hours"
            ' figure in fp_Send's messages.
            If Obj_ProjCtrl2.UpdateRecord(True) = True Then
                Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                fp_SendNotificationsAndEmails("ALLOCATION", lineid.Value, Obj_ProjCtrl2.StartDate, Obj_ProjCtrl2.EndDate, Obj_ProjCtrl2.IsExpense, ViewState("ID"), Obj_ProjCtrl2.ControlHours, Obj_ProjCtrl2.ProjectID)
                fp_SendNotificationsAndEmails("NOTIFICATIONS", lineid.Value, Obj_ProjCtrl2.StartDate, Obj_ProjCtrl2.EndDate, Obj_ProjCtrl2.IsExpense, ViewState("ID"), Obj_ProjCtrl2.ControlHours, Obj_ProjCtrl2.ProjectID)


                ' 14/08/2009 - Reset controls units and Activity ID or Expense ID.
                txtControlUnits.Text = String.Empty
                ' Clearing must follow the notification calls because the ALLOCATION pass reads
                ' txtActivity. Emptying lineid makes a second click stop at the guard at the top.
                txtActivity.Text = String.Empty
                lineid.Value = ""
            Else
                ' On failure the object's own ConfirmationMessage is shown, and the form and
                ' lineid are left as they were.
                Alert.Show(Obj_ProjCtrl2.ConfirmationMessage, "", False, "", Page.Title)
            End If

            ' The Modify event is logged after every save attempt that got past the validations,
            ' whether it succeeded or failed.
            mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Project Control", "Modify", txtProject.Text)

        End Sub
#End Region


#Region "CodeSection1 - Delete the Allocation record"

        ''' <summary>
        ''' Deletes the selected allocation line, clears the entry boxes and disables Update. The
        ''' line ID is recorded in the ID-change history as both the old and the new value.
        ''' </summary>
        Private Sub fp_DeleteAllocation()

            ' With no line selected, nothing is deleted or logged.
            If lineid.Value.Length = 0 Then Exit Sub

            Obj_ProjCtrl2.LineID = lineid.Value

            If Obj_ProjCtrl2.DeleteRecord() = True Then
                Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data deleted successfully','MID'); </script>")
                txtActivity.Text = String.Empty
                txtControlUnits.Text = String.Empty
                lnkUpdate.Enabled = False
                ' lineid is not cleared here, so its value is still available for this history
                ' record.
                mdlGProc.gp_ChangeIDHistoryAddRecord(1, "EmployeeProjectData", lineid.Value, lineid.Value, Session("gs_UserID").ToString)

            End If
            ' The Delete event is logged whether or not DeleteRecord succeeded.
            mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Project Control", "Delete", txtProject.Text)
        End Sub
#End Region

#Region "CodeSection8 - Send Notifications"

        ''' <summary>
        ''' Builds one "updated" message and one "completed" message from the task details. It then
        ''' routes each NotificationMembers row to in-app messages and to one of two comma-separated
        ''' email lists. The emails are sent last, one per list, from the current user's address or
        ''' else from pls_EmailFrom.
        ''' </summary>
        Private Sub fp_Send(ByVal pls_EmailFrom As String, ByVal pdtEmployee As DataTable, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pIsExpense As Short, ByVal pID As String, ByVal pUnits As Double, ByVal pProjectID As String)

            Dim li_Cnt As Integer
            Dim ls_EmployeeEmailsBefore As String
            Dim ls_EmployeeEmailsAfter As String
            Dim ls_EmailMessageBefore As String
            Dim ls_EmailMessageAfter As String
            Dim ls_User As String
            Dim ls_OutgoingEmailAddress As String
            Dim lds_Records As DataTable
            Dim ls_SQL As String = ""

            ' The sender is the logged-in user's own email, and the SMTP setting is used only when
            ' that lookup comes back empty.
            ls_OutgoingEmailAddress = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee " & "WHERE EmployeeID = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
            If ls_OutgoingEmailAddress = "" AndAlso ls_OutgoingEmailAddress = "" Then
                ls_User = String.Empty
                ls_OutgoingEmailAddress = pls_EmailFrom
            End If

            ' 8/22/2007 Number of hours
            ls_EmailMessageAfter = ls_EmailMessageAfter & "<br />Below Task has been updated" & vbCrLf
            ' The message strings start out as Nothing, and VB concatenation treats that as "", so
            ' the first append yields plain text. Each detail line is prefixed with <br /> because
            ' the text is used as an email body and as an in-app message.
            ls_EmailMessageAfter = ls_EmailMessageAfter & "<br />Start Date: " & pStartDate & vbCrLf
            ls_EmailMessageAfter = ls_EmailMessageAfter & "<br />End Date: " & pEndDate & vbCrLf
            ls_EmailMessageAfter = ls_EmailMessageAfter & "<br />Hours: " & pUnits & vbCrLf
            ls_EmailMessageAfter = ls_EmailMessageAfter + ("<br />" & Session("gs_Project_CusLabels_0") & ": " & pProjectID & vbCrLf)
            ' With pIsExpense 0 the ID is labelled with the activity custom label, and otherwise
            ' with the expense custom label.
            ls_EmailMessageAfter = ls_EmailMessageAfter + ("<br />" & If(pIsExpense = "0", Session("Activity_CustomLabel"), Session("EC_CustomLabel")) & ": " & pID & vbCrLf)
            ls_EmailMessageAfter = ls_EmailMessageAfter & "<br />*******************************************************" & vbCrLf & vbCrLf

            '  8/22/2007 Added Number of hours
            ls_EmailMessageBefore = ls_EmailMessageBefore & "<br />Below Task has been completed" & vbCrLf
            ls_EmailMessageBefore = ls_EmailMessageBefore & "<br />Start Date: " & pStartDate & vbCrLf
            ls_EmailMessageBefore = ls_EmailMessageBefore & "<br />End Date: " & pEndDate & vbCrLf
            ls_EmailMessageBefore = ls_EmailMessageBefore & "<br />Hours: " & pUnits & vbCrLf
            ls_EmailMessageBefore = ls_EmailMessageBefore + ("<br />" & Session("gs_Project_CusLabels_0") & ": " & pProjectID & vbCrLf)
            ls_EmailMessageBefore = ls_EmailMessageBefore + ("<br />" & If(pIsExpense = "0", Session("Activity_CustomLabel"), Session("EC_CustomLabel")) & ": " & pID & vbCrLf)
            ls_EmailMessageBefore = ls_EmailMessageBefore & "<br />*******************************************************" & vbCrLf & vbCrLf

            ls_EmployeeEmailsBefore = ""
            ls_EmployeeEmailsAfter = ""

            ' Each row is either one employee (IsGroup "0") or a group whose EmployeeID column
            ' holds a group ID. A group is expanded through EmployeeGroupDetail and each member is
            ' handled the same way as a single employee.
            For li_Cnt = 0 To pdtEmployee.Rows.Count - 1

                If pdtEmployee.Rows(li_Cnt)("IsGroup").ToString = "0" Then

                    ls_SQL = "SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & pdtEmployee.Rows(li_Cnt)("EmployeeID").ToString.Replace("'", "''") & "';"

                    ' NotificationMethod "0" means no email and "1" means no in-app message, so
                    ' any other value gets both. For example, method 2 with NotifyUpon 1 adds the
                    ' address to the "updated" list and also sends the "updated" message.
                    If Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "0" Then

                        If pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 1 Then  'On creation

                            ls_EmployeeEmailsAfter = ls_EmployeeEmailsAfter & gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                            ' A comma is added only after a non-empty address, so empty lookups
                            ' leave no doubled commas. For example, "a@x", then "", then "b@y"
                            ' builds "a@x,b@y,", and the trailing comma is removed after the loop.
                            If Not (ls_EmployeeEmailsAfter = "") And Not ls_EmployeeEmailsAfter.EndsWith(",") Then ls_EmployeeEmailsAfter = ls_EmployeeEmailsAfter & ","

                        ElseIf pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 2 Then 'on completion

                            ls_EmployeeEmailsBefore = ls_EmployeeEmailsBefore & gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                            If Not (ls_EmployeeEmailsBefore = "") And Not ls_EmployeeEmailsBefore.EndsWith(",") Then ls_EmployeeEmailsBefore = ls_EmployeeEmailsBefore & ","
                        End If

                    End If

                    ' 5/3/2006 - Employee Groups functionality added

                    If Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "1" And pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 1 Then  'On creation

                        ' In-app messages go out immediately inside the loop, before the sender
                        ' address is checked, so they are still sent even if the email step later
                        ' stops.
                        gf_SendMessage(ls_EmailMessageAfter, pdtEmployee.Rows(li_Cnt)("EmployeeID").ToString, HttpContext.Current.Session("gs_UserID"))

                    ElseIf Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "1" And pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 2 Then  'On completion

                        gf_SendMessage(ls_EmailMessageBefore, pdtEmployee.Rows(li_Cnt)("EmployeeID").ToString, HttpContext.Current.Session("gs_UserID"))

                    End If

                Else    'employee group

                    ' The group ID is quote-doubled and used to list the group's members, whose
                    ' addresses are then looked up one by one.
                    ls_SQL = "SELECT EmployeeID FROM EmployeeGroupDetail WHERE EGID='" & pdtEmployee.Rows(li_Cnt)("EmployeeID").ToString.Replace("'", "''") & "';"

                    lds_Records = gf_GetDataTable2(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), ls_SQL, True)

                    For Each ldr_Record As DataRow In lds_Records.Rows

                        ls_SQL = "SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & ldr_Record("EmployeeID").ToString.Replace("'", "''") & "';"

                        ' Email and message rules come from the group's own row, so every member
                        ' gets the group's method and NotifyUpon.
                        If Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "0" Then

                            If pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 1 Then  'On creation

                                ls_EmployeeEmailsAfter = ls_EmployeeEmailsAfter & gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                                If Not (ls_EmployeeEmailsAfter = "") And Not ls_EmployeeEmailsAfter.EndsWith(",") Then ls_EmployeeEmailsAfter = ls_EmployeeEmailsAfter & ","

                            ElseIf pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 2 Then 'on completion

                                ls_EmployeeEmailsBefore = ls_EmployeeEmailsBefore & gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                                If Not (ls_EmployeeEmailsBefore = "") And Not ls_EmployeeEmailsBefore.EndsWith(",") Then ls_EmployeeEmailsBefore = ls_EmployeeEmailsBefore & ","

                            End If

                        End If

                        If Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "1" And pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 1 Then  'On creation

                            gf_SendMessage(ls_EmailMessageAfter, ldr_Record("EmployeeID"), HttpContext.Current.Session("gs_UserID"))

                        ElseIf Not pdtEmployee.Rows(li_Cnt)("NotificationMethod").ToString = "1" And pdtEmployee.Rows(li_Cnt)("NotifyUpon").ToString = 2 Then  'On completion

                            gf_SendMessage(ls_EmailMessageBefore, ldr_Record("EmployeeID"), HttpContext.Current.Session("gs_UserID"))

                        End If

                    Next

                End If

            Next

            ' Strips the single trailing comma left by the appends, turning "a@x,b@y," into
            ' "a@x,b@y".
            If ls_EmployeeEmailsAfter.EndsWith(",") Then ls_EmployeeEmailsAfter = ls_EmployeeEmailsAfter.Substring(0, ls_EmployeeEmailsAfter.Length - 1)
            If ls_EmployeeEmailsBefore.EndsWith(",") Then ls_EmployeeEmailsBefore = ls_EmployeeEmailsBefore.Substring(0, ls_EmployeeEmailsBefore.Length - 1)

            ' The stop happens only when both the user's email and the SMTP setting are blank and
            ' at least one list has recipients. A SUPERVISOR user is pointed to Mail Settings, and
            ' anyone else to their own Employee record. No email is sent in either case.
            If (ls_OutgoingEmailAddress = "" And Not ls_EmployeeEmailsAfter = "") Or (ls_OutgoingEmailAddress = "" And Not ls_EmployeeEmailsBefore = "") Then

                If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then

                    ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Warning!", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Your email address is blank in the Employee screen and therefore cannot send email.'); </script>")
                    Exit Sub

                Else

                    ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Warning!", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please specify an Outgoing Email Address in Mail Settings.'); </script>")
                    Exit Sub

                End If

            End If


            Dim ls_Body As String

            ' Each non-empty list gets one email with subject "Web Suite Tasks", and an empty list
            ' sends nothing.
            If Not ls_EmployeeEmailsAfter = "" Then
                ls_Body = "The following task(s) were Updated."
                ls_Body = ls_Body + "Here are the details of the task(s):" & vbCrLf & vbCrLf
                ls_Body = ls_Body + ls_EmailMessageAfter


                gf_SendEmail(ls_EmployeeEmailsAfter, "", "", ls_OutgoingEmailAddress, "Web Suite Tasks", ls_Body)

            End If

            If Not ls_EmployeeEmailsBefore = "" Then
                ls_Body = "The following task(s)were completed. "
                ls_Body = ls_Body + "Here are the details of the task(s):" & vbCrLf & vbCrLf
                ls_Body = ls_Body + ls_EmailMessageBefore


                gf_SendEmail(ls_EmployeeEmailsBefore, "", "", ls_OutgoingEmailAddress, "Web Suite Tasks", ls_Body)
            End If


        End Sub

#End Region

#Region "Update Click event"
        ''' <summary>
        ''' Update, New, Save and Delete each pass straight to their fp_ routine, and the sort
        ''' command passes to fp_Sort.
        ''' </summary>
        Protected Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click
            fp_UpdateAllocation()
        End Sub

#End Region

#Region "New Click Event"
        Protected Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
            fp_New()
        End Sub
#End Region

#Region "Save Click event"
        Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
            fp_SaveAllocation()
        End Sub
#End Region

#Region "Delete Click event"
        Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
            fp_DeleteAllocation()
        End Sub
#End Region


#Region "OnTextChange Event of Project Name Textbox"
        ''' <summary>
        ''' Reloads the cached employee/vendor and item lists for the newly typed project and
        ''' records in Session whether project control items exist for it. Focus then moves to the
        ''' employee box.
        ''' </summary>
        Protected Sub txtProject_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProject.TextChanged
            Session("Viewby") = Session("gs_Project_CusLabels_0").ToString
            Dim _objGetDataTables As GetDataTables = Nothing
            ' The data provider setting "JET" selects the MS Access flavour of GetDataTables, and
            ' any other value selects SQL.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                _objGetDataTables = New GetDataTables(DirectCast(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)

            Else
                _objGetDataTables = New GetDataTables(DirectCast(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)

            End If

            _objGetDataTables.CurrentProjectID = txtProject.Text.Trim
            Dim li_Use2Vis As Integer = 1
            Dim ls_ProjectID As String = txtProject.Text.Trim

            ' A non-empty result from gf_GetProjectCtrlItems switches project control on, both for
            ' the table builder and in Session("UseProjectCtrl").
            If Not mdlTimeExpense.gf_GetProjectCtrlItems(li_Use2Vis, ls_ProjectID, DirectCast(Session("cnGlobal"), OleDb.OleDbConnection)).Trim = "" Then

                _objGetDataTables.ProjectControl = True
                Session("UseProjectCtrl") = True
            Else

                _objGetDataTables.ProjectControl = False
                Session("UseProjectCtrl") = False

            End If


            '17-08-2011 Changes made for Splitting Tasks to Employee and Vendor to Check all employees requested.
            _objGetDataTables.GetAllEmployeeData = True


            ' Save is enabled only when ViewState("AllowAddNew") is True.
            If ViewState("AllowAddNew") = True Then
                lnkSave.Enabled = True
            Else
                lnkSave.Enabled = False
            End If
            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
            ' For a non-SUPERVISOR user, the logged-in user and the employee-control setting are
            ' applied before the item list is built. A SUPERVISOR gets the item list without those
            ' restrictions.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                _objGetDataTables.CurrentProjectID = txtProject.Text.Trim
                _objGetDataTables.CurrentUserLoggedIn = Session("gs_UserID").ToString
                _objGetDataTables.SkipEmployeeControl = Session("Allocate_EmployeeControl")
                Session("ProjCtrl2Act") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999, True)
            Else

                Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
                Session("ProjCtrl2Act") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999, True)

            End If
            txtEmployee.Focus()
        End Sub
#End Region

#Region "OnTextChange Event of Employee Name Textbox"
        ''' <summary>
        ''' Runs only when the view-by list shows the employee label. It rebuilds the cached project
        ''' list and item list for the typed employee.
        ''' </summary>
        Protected Sub txtEmployee_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmployee.TextChanged
            If ddViewBy.Text = Session("gs_Employee_CusLabels_0") Then

                Dim _objGetDataTables As GetDataTables = Nothing
                If Session("gs_DataProvider").ToUpper = "JET" Then
                    _objGetDataTables = New GetDataTables(DirectCast(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)

                Else
                    _objGetDataTables = New GetDataTables(DirectCast(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)

                End If

                _objGetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                _objGetDataTables.CurrentEmployeeID = txtEmployee.Text.Trim
                _objGetDataTables.SkipEmployeeControl = Session("Allocate_EmployeeControl")


                '11-08-2011 Changes made for Splitting Tasks to Employee and Vendor to Check all employees requested.
                _objGetDataTables.GetAllEmployeeData = True
                _objGetDataTables.CurrentUserLoggedIn = Session("gs_UserID").ToString

                If ViewState("AllowAddNew") = True Then
                    lnkSave.Enabled = True
                Else
                    lnkSave.Enabled = False
                End If
                Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()

                If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    _objGetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                    _objGetDataTables.CurrentEmployeeID = txtEmployee.Text.Trim
                    _objGetDataTables.CurrentUserLoggedIn = Session("gs_UserID").ToString
                    _objGetDataTables.SkipEmployeeControl = Session("Allocate_EmployeeControl")
                    _objGetDataTables.RestrictToManager = Session("Allocate_AllowViewAllProjects")

                    ' chkShowActiveProjOnly chooses between active projects and all projects in
                    ' both branches.
                    If chkShowActiveProjOnly.Checked Then
                        ' A non-SUPERVISOR user reads the ControlProject table with
                        ' RestrictToManager taken from the Allocate_AllowViewAllProjects setting.
                        ' A SUPERVISOR reads the plain Projects table with no calling page.
                        Session("ProjCtrl2Proj") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.ControlProject, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999, True)
                    Else
                        Session("ProjCtrl2Proj") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.ControlProject, BQENUMS.BQWS_Status.All, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999, True)
                    End If

                Else

                    If chkShowActiveProjOnly.Checked Then
                        Session("ProjCtrl2Proj") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    Else
                        Session("ProjCtrl2Proj") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.All, BQENUMS.BQWS_CallingPage.None, "", 999, True)
                    End If

                End If
                _objGetDataTables.CurrentProjectID = txtEmployee.Text.Trim

                ' A SUPERVISOR always skips employee control for the item list. Others have it
                ' turned off only when the Allocate_EmployeeControl setting is the string "False",
                ' and otherwise keep the value set earlier.
                If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    If Session("Allocate_EmployeeControl") = "False" Then
                        _objGetDataTables.SkipEmployeeControl = False
                    End If
                Else
                    _objGetDataTables.SkipEmployeeControl = True
                End If

                Session("ProjCtrl2Act") = _objGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999, True)
            End If
        End Sub

#End Region

#Region "Sorting Code for DataGrid"
        Protected Sub gridEmpControlData_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridEmpControlData.SortCommand
            fp_Sort(e)
        End Sub

#End Region

    End Class

End Namespace
