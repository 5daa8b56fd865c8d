' Handles the un-submit, approve, reject and submit actions of a time-entry form.
' cmdSubmit_ClickTC loads TimeEntry rows using a WHERE clause kept in session, then walks the
' TEIDs stored in session. On each matching unposted row it changes ApprovalStatus, TEPosted,
' ApprovedBy and LastUpdated according to which radio button is checked. All changed rows are
' written back in one adapter update, and a notification goes out only if the branches left both a
' message and a recipient list. fp_getEmpCliProjManager resolves an approver ID from the project,
' client or employee tables, and lnkOK_Click passes the OK link to fp_OK.
Imports System.Data.OleDb

Partial Public Class SubmitForm
    Inherits System.Web.UI.Page



#Region "Process AddEditTime Form"



    ''' <summary>
    ''' Returns True once the loop, the database update and any notification finish, and False after
    ''' logging an exception raised inside the Try.
    ''' </summary>
    Friend Function cmdSubmit_ClickTC(ByVal conn As OleDbConnection) As Boolean
        ' Session must hold the array of selected TEIDs; if it is missing, the For Each inside the
        ' Try throws, and the function logs the error and returns False.
        Dim strTEIDs As String() = CType(Session("SubmitTEIDs"), String())
        Dim rowsTE() As DataRow
        Dim dataTE As DataSet
        Dim adpTE As OleDbDataAdapter
        Dim cmdTE As OleDbCommandBuilder
        Dim strSQLTE As String

        Dim strSpecifiedID As String
        Dim strApprovedBy As String
        Dim strMessage As String
        Dim strResultMessage As String
        Dim strCurrentTEID As String
        Dim strCurrentEmpManager As String
        Dim strEmpProjID As String
        ' Passed to the workflow and recipient-list helpers; the final send step checks it for
        ' Nothing or empty before any notification goes out.
        Dim strEmailAddresses As String()

        dataTE = New DataSet()

        strMessage = ""
        strSpecifiedID = ""
        strCurrentEmpManager = ""

        ' OleDbCommandBuilder derives its UPDATE statement from this SELECT, so every column
        ' assigned later in the loop has to be listed here.
        strSQLTE = "SELECT TimeEntry.ProjectID, TimeEntry.EmployeeID,TimeEntry.TEPosted, " &
            "TimeEntry.LastUpdated,TimeEntry.TEBillStatus,TimeEntry.TEID,TimeEntry.ApprovedBy, TimeEntry.ApprovalStatus "

        ' Other1 is selected only under the same session flag that guards every write to Other1;
        ' assigning a column absent from the DataTable would throw.
        If Session("UseCustomSubmitalValidation") = True Then
            strSQLTE = strSQLTE & ",TimeEntry.Other1 "
        End If
        strSQLTE = strSQLTE & " FROM TimeEntry "

        ' Only the first true flag, checked in this order, adds its stored WHERE clause; with none
        ' set, the query reads the whole TimeEntry table.
        If Session("FROM_TCSV") = True Then
            strSQLTE = strSQLTE + Session("TCSV_Where")
        ElseIf Session("FROM_TCWV") = True Then
            strSQLTE = strSQLTE + Session("TCWV_Where")
        ElseIf Session("SIMPLETE") = True Then
            strSQLTE = strSQLTE + Session("TCST_Where")
        ElseIf Session("TEReviewer") = True Then
            strSQLTE = strSQLTE + Session("TERevSqlWhere")
        End If

        adpTE = New OleDbDataAdapter(strSQLTE, conn)
        cmdTE = New OleDbCommandBuilder(adpTE)
        dataTE.EnforceConstraints = False

        ' Fill runs before the Try, so a failing query is not logged here and reaches the caller
        ' as an exception.
        adpTE.Fill(dataTE, "dataTE")

        Try
            ' Replaced only when a posted entry is met without custom validation enabled.
            strResultMessage = "Selected entries were successfully Submitted for Approval"

            'Post dataset data to server
            For Each strCurrentTEID In strTEIDs
                '       find the corresponding row in the TimeEntry basetable dataset
                '       perform the Approve or Reject logic
                '       if approved, mark the posted datetime field properly
                '       if approved and the approver is also the approver of the project post
                '       post data to server
                If strCurrentTEID IsNot Nothing Then
                    ' The TEID is quoted as a string literal in the DataTable filter expression;
                    ' only the first matching row is used below.
                    rowsTE = dataTE.Tables("dataTE").Select("TEID='" & strCurrentTEID.ToString & "'")
                Else
                    rowsTE = Nothing
                End If

                ' The WorkFlow ActionBy is read before any change; only the reject branch uses it,
                ' copying it into ls_EmpEntryBelongTo when it is non-empty.
                strCurrentEmpManager = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ActionBy FROM WorkFlow  WHERE LinkedRecordID='" & Replace(strCurrentTEID, "'", "''") & "';",
                                                                      Web.HttpContext.Current.Session("cnGlobal"))

                If rowsTE IsNot Nothing AndAlso rowsTE.Length > 0 Then
                    ' Called with the row as loaded, before any of the status changes below are
                    ' applied.
                    mdlGProc.gp_ProcessWorkFlow(Me.Page, rowsTE(0), "TimeEntry", Nothing, strEmailAddresses)

                End If

                'if this entry has already been approved and we try approve once again, skip it
                If rowsTE IsNot Nothing AndAlso rowsTE.Length > 0 Then

                    ' Only unposted entries reach the action branches. For posted ones, custom
                    ' validation only refreshes Other1 and LastUpdated; otherwise the entry is
                    ' left alone and the result text notes the skip.
                    If rowsTE(0).Item("TEPosted") = tCONSTANTS.ConstUnPosted Then
                        ' Un-submit clears only entries with no status or still SubmitPending;
                        ' other statuses are left as they are, but the row still gets LastUpdated
                        ' below.
                        If (rbUnSubmit.Checked()) Then
                            If (IsDBNull(rowsTE(0).Item("ApprovalStatus")) OrElse rowsTE(0).Item("ApprovalStatus") =
                                tCONSTANTS.ConstApprovalStatusSubmitPending) Then
                                rowsTE(0).BeginEdit()
                                rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotSet
                                strSpecifiedID = rowsTE(0).Item("EmployeeID") & ""
                                rowsTE(0).EndEdit()
                                ViewState("WorkFlowAction") = "un-submitted"
                            End If
                        ElseIf (rbApprove.Checked()) Then
                            'TASK#25102015 - WHEN USER ENTERS OWN TIMESHEET AND APPORVES THE TICKET AFTER SUBMITING IT WITHOUT SELECTING EMPLOYEE MANAGER 
                            'THE TICKET IS GOING TO ASSIGNOR AND NOT IN IMPORT
                            If (Session("gi_TEAllowApproveOwnTime") = True And rowsTE(0).Item("EmployeeID").ToString.ToUpper = Session("gs_UserID").ToUpper()) Then
                                ' Self-approval path, reached when the user owns the entry and
                                ' own-time approval is allowed. A Payroll submit type keeps the
                                ' entry unposted after approval, and any other type marks it
                                ' posted.
                                rowsTE(0).BeginEdit()
                                rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusApproved
                                'TASK211-Timesheet-GMT-Changes

                                If cmbSubmitType.SelectedValue = "Payroll" Then
                                    rowsTE(0).Item("TEPosted") = tCONSTANTS.ConstUnPosted
                                Else
                                    rowsTE(0).Item("TEPosted") = tCONSTANTS.ConstPosted
                                End If

                                strApprovedBy = Session("gs_UserID")

                                rowsTE(0).Item("ApprovedBy") = strApprovedBy
                                ls_EmpEntryBelongTo = rowsTE(0).Item("EmployeeID") & ""
                                strSpecifiedID = ls_EmpEntryBelongTo
                                rowsTE(0).EndEdit()
                                ViewState("WorkFlowAction") = "approved"
                                'Notification ADDED 
                                If mdlGProc.gf_BuildListOfUsersForEmailAndNotification(strEmailAddresses, ls_EmpEntryBelongTo.Trim) Then
                                    ' strMessage is shared across the loop, so the last entry that
                                    ' reaches a notification branch decides whether a message is
                                    ' sent and which one.
                                    strMessage = "Approve Time"
                                Else
                                    strMessage = ""
                                End If

                            ElseIf (Session("giAllowToApproveTEs") = False Or
                            (Session("gi_TEAllowApproveOwnTime") = False And rowsTE(0).Item("EmployeeID").ToString.ToUpper = Session("gs_UserID").ToUpper())) Then
                            Else
                                ' Reached when the user may approve entries and the entry is not
                                ' their own. Example: giAllowToApproveTEs True, own-time approval
                                ' False, an entry of another employee lands here. The empty branch
                                ' above leaves the row unchanged when approval rights are off, or
                                ' when the user owns the entry without own-time approval.
                                rowsTE(0).BeginEdit()
                                rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusApproved
                                '------------------------------------------------------------ 
                                'TIME SHEET PHASE II - Task 211 -Timesheet-GMT-Changes
                                '------------------------------------------------------------ 
                                If cmbSubmitType.SelectedValue = "Payroll" Then
                                    rowsTE(0).Item("TEPosted") = tCONSTANTS.ConstUnPosted
                                Else
                                    rowsTE(0).Item("TEPosted") = tCONSTANTS.ConstPosted
                                End If
                                strApprovedBy = Session("gs_UserID")
                                rowsTE(0).Item("ApprovedBy") = strApprovedBy


                                ' ls_EmpEntryBelongTo is not declared in this function, so its
                                ' value outlives the loop.
                                ls_EmpEntryBelongTo = rowsTE(0).Item("EmployeeID") & ""
                                strSpecifiedID = ls_EmpEntryBelongTo

                                rowsTE(0).EndEdit()
                                ViewState("WorkFlowAction") = "approved"

                                ' Notifications
                                If mdlGProc.gf_BuildListOfUsersForEmailAndNotification(strEmailAddresses, ls_EmpEntryBelongTo.Trim) Then
                                    strMessage = "Approve Time"
                                Else
                                    strMessage = ""
                                End If
                            End If
                        ElseIf (rbReject.Checked()) Then
                            ' Set before the status check, so it names the entry's employee even
                            ' when the entry is not pending and nothing changes.
                            strSpecifiedID = rowsTE(0).Item("EmployeeID") & ""
                            ' Only SubmitPending or ResubmitPending entries can be rejected; a
                            ' null status exits through AndAlso before the comparisons run.
                            If Not IsDBNull(rowsTE(0).Item("ApprovalStatus")) _
                            AndAlso (rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending _
                            Or rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusResubmitPending) Then

                                rowsTE(0).BeginEdit()
                                rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotApproved
                                strApprovedBy = rowsTE(0).Item("ApprovedBy") & ""

                                ' The notification list below is still built from the entry's
                                ' employee, not from this value.
                                If Not String.IsNullOrEmpty(strCurrentEmpManager) Then
                                    ls_EmpEntryBelongTo = strCurrentEmpManager
                                Else
                                    ls_EmpEntryBelongTo = rowsTE(0).Item("EmployeeID")
                                End If

                                rowsTE(0).EndEdit()

                                ' Notifications
                                If mdlGProc.gf_BuildListOfUsersForEmailAndNotification(strEmailAddresses, strSpecifiedID.Trim) Then
                                    strMessage = "Reject Time"
                                Else
                                    strMessage = ""
                                End If

                                ViewState("WorkFlowAction") = "rejected"
                            End If
                        Else

                            'send to another person (manager) for approval
                            rowsTE(0).BeginEdit()

                            ' Submit path. The BeginEdit above is closed by the shared EndEdit
                            ' after LastUpdated is stamped. The manager options resolve the
                            ' approver from the project through gp_GetSubmitToID.
                            strEmpProjID = ""
                            If rbClientmanager.Checked Or rbProjManager.Checked Or rbEmpManager.Checked Then
                                strEmpProjID = mdlGProc.gp_GetSubmitToID(Me.Page, rowsTE(0).Item("ProjectID").ToString, "")

                                ' Null, NotSet and NotApproved become SubmitPending with the
                                ' resolved approver. SubmitPending moves to ResubmitPending only
                                ' when the approver differs, otherwise it keeps its approver. Any
                                ' other status is left unchanged.
                                If IsDBNull(rowsTE(0).Item("ApprovalStatus")) Then
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strEmpProjID
                                    strSpecifiedID = strEmpProjID
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotSet Then
                                    ' treat as normal submitpending
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strEmpProjID
                                    strSpecifiedID = strEmpProjID
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending Then
                                    ' previously submitted. switch to resubmit mode only if specified approver changed
                                    If strEmpProjID <> rowsTE(0).Item("ApprovedBy") & "" Then
                                        rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusResubmitPending
                                        rowsTE(0).Item("ApprovedBy") = strEmpProjID
                                        strSpecifiedID = strEmpProjID
                                    End If
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotApproved Then
                                    ' previously was rejected. resubmit
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strEmpProjID
                                    strSpecifiedID = strEmpProjID
                                End If
                                'TASK 453: Custom Validation Form
                                If Session("UseCustomSubmitalValidation") = True Then
                                    rowsTE(0).Item("Other1") = cmbCustomValidationDropDown.SelectedValue
                                End If

                                ' Recipients come from the resolved approver ID, not from
                                ' strSpecifiedID, which keeps its earlier value when a
                                ' SubmitPending entry keeps its approver.
                                If mdlGProc.gf_BuildListOfUsersForEmailAndNotification(strEmailAddresses, strEmpProjID) Then
                                    strMessage = "Submit Time"
                                Else
                                    strMessage = ""
                                End If


                            End If

                            If rbSubmitTo.Checked = True Then
                                ' With an empty employee list the function exits here, returning
                                ' False, and rows changed earlier in the loop are not written
                                ' back.
                                If cmbEmp.Items.Count = 0 Then
                                    Exit Function
                                End If
                                Dim strSubmitToID As String = cmbEmp.SelectedValue.ToString.Trim
                                If strSubmitToID <> "SUPERVISOR" Then
                                    ' Non-supervisor values carry the ID before a "|. " separator.
                                    ' For example, "EMP01 |. Name" gives IndexOf 6, then Substring
                                    ' "EMP01 ", then "EMP01". A value without the separator makes
                                    ' Substring throw, and the Catch handles it.
                                    strSubmitToID = strSubmitToID.Substring(0, strSubmitToID.IndexOf("|. ")).Trim
                                End If
                                strSpecifiedID = strSubmitToID
                                If IsDBNull(rowsTE(0).Item("ApprovalStatus")) Then
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strSubmitToID
                                    strSpecifiedID = strSubmitToID
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotSet Then
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strSubmitToID
                                    strSpecifiedID = strSubmitToID
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending Then
                                    ' previously submitted. switch to resubmit mode only if specified approver changed
                                    If strSubmitToID <> rowsTE(0).Item("ApprovedBy") & "" Then
                                        ' Unlike the manager path, a repeat submit of a
                                        ' SubmitPending entry always rewrites ApprovedBy and
                                        ' strSpecifiedID, while the status moves to
                                        ' ResubmitPending only when the approver changes.
                                        rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusResubmitPending
                                    End If
                                    rowsTE(0).Item("ApprovedBy") = strSubmitToID
                                    strSpecifiedID = strSubmitToID
                                ElseIf rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusNotApproved Then
                                    ' previously was rejected. resubmit
                                    rowsTE(0).Item("ApprovalStatus") = tCONSTANTS.ConstApprovalStatusSubmitPending
                                    rowsTE(0).Item("ApprovedBy") = strSubmitToID
                                    strSpecifiedID = strSubmitToID
                                End If

                                ' Kept in ViewState so the chosen approver persists across
                                ' postbacks; the recipient list is built from this stored value.
                                ViewState("Specified_ID") = strSubmitToID.Trim

                                If mdlGProc.gf_BuildListOfUsersForEmailAndNotification(strEmailAddresses, ViewState("Specified_ID")) Then
                                    strMessage = "Submit Time"
                                Else
                                    strMessage = ""
                                End If

                            End If
                            'Notification
                            ViewState("WorkFlowAction") = "submitted"


                        End If
                        ' Every unposted row found gets the current UTC time, whichever branch
                        ' ran, including rows whose status did not change.
                        rowsTE(0).Item("LastUpdated") = System.TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        rowsTE(0).EndEdit()
                    Else
                        If Session("UseCustomSubmitalValidation") = True Then
                            rowsTE(0).BeginEdit()
                            rowsTE(0).Item("Other1") = cmbCustomValidationDropDown.SelectedValue
                            rowsTE(0).Item("LastUpdated") = System.TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                            rowsTE(0).EndEdit()
                        Else
                            strResultMessage = "Some of the Time Entries were skipped because they were already Approved"
                        End If
                    End If
                End If

            Next

            'commit data sets
            If dataTE.HasChanges(DataRowState.Modified) Then
                Dim rgTEdrow() As DataRow
                rgTEdrow = dataTE.Tables("dataTE").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)
                ' Only rows whose current state is modified go to Update, so the command builder
                ' issues an UPDATE only for changed rows.
                adpTE.Update(dataTE.Tables("dataTE").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent))
            End If

            rowsTE = Nothing

            'Send Dynamic notification
            If strMessage <> "" _
                    And (Not IsNothing(strEmailAddresses) _
                    AndAlso strEmailAddresses.Length > 0) Then
                ' Approve and reject pass the memo and "Submit" to the notification call, while
                ' submit and un-submit use the shorter form. The send follows the database update,
                ' so an update that throws skips all notifications.
                If rbApprove.Checked Or rbReject.Checked Then
                    ' Rejected and approved bypass Approval rules and directly go to the user
                    mdlGProc.gf_SendNotification(Me.Page, strEmailAddresses, Session("gs_UserID"), strMessage, conn, "Submit", txtMemo)
                Else
                    mdlGProc.gf_SendNotification(Me.Page, strEmailAddresses, Session("gs_UserID"), strMessage, conn)
                End If
            End If


            Return True

        Catch ex As Exception
            ' Any exception from the loop, the update or the send ends here and reaches the caller
            ' only as False.
            mdlGProc.gp_LogExceptionHandler(ex)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Resolves an approver ID for the first row's project from the checked manager option. Client
    ''' manager falls back to the project's employee when the client has none, and project manager
    ''' reads the project's employee. If several options are checked, the last one tested here wins;
    ''' with none checked, the result is an empty string.
    ''' </summary>
    Private Function fp_getEmpCliProjManager(ByVal drow() As DataRow, ByVal conn As OleDbConnection) As String
        Dim strEmpProjID As String = ""

        If rbClientmanager.Checked Then
            strEmpProjID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON " & _
                "Project.ClientID = Client.ClientID WHERE Project.ProjectID ='" & Replace(Trim(drow(0).Item("ProjectID")), "'", "''") & "'", conn)
            If strEmpProjID.Trim = "" Then
                strEmpProjID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(drow(0).Item("ProjectID")), "'", "''") & "'", conn)
            End If
        End If

        If rbProjManager.Checked Then
            strEmpProjID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(drow(0).Item("ProjectID")), "'", "''") & "'", conn)
        End If

        If rbEmpManager.Checked Then
            ' The SUPERVISOR account skips the EmpManager lookup and always uses the project's
            ' employee, as does any user whose EmpManager comes back blank.
            If Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                strEmpProjID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "';", conn)
            End If

            If strEmpProjID.Trim = "" Or Session("gs_UserID").ToUpper() = "SUPERVISOR" Then
                strEmpProjID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID ='" & Replace(Trim(drow(0).Item("ProjectID")), "'", "''") & "'", conn)
            End If
        End If

        Return strEmpProjID

    End Function


#End Region
    Private Sub lnkOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOK.Click
        fp_OK()
    End Sub



End Class
