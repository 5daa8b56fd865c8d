Imports BQTimeLock2017Netx64
Imports System.Web.UI
Imports System.Net.Mail
Imports Jayrock.Json
Imports System.Web.Script.Serialization

Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

#Region "Common Procedures for all SubmitFOrm Child Classes"

    ''' <summary>
    ''' Runs when the submit form is confirmed. Session flags set by the calling screen choose which
    ''' submit routine runs and where the user is redirected. A time or expense flag is cleared only
    ''' after its submit succeeds; on failure the flag stays set and the later checks still run.
    ''' Response.Redirect ends the response by default, so in practice the Exit Sub lines after it
    ''' are not reached.
    ''' </summary>
    Private Sub fp_OK()


        ' The shared OLE DB connection is taken from the session and passed to every submit
        ' routine. It is not opened or closed here.
        Dim objConnection As OleDb.OleDbConnection = CType(Session("cnGlobal"), OleDb.OleDbConnection)

        ' With the disclaimer required and not accepted, the method shows an alert and returns
        ' before any submit routine runs.
        If Session("ShowDisclaimer") = True Then
            If chkDisclaimer.Checked = False Then
                Alert.Show("Please click on the ""I Agree"" checkbox.", "", True, "TOP", Page.Title)
                Exit Sub
            End If
        End If

        'Need Check what screen was called from.
        Dim Success As Boolean
        If Session("SIMPLEEL") = True Then
            Success = cmdSubmit_ClickEL(objConnection)
            If Success Then
                Session("SIMPLEEL") = False
                Response.Redirect("..\TimeExpense\SimpleEL.aspx?Success=True&WorkFlowAction=" & ViewState("WorkFlowAction"))
                Exit Sub
            End If
        End If
        If Session("SIMPLETE") = True Then
            Success = cmdSubmit_ClickTC(objConnection)
            If Success Then
                Session("SIMPLETE") = False
                Response.Redirect("..\TimeExpense\SimpleTE.aspx?Success=True&WorkFlowAction=" & ViewState("WorkFlowAction"))
                Exit Sub
            End If
        End If
        If Session("AJAX") = True Then
            Success = cmdSubmit_ClickTC(objConnection)
            If Success Then
                Session("AJAX") = False
                Session("FROM_TCSV") = False
                Response.Redirect("..\TimeExpense\TC1_AJAX.aspx?Success=True&WorkFlowAction=" & ViewState("WorkFlowAction"))
                Exit Sub
            End If
        End If
        If Session("TEVB") = True Then
            ' Uses And, not AndAlso, so the expense submit runs even when the time-card submit
            ' fails. Success is True only if both succeed.
            Success = cmdSubmit_ClickTC(objConnection) And cmdSubmit_ClickEL(objConnection)
            If Success Then
                Session("TEVB") = False
                Response.Redirect("..\VendorBills\frmVendorBills.aspx")
                Exit Sub
            End If
        End If
        If Session("TEReviewer") = True Then
            Success = cmdSubmit_ClickTC(objConnection) And cmdSubmit_ClickEL(objConnection)
            If Success Then
                Session("TEReviewer") = False
                Response.Redirect("..\TimeExpense\Reviewer.aspx")
                Exit Sub
            End If
        End If
        If Session("TEReviewerPC") = True Then
            Success = cmdSubmit_ClickTC(objConnection) And cmdSubmit_ClickEL(objConnection)
            If Success Then
                Session("TEReviewerPC") = False
                Response.Redirect("..\ProjectCenter\frmProjCenterTimeExpense.aspx?pnltoshow=2")
                Exit Sub
            End If
        End If

        ' PO, vendor bill, invoice review and the three time-card flag combinations form one
        ' ElseIf chain, so only the first matching branch of that chain runs.
        If Session("FROM_PO") = True Then
            fp_SubmitPO(objConnection)
            Session("FROM_PO") = False

            'Set the global POID
            Session("POID") = Request.Params("pPOID")

            If Request.Params.Count > 0 Then

                If Request.Params("pCalledFrmPO") = "PO" Then
                    ' When the reminder field is "1", the method does not redirect. It writes a
                    ' script that sends the parent frame to the message compose page and records
                    ' the PO submitter in the session, presumably for that compose page.
                    If Request.Form("HiddenShowReminder") = "1" Then
                        Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>" &
                                                                    "javascript:parent.location.href='../wbFrmMain.aspx?pageLink=Message/MessageCompose.aspx?CalledFrm=PO" &
                                                                    "&currentTabStrip=ts_home" & _
                                                                    "&pagetitle=Message" & _
                                                                    "&currentBtn=btnhome" & _
                                                                    "&currentTabButton=tab_message" & _
                                                                    "';</SCRIPT>")

                        Session("pSubmittedBy") = Request.Params("pPO_SubmittedBy")
                    Else

                        Response.Redirect("..\PurchaseOrder\PurchaseOrder.aspx?FromSubmit=true")
                    End If
                ElseIf Request.Params("pCalledFrmRI") = "RI" Then
                    Response.Redirect("..\PurchaseOrder\RecieveItemsCreateVendorBill.aspx")
                End If
            End If
            Exit Sub
        ElseIf Session("FROM_VB") = True Then
            fp_SubmitVB(objConnection)
            Session("FROM_VB") = False
            ' Same reminder handling as the PO branch, using the vendor-bill submitter.
            If Request.Form("HiddenShowReminder") = "1" Then
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>" &
                                                                   "javascript:parent.location.href='../wbFrmMain.aspx?pageLink=Message/MessageCompose.aspx?CalledFrm=VB" &
                                                                   "&currentTabStrip=ts_home" & _
                                                                   "&pagetitle=Message" & _
                                                                   "&currentBtn=btnhome" & _
                                                                   "&currentTabButton=tab_message" & _
                                                                   "';</SCRIPT>")
                Session("pSubmittedBy") = Request.Params("pVB_SubmittedBy")
            Else
                Response.Redirect("..\VendorBills\frmVendorBills.aspx")
            End If
            Exit Sub
        ElseIf Session("SubmitFromIR") = True Then
            fp_SubmitIR(objConnection)
            Session("SubmitFromIR") = False
            Response.Redirect("..\Billing\InvReview.aspx")
            Exit Sub
        ElseIf Session("FROM_TCSV2") = False And Session("FROM_EL2") = False And Session("FROM_TCWV2") = True Then
            Call cmdSubmit_ClickTC(objConnection)
        ElseIf Session("FROM_TCSV1") = True And Session("FROM_EL1") = False And Session("FROM_TCWV1") = False Then
            Call cmdSubmit_ClickTC(objConnection)
            Response.Redirect("..\TimeExpense\TC1.aspx?Success=True&WorkFlowAction=" & ViewState("WorkFlowAction"))
        ElseIf Session("FROM_TCSV3") = False And Session("FROM_EL3") = True And Session("FROM_TCWV3") = False Then
            ' FROM_EL3 is cleared before the expense submit runs, so it is reset even if that
            ' submit fails.
            Session("FROM_EL3") = False
            Call cmdSubmit_ClickEL(objConnection)
            Response.Redirect("..\TimeExpense\EL1.aspx?Success=True&WorkFlowAction=" & ViewState("WorkFlowAction"))
        End If


        If Session("FROM_Workflow") = True Then
            'get the ls_Type of Action(Approve or Reject)
            If Not (Request.Params("pType") Is Nothing) AndAlso Request.Params("pType").ToUpper = "REJECT" Then
                fp_Reject()
            Else
                fp_ForwardWorkFlow()
            End If

            Session("FROM_Workflow") = False
            'Get back to WorkFlow Screen And Get List Populated
            Response.Redirect("..\Workflow\frmWorkflow.aspx?pReturnFromSubmitScreen=True&pFromScreen=fromTEScreen&pTEID=" & _
                                                Request.Params("pLinkedRecordID") & _
                                                "")
            Exit Sub

        End If

        If Session("FROM_BUDGET") = True Then
            fp_AddBudgetToWorkflow(objConnection)
            Session("FROM_BUDGET") = False
            Response.Redirect("..\Budget\Budget.aspx")
            Exit Sub
        End If

        If Session("FROM_ESTIMATE") = True Then
            ' Budgets and estimates share one routine, and the second argument switches the edit
            ' type, the security module and the request key used for the ID.
            fp_AddBudgetToWorkflow(objConnection, True) '2nd parameter indicates that it's an estimate
            Session("FROM_ESTIMATE") = False
            Response.Redirect("..\Estimate\Estimate.aspx")
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Changes the approval state of a budget or estimate. The ID, employee, current status,
    ''' submitter and approver come from the request. The workflow is processed, and the new
    ''' ApprovalStatus and approver are chosen from the checked radio button. The Budget row is then
    ''' updated and users are notified. Status values seen here are "" or 0 (not submitted), 1, 2
    ''' (approved), 3 and 4 (after a rejection). Both edit types update the Budget table by
    ''' BudgetID.
    ''' </summary>
    Private Sub fp_AddBudgetToWorkflow(ByVal conn As OleDb.OleDbConnection, Optional ByVal IsEstimate As Boolean = False)
        Dim ls_EmployeeID As String
        Dim ls_BudgetID As String
        Dim ls_ApprovalStatus As String
        Dim ln_ApprovalStatus As Short
        Dim ll_NotApproved As Boolean
        Dim ll_Rejected As Boolean
        Dim ls_SubmittedBy As String
        Dim ls_ApprovedBy As String
        Dim ls_EditType As String
        Dim ls_SubApp As String
        Dim lb_SameEmployee As Boolean
        Dim lb_SecurityItemSetting As Boolean

        Try

            ls_BudgetID = ""
            ls_EmployeeID = ""
            ls_ApprovalStatus = ""
            ls_SubmittedBy = ""
            ls_ApprovedBy = ""
            ls_EditType = ""
            ' Approval rights default to allowed and are then replaced by security item 10 of the
            ' Estimate or Budget module.
            lb_SecurityItemSetting = True

            If IsEstimate Then
                ls_EditType = "Estimate"
                lb_SecurityItemSetting = gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Estimate, 10)
                If Not (Request.Params("estimateID") Is Nothing) Then
                    ls_BudgetID = Request.Params("estimateID")
                End If

            Else
                ls_EditType = "Budget"
                lb_SecurityItemSetting = gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Budget, 10)
                If Not (Request.Params("budgetID") Is Nothing) Then
                    ls_BudgetID = Request.Params("budgetID")
                End If

            End If


            If Not (Request.Params("employeeID") Is Nothing) Then
                ls_EmployeeID = Request.Params("employeeID")
            End If

            If Not (Request.Params("ApprovalStatus") Is Nothing) Then
                ls_ApprovalStatus = Request.Params("ApprovalStatus")
            End If

            If Not (Request.Params("SubmittedBy") Is Nothing) Then
                ls_SubmittedBy = Request.Params("SubmittedBy")
            End If

            If Not (Request.Params("ApprovedBy") Is Nothing) Then
                ls_ApprovedBy = Request.Params("ApprovedBy")
            End If

            Dim ls_OriginalSubmitter As String
            ls_OriginalSubmitter = CStr(Session("gs_UserID"))

            ls_SubApp = ""

            ' gp_ProcessWorkFlow receives ID, status, submitter and approver in this order. It may
            ' fill lstr_ListOfUsers, which the notification step below relies on.
            Dim Parms(3) As Object
            Parms(0) = ls_BudgetID
            Parms(1) = ls_ApprovalStatus
            Parms(2) = ls_SubmittedBy
            Parms(3) = ls_ApprovedBy
            'get parese work flow
            Dim lstr_ListOfUsers() As String = Nothing
            Dim NotificationType As String = ""
            gp_ProcessWorkFlow(Page, Parms, ls_EditType, Nothing, lstr_ListOfUsers)

            If ls_ApprovalStatus = "" Then
                ln_ApprovalStatus = 0
            End If

            ' A record already at status "2" is left unchanged, because lb_SameEmployee then skips
            ' the update.
            If ls_ApprovalStatus <> "2" Then
                'NOT YET APPROVED
                If rbUnSubmit.Checked Then
                    'UnSubmit
                    If ls_ApprovalStatus = "" OrElse ls_ApprovalStatus = 1 Then
                        ln_ApprovalStatus = 0
                        ls_SubApp = CStr(Session("gs_UserID"))
                        ll_NotApproved = True
                    Else
                        lb_SameEmployee = True
                    End If
                ElseIf rbApprove.Checked Then
                    'APPROVE
                    If lb_SecurityItemSetting = True Then
                        ln_ApprovalStatus = 2
                        ls_SubApp = CStr(Session("gs_UserID"))
                    Else
                        lb_SameEmployee = True
                    End If
                    ' Notifications for approve and reject go to the budget's stored submitter,
                    ' not to the SubmittedBy value in the request.
                    ls_SubmittedBy = gf_GetBudgetSubmittedID(ls_BudgetID)
                    If gf_BuildListOfUsersForEmailAndNotification(lstr_ListOfUsers, ls_SubmittedBy) Then
                        NotificationType = "Approve"

                    Else
                        NotificationType = ""
                    End If

                ElseIf rbReject.Checked Then
                    'REJECT
                    If ls_ApprovalStatus <> "" AndAlso (ls_ApprovalStatus = "1" Or ls_ApprovalStatus = "3") Then
                        ln_ApprovalStatus = 4
                        ls_SubApp = CStr(Session("gs_UserID"))
                        ll_Rejected = True
                    Else
                        lb_SameEmployee = True
                    End If
                    'ApprovedBy=gs_UserID,ApprovalStatus=4, 
                    ls_SubmittedBy = gf_GetBudgetSubmittedID(ls_BudgetID)
                    If gf_BuildListOfUsersForEmailAndNotification(lstr_ListOfUsers, ls_SubmittedBy) Then
                        NotificationType = "Reject"

                    Else
                        NotificationType = ""
                    End If
                Else
                    ' When Submit To is not checked, gp_GetSubmitToID_VB chooses the target.
                    ' Statuses "", 0 and 4 become 1. Status 1 becomes 3 only when the target
                    ' differs from the current approver, ignoring case. Any status not listed
                    ' leaves ln_ApprovalStatus at its initial value.
                    If Not rbSubmitTo.Checked Then
                        'User wants to submit to Manager
                        Dim ls_Submitter As String = ""
                        ls_Submitter = gp_GetSubmitToID_VB(Page, "", ls_EmployeeID)
                        If rbEmpManager.Checked Then
                            'SUBMIT TO MANAGER ApprovedBy=ManagerID, 
                            'SUBMIT TO MANAGER
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_Submitter
                            ' This notification type can be overwritten below, because the submit
                            ' path builds the list again for ls_EmployeeID.
                            If gf_BuildListOfUsersForEmailAndNotification(lstr_ListOfUsers, ls_Submitter) Then
                                NotificationType = "Submit"

                            Else
                                NotificationType = ""
                            End If

                        ElseIf ls_ApprovalStatus = "" Then
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_Submitter
                        ElseIf ls_ApprovalStatus = "0" Then
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_Submitter
                        ElseIf ls_ApprovalStatus = "1" Then
                            If ls_Submitter.ToUpper <> ls_ApprovedBy.ToUpper Then
                                ln_ApprovalStatus = 3
                                ls_SubApp = ls_Submitter
                            End If
                        ElseIf ls_ApprovalStatus = "4" Then
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_Submitter
                        End If
                    Else
                        'Same
                        If ls_ApprovalStatus = "" Then
                            'Have to call DB int varible
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_EmployeeID
                        ElseIf ls_ApprovalStatus = "0" Then
                            'We have to CHECK what the DATABASE Original value is.
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_EmployeeID
                        ElseIf ls_ApprovalStatus = "1" Then
                            If ls_EmployeeID.Trim.ToUpper <> ls_ApprovedBy.ToUpper Then
                                'WILL COMPARE TO ApprovedBy
                                ln_ApprovalStatus = 3
                            Else
                                ' Assigning the string "1" to the Short stores 1, so the status is
                                ' unchanged.
                                ln_ApprovalStatus = ls_ApprovalStatus
                            End If
                            ls_SubApp = ls_EmployeeID
                        ElseIf ls_ApprovalStatus = "4" Then
                            'We have to CHECK what the DATABASE Original value is.
                            ln_ApprovalStatus = 1
                            ls_SubApp = ls_EmployeeID
                        ElseIf ls_ApprovalStatus = "3" Then
                            'Place In Edits.
                            ln_ApprovalStatus = ls_ApprovalStatus
                            ls_SubApp = ls_ApprovedBy
                            If ls_EmployeeID = ls_ApprovedBy Then
                                lb_SameEmployee = True
                            End If
                        End If
                    End If

                    ' With no employee in the request and the manager option off, the employee ID
                    ' is the text before "|. " in the selected cmbEmp value. For example, "E100 |.
                    ' x" gives "E100". A "SUPERVISOR" value leaves the ID empty.
                    If ls_EmployeeID = "" Then
                        If Not rbEmpManager.Checked Then
                            'We didn't get ANY employeeID from the Webpage, so we have to get it from Dropdown listbox.
                            Dim ls_EmployeeReview As String
                            ls_EmployeeReview = cmbEmp.SelectedValue.ToString().Trim
                            If ls_EmployeeReview <> "SUPERVISOR" Then
                                ls_EmployeeID = cmbEmp.SelectedValue.Substring(0, ls_EmployeeReview.IndexOf("|. ")).Trim
                            End If
                            ls_EmployeeID = ls_EmployeeID.Trim
                        End If

                    End If
                    ' Runs for every submit path and replaces any notification type set earlier in
                    ' this branch.
                    If gf_BuildListOfUsersForEmailAndNotification(lstr_ListOfUsers, ls_EmployeeID) Then
                        NotificationType = "Submit"

                    Else
                        NotificationType = ""
                    End If
                End If

            Else
                'Already Approved
                lb_SameEmployee = True
            End If

            'Display Prompt if True
            If ll_Rejected = True Or ll_NotApproved = True Then

                Dim ls_ReasonPrompt As String
                If ll_Rejected = True Then
                    ls_ReasonPrompt = "Do you want to give reasons for rejection?"
                Else
                    ls_ReasonPrompt = "Do you want to give reasons for Un-Submit?"
                End If

            End If

            ll_NotApproved = False

            Dim ls_SQL As String
            ls_SQL = ""


            ' Returning here skips both the update and the notification, for already-approved
            ' records, refused transitions and the status-3 same-employee case alike.
            If lb_SameEmployee = True Then
                Return
            End If

            ' SubmittedBy is always written as the current user, whatever SubmittedBy the request
            ' carried. ApprovedBy gets the approver chosen above.
            ls_SQL = "Update Budget set " & _
                            "ApprovalStatus=" & ln_ApprovalStatus & ", " & _
                            "SubmittedBy='" & Replace(ls_OriginalSubmitter, "'", "''") & "', " & _
                            " ApprovedBy='" & Replace(ls_SubApp, "'", "''") & "' " & _
                            "WHERE BudgetID= '" & Replace(ls_BudgetID, "'", "''") & "'"


            If gf_ExecuteQuery(conn, ls_SQL) > 0 Then
            End If

            ' Produces titles such as "Approve Budget" or "Submit Estimate". With no notification
            ' type, the title starts with a space, but it is then not sent.
            Dim lBudgetOrEstimate As String = ""
            If IsEstimate Then
                lBudgetOrEstimate = NotificationType & " Estimate"
            Else
                lBudgetOrEstimate = NotificationType & " Budget"
            End If

            'Send notification if chosen to
            If NotificationType <> "" And (Not IsNothing(lstr_ListOfUsers) AndAlso lstr_ListOfUsers.Length > 0) Then

                gf_SendNotification(Page, lstr_ListOfUsers, CStr(Session("gs_UserID")), lBudgetOrEstimate, conn, NotificationType, Nothing)
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so fp_OK still clears its flag and redirects
            ' after a failed update.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


#End Region

End Class
