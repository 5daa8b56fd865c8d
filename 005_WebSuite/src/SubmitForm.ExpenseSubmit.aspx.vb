' Applies a reviewer's or employee's chosen action to a batch of selected expense log entries and
' saves the result. It loads the ExpenseLog rows allowed by a WHERE clause held in session and
' matches each entry ID stored in session. For each entry it runs workflow processing, then
' un-submits, approves, rejects or submits the entry according to the checked radio button. Each
' action changes ApprovalStatus, ApprovedBy and sometimes ELPosted. Changed rows are written back
' in one adapter update, reimbursable records are refreshed for approved entries, and a single
' notification is sent using the label and recipient list left by the last entry processed.
Imports System.Data
Imports System.Data.OleDb.OleDbConnection
Imports System.Data.OleDb
Imports System.Object
Imports BQTimeLock2017Netx.WSSS
Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns True once the rows are saved and any notification is sent, and False when an
    ''' exception is logged or when a specified-user submit has an empty employee list.
    ''' </summary>
    Friend Function cmdSubmit_ClickEL(ByVal conn As System.Data.OleDb.OleDbConnection) As Boolean
        '-----------------------------------------------------
        ' PURPOSE:	Validate and process Save functionality
        ' MODIFIED: 9/20/2006
        ' INPUT(S): Connection ID
        ' RETURNS:  True или False - command running su
        '-----------------------------------------------------
        Dim r() As DataRow
        Dim thisELID As String
        Dim ar() As String
        Dim m_cb As System.Data.OleDb.OleDbCommandBuilder
        Dim al_updatedELIDs As ArrayList
        ' Passed to both gp_ProcessWorkFlow and gf_BuildListOfUsersForEmailAndNotification; a
        ' notification goes out only if it is non-empty after the loop.
        Dim WorkFlowList() As String
        ' Holds the approver ID while a row is edited, then the notification label ("Approve
        ' Expense", "Reject Expense", "Submit Expense") or empty; only the value left by the last
        ' row reaches the notification step.
        Dim AppVar As String = ""
        Dim Emp_ID As String
        Dim sMessage As String
        Dim l_daEL As OleDb.OleDbDataAdapter
        Dim l_dsEL As DataSet
        Dim sSelectString As String

        Dim ThisAppvStatus As String
        Emp_ID = Nothing
        ' If the session holds no array, the For Each below throws, and the Catch makes the
        ' function return False.
        ar = CType(Session("SubmitELIDs"), String())
        l_dsEL = New DataSet
        sSelectString = ""

        ' The command builder can only generate an UPDATE if this SELECT returns a primary key or
        ' unique column, so the key column must stay in the list.
        sSelectString = "SELECT ExpenseLog.ELID, ExpenseLog.EmployeeID, ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, ExpenseLog.ELCost,"
        sSelectString = sSelectString & " ExpenseLog.ELMarkup, ExpenseLog.ELBillable, ExpenseLog.ELChgAmt, ExpenseLog.ELMemo, ExpenseLog.ELBilled, ExpenseLog.ELBilled, ExpenseLog.ELDate, ExpenseLog.TransactionID,"
        sSelectString = sSelectString & " ExpenseLog.ELUnits, ExpenseLog.TransNumOld, ExpenseLog.ELMemoFlag, ExpenseLog.ELPosted, ExpenseLog.ELFlag1, ExpenseLog.ELFlag2, ExpenseLog.ELFlag3,"
        sSelectString = sSelectString & " ExpenseLog.ELTax1, ExpenseLog.ELTax2, ExpenseLog.ELTax3, ExpenseLog.ELTaxFlag, ExpenseLog.Reimbursable, ExpenseLog.ELPaid, ExpenseLog.IsProduct, ExpenseLog.isSub,"
        sSelectString = sSelectString & " ExpenseLog.LastUpdated, ExpenseLog.ApprovedBy, ExpenseLog.ApprovalStatus"
        sSelectString = sSelectString & " FROM ExpenseLog "

        '--------------------------------
        If Session("TEReviewer") = True Then
            'Generate Data for Manager Records
            sSelectString = sSelectString + Session("ELRevSqlWhere")

        Else
            'Generates Data only for Employee Records
            sSelectString = sSelectString + Session("EL_Where")
        End If

        ' The fill runs outside the Try, so a bad WHERE clause or connection error reaches the
        ' caller instead of being logged here.
        l_daEL = New OleDb.OleDbDataAdapter(sSelectString, conn)
        m_cb = New OleDb.OleDbCommandBuilder(l_daEL)
        l_daEL.Fill(l_dsEL, "DataEL")

        sMessage = "Selected entries were successfully Submitted for Approval"

        'Creates an arraylist for updating
        al_updatedELIDs = New ArrayList

        Try

            For Each thisELID In ar
                'Found the correct record
                If Not thisELID Is Nothing Then
                    ' Matches the in-memory table by ELID as a string literal; a Nothing ID leaves
                    ' r as Nothing and the entry is skipped.
                    r = l_dsEL.Tables("DataEL").Select("ELID='" & thisELID.ToString() & "'")
                Else
                    r = Nothing
                End If

                'Process Workflow
                If Not r Is Nothing Then
                    If r.Length > 0 Then
                        ' Workflow processing runs before the posted check, so posted entries
                        ' still pass through it.
                        gp_ProcessWorkFlow(Me.Page, r(0), "ExpenseLog", Nothing, WorkFlowList)
                    End If
                End If


                If Not r Is Nothing Then
                    If (r.Length > 0) Then
                        'Check that if record is posted. If posted, we do not allow him to submit/Approve it or Reject or UnSubmit
                        If (r(0)("ELPosted") = 0) Then

                            ' Un-submit only moves a NULL or Submitted (1) status back to 0;
                            ' entries with any other status are left with their status unchanged.
                            If rbUnSubmit.Checked = True Then
                                If (IsDBNull(r(0)("ApprovalStatus")) OrElse (r(0)("ApprovalStatus") = 1)) Then
                                    r(0).BeginEdit()

                                    r(0)("ApprovalStatus") = 0

                                    Emp_ID = r(0)("EmployeeID")

                                    r(0).EndEdit()

                                    ' Only the action of the last changed row stays in ViewState.
                                    Me.ViewState("WorkFlowAction") = "un-submitted"
                                End If
                            ElseIf rbApprove.Checked = True Then

                                'Check to see that the setting where approve your own time is active and that the record is the same as the user
                                If (Session("gi_ELAllowApproveOwnTime") = True And r(0)("EmployeeID").ToString.ToUpper = Session("gs_UserID").ToUpper) Then

                                    'Allow to approve the record since we do not need to send it to the next level
                                    r(0).BeginEdit()
                                    ' Status 2 marks the entry approved; a Payroll submit type
                                    ' leaves ELPosted at 0, and any other type sets it to -1.
                                    r(0)("ApprovalStatus") = 2
                                    If cmbSubmitType.SelectedValue = "Payroll" Then
                                        r(0)("ELPosted") = 0
                                    Else
                                        r(0)("ELPosted") = -1
                                    End If

                                    AppVar = Session("gs_UserID")
                                    r(0)("ApprovedBy") = AppVar
                                    ' ls_EmpEntryBelongTo is a class-level field; appending ""
                                    ' turns a DBNull EmployeeID into an empty string.
                                    ls_EmpEntryBelongTo = r(0)("EmployeeID") & ""

                                    Emp_ID = ls_EmpEntryBelongTo

                                    ' Only approved entries are collected, and only these IDs are
                                    ' passed to gp_InsertReimbursableVB after the update.
                                    al_updatedELIDs.Add(r(0)("ELID").ToString())
                                    r(0).EndEdit()

                                    Me.ViewState("WorkFlowAction") = "approved"

                                    ' The notification label is set only when a recipient list
                                    ' could be built for the entry's owner; otherwise it is
                                    ' cleared.
                                    If gf_BuildListOfUsersForEmailAndNotification(WorkFlowList, ls_EmpEntryBelongTo.Trim) = True Then
                                        AppVar = "Approve Expense"

                                    Else
                                        AppVar = ""

                                    End If
                                ElseIf (Session("giELAllowPost") = False Or (Session("gi_ELAllowApproveOwnTime") = False And r(0)("EmployeeID").ToString.ToUpper = Session("gs_UserID").ToUpper)) Then
                                    'No action for this user can be completed since he cannot approve his own time and the posting ability is turned off

                                Else

                                    ' Reached only when posting is allowed and the entry belongs
                                    ' to someone other than the current user, or the self-approve
                                    ' setting is neither True nor False.
                                    r(0).BeginEdit()
                                    r(0)("ApprovalStatus") = 2

                                    If cmbSubmitType.SelectedValue = "Payroll" Then
                                        r(0)("ELPosted") = 0
                                    Else
                                        r(0)("ELPosted") = -1
                                    End If

                                    AppVar = Session("gs_UserID")
                                    r(0)("ApprovedBy") = AppVar
                                    ls_EmpEntryBelongTo = r(0)("EmployeeID") & ""
                                    Emp_ID = ls_EmpEntryBelongTo

                                    al_updatedELIDs.Add(r(0)("ELID").ToString())


                                    r(0).EndEdit()

                                    Me.ViewState("WorkFlowAction") = "approved"

                                    If gf_BuildListOfUsersForEmailAndNotification(WorkFlowList, ls_EmpEntryBelongTo.Trim) = True Then
                                        AppVar = "Approve Expense"
                                    Else
                                        AppVar = ""
                                    End If
                                End If
                            ElseIf rbReject.Checked = True Then
                                ' Reject only acts on Submitted (1) or Pending (3) entries and
                                ' sets them to 4; NULL or other statuses are left unchanged.
                                If Not IsDBNull(r(0)("ApprovalStatus")) Then
                                    If r(0)("ApprovalStatus") = 1 Or r(0)("ApprovalStatus") = 3 Then
                                        r(0).BeginEdit()
                                        r(0)("ApprovalStatus") = 4
                                        AppVar = r(0)("ApprovedBy") & ""
                                        ls_EmpEntryBelongTo = r(0)("EmployeeID") & ""
                                        Emp_ID = ls_EmpEntryBelongTo
                                        r(0).EndEdit()

                                        Me.ViewState("WorkFlowAction") = "rejected"


                                        If gf_BuildListOfUsersForEmailAndNotification(WorkFlowList, ls_EmpEntryBelongTo.Trim) = True Then
                                            AppVar = "Reject Expense"

                                        Else
                                            AppVar = ""


                                        End If

                                    End If
                                End If
                            Else

                                'Submit
                                'get next Approver name from Assignments table, then set Status to Submitted if this is the first a
                                'proval, Pending if the Approver changes for a submitted record, otherwise (Submitter changes for an app
                                'roved or rejected record) make no change.  Send submission email notice to new Approver.

                                r(0).BeginEdit()

                                ' Despite its name, this holds the approver's user ID, not a
                                ' status value.
                                ThisAppvStatus = ""


                                '-----------------------------------------
                                'Submitting to Manager/ClientManger/ProjectManager
                                If rbClientmanager.Checked Or rbProjManager.Checked Or rbEmpManager.Checked Then

                                    ' The approver is looked up from the entry's project.
                                    ' Transitions: NULL or 0 become 1, 4 becomes 1, and 1 becomes
                                    ' 3 only if the approver changes. Statuses 2 and 3 keep both
                                    ' status and ApprovedBy.
                                    ThisAppvStatus = gp_GetSubmitToID(Me.Page, r(0)("ProjectID").ToString, "")
                                    If IsDBNull(r(0)("ApprovalStatus")) Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 0 Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 1 Then
                                        ' Appending "" lets a DBNull ApprovedBy compare as empty.
                                        ' For example, ApprovedBy "A" with new approver "B" gives
                                        ' status 3, while "A" with "A" keeps status 1.
                                        If ThisAppvStatus <> r(0)("ApprovedBy") & "" Then
                                            r(0)("ApprovalStatus") = 3
                                        End If
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 4 Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    End If
                                    If gf_BuildListOfUsersForEmailAndNotification(WorkFlowList, ThisAppvStatus) = True Then
                                        AppVar = "Submit Expense"

                                    Else
                                        AppVar = ""

                                    End If
                                End If
                                '-----------------------------------------
                                'Submitting to Specified User

                                If rbSubmitTo.Checked Then

                                    ' Leaves the function with its default False before anything
                                    ' is saved, so the rest of the batch is not processed and this
                                    ' row's edit stays open.
                                    If cmbEmp.Items.Count = 0 Then Exit Function 'return

                                    ThisAppvStatus = cmbEmp.SelectedValue.ToString.Trim

                                    ' The literal "SUPERVISOR" is used as the approver ID
                                    ' unchanged.
                                    If ThisAppvStatus <> "SUPERVISOR" Then
                                        ' Keeps the text before the "|. " separator, so "U1 |.
                                        ' Some Name" yields "U1". A value without the separator
                                        ' makes Substring throw, and the function returns False
                                        ' through the Catch.
                                        ThisAppvStatus = ThisAppvStatus.Substring(0, ThisAppvStatus.IndexOf("|. ")).Trim
                                    End If

                                    Emp_ID = ThisAppvStatus


                                    If IsDBNull(r(0)("ApprovalStatus")) Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 0 Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 1 Then
                                        If ThisAppvStatus <> r(0)("ApprovedBy") & "" Then
                                            r(0)("ApprovalStatus") = 3
                                        End If
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    ElseIf r(0)("ApprovalStatus") = 4 Then
                                        r(0)("ApprovalStatus") = 1
                                        r(0)("ApprovedBy") = ThisAppvStatus
                                        Emp_ID = ThisAppvStatus
                                    End If

                                    ' The trimmed ID is stored in ViewState and passed from there
                                    ' to the recipient-list builder.
                                    ViewState("Specified_ID") = ThisAppvStatus.Trim

                                    If gf_BuildListOfUsersForEmailAndNotification(WorkFlowList, ViewState("Specified_ID")) = True Then
                                        AppVar = "Submit Expense"

                                    Else
                                        AppVar = ""
                                    End If

                                End If

                                ' Set whenever the Submit branch runs, even if neither submit
                                ' radio option was checked.
                                ViewState("WorkFlowAction") = "submitted"

                            End If

                            ' Every unposted entry reached here gets a new UTC timestamp, even if
                            ' its status did not change, so it is marked Modified and written
                            ' back.
                            r(0)("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                            r(0).EndEdit()


                        Else
                            'Record could not be processed since it has been posted already
                            sMessage = "Some of the Entries were skipped because they were already Approved"
                        End If
                    End If
                End If
            Next

            ' Only edited rows matter here; if no entry was reached, nothing is saved and
            ' reimbursable records are left alone.
            If l_dsEL.HasChanges(DataRowState.Modified) Then

                Dim Tables() As DataRow = l_dsEL.Tables("DataEL").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)

                ' Passing just the modified rows makes the builder issue one UPDATE per row and no
                ' inserts or deletes.
                l_daEL.Update(l_dsEL.Tables("DataEL").Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent))

                'Insert records for reimbursablecharges
                'False, effects the update rather than insert
                gp_InsertReimbursableVB(al_updatedELIDs, False, False)

            End If
            '----------------------------------------------------------------------------------------------

            r = Nothing

            ' A single notification is sent for the whole batch, using the recipient list and
            ' label from the last row that set them.
            If Not AppVar = "" And Not IsNothing(WorkFlowList) Then
                If WorkFlowList.Length > 0 Then

                    If rbApprove.Checked = True Or rbReject.Checked = True Then
                        ' The memo text box is passed only for approve and reject; submits and
                        ' un-submits send Nothing.
                        gf_SendNotification(Me.Page, WorkFlowList, Session("gs_UserID"), AppVar, conn, "Submit", txtMemo)
                    Else
                        gf_SendNotification(Me.Page, WorkFlowList, Session("gs_UserID"), AppVar, conn, "Submit", Nothing)
                    End If

                End If


            End If

            Return True

        Catch ex As Exception
            ' Errors from the loop, the update, reimbursable processing or notification are all
            ' logged here and reported to the caller as False.
            gp_LogExceptionHandler(ex, False, "")
            Return False
        End Try

    End Function

End Class
