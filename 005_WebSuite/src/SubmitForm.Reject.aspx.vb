Imports WebChart
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.Configuration
Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rejects one pending entry and queues a notice to its owner. It requires ProwSelected and
    ''' PLinkedRecordID. For each workflow type in lsWF_Type, it confirms that the entry is still
    ''' awaiting action. It then sets the matching table's ApprovalStatus to 4 and writes a Rejected
    ''' workflow row. After the loop it sends at most one notification.
    ''' </summary>
    Private Sub fp_Reject()
        'Reject this entry and notify user
        Dim lvProjMgr_mail() As String
        Dim lsSQL As String
        Dim lDS As DataTable
        ' Workflow types that the loop below works through; each one gets its own still-pending
        ' check, status update and workflow row.
        Dim lsWF_Type() As String
        Dim liInd As Integer
        Dim liInd1 As Integer
        ' Holds the notification kind for the send step. Each branch overwrites it, so only the
        ' value from the last loop pass reaches gf_SendNotification.
        Dim lsNotificationType As String

        Try
            'make sure they didn't remove the selection while we were waiting
            If (Request.Params("ProwSelected") = "" Or Request.Params("ProwSelected") = "ParentGrid") = False Then
                If IsNothing(Request.Params("ProwSelected")) = True Then Exit Sub
                ' Without a linked record id there is nothing to match in WorkFlow or in the entry
                ' tables, so the method returns without touching anything.
                If (Request.Params("PLinkedRecordID") = "" Or IsNothing(Request.Params("PLinkedRecordID"))) Then Exit Sub
                ' Reset the recipient list and notification type, so a request that matches no
                ' branch sends nothing.
                lvProjMgr_mail = Nothing
                lsNotificationType = ""

                'get the list of workflow types to reject
                If Request.Params("ProwSelected") = "ParentGrid" Then
                    lsSQL = "SELECT WorkFlowType FROM WorkFlow WHERE "
                    If Request.Params("PEntryType") = Session("Budget_CustomLabel") Then
                        Request.Params("PEntryType") = 18
                    ElseIf Request.Params("PEntryType") = Session("Estimate_CustomLabel") Then
                        Request.Params("PEntryType") = 12
                    End If
                    lsSQL = lsSQL & " EntryType = " & Val(Request.Params("PEntryType"))
                    lsSQL = lsSQL & " AND LinkedRecordID = '" & fp_SqlText(Request.Params("PLinkedRecordID")) & "'"
                    lsSQL = lsSQL & " AND WorkFlowAction = " & WorkFlowActions.Submitted
                    lsSQL = lsSQL & ";"
                    lDS = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lsSQL, True)
                    For liInd1 = 0 To lDS.Rows.Count - 1
                        ReDim Preserve lsWF_Type(liInd1)
                        lsWF_Type(liInd1) = lDS.Rows(liInd1)("WorkFlowType").ToString()
                    Next liInd1
                Else
                    ReDim Preserve lsWF_Type(0)
                    lsWF_Type(0) = Request.Params("pWorkFlowType")
                End If
                ReDim lsWF_Type(0)
                lsWF_Type(0) = Request.Params("pWorkFlowType")
                ' Every pass repeats the same checks and updates for one workflow type, so a type
                ' that is no longer pending is skipped without affecting the others.
                For liInd = 0 To lsWF_Type.Length - 1
                    'check to see if the submit type is still in the workflow
                    lsSQL = "SELECT Count(*) FROM WorkFlow "
                    lsSQL = lsSQL & " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                    lsSQL = lsSQL & " FROM WorkFlow WHERE WorkFlowType = '" & fp_SqlText(lsWF_Type(liInd)) & "'"
                    lsSQL = lsSQL & " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                    lsSQL = lsSQL & " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                    lsSQL = lsSQL & " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                    lsSQL = lsSQL & " WHERE "
                    lsSQL = lsSQL & " EntryType = " & Val(Request.Params("PEntryType"))
                    lsSQL = lsSQL & " AND WorkFlow.LinkedRecordID = '" & fp_SqlText(Request.Params("PLinkedRecordID")) & "'"
                    lsSQL = lsSQL & " AND WorkFlowType = '" & fp_SqlText(lsWF_Type(liInd)) & "'"
                    lsSQL = lsSQL & " AND (WorkFlowAction = " & WorkFlowActions.Submitted & " OR WorkFlowAction = " & WorkFlowActions.ReOpen & ")"
                    lsSQL = lsSQL & ";"
                    ' The scalar result is reused as a string in lsSQL, so the tests below compare
                    ' against the text "0", not the number 0.
                    lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
                    If lsSQL = "0" Then
                        Continue For
                    Else
                        ' The same newest-row join again, this time looking for a Rejected action.
                        ' A nonzero count means a rejection already sits at the latest timestamp,
                        ' so this type is skipped and no second Rejected row is written.
                        lsSQL = "SELECT Count(*) FROM WorkFlow "
                        lsSQL = lsSQL & " INNER JOIN (SELECT WorkFlow.LinkedRecordID, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
                        lsSQL = lsSQL & " FROM WorkFlow WHERE WorkFlowType = '" & fp_SqlText(lsWF_Type(liInd)) & "'"
                        lsSQL = lsSQL & " GROUP BY WorkFlow.LinkedRecordID) AS WF "
                        lsSQL = lsSQL & " ON ((WorkFlow.LinkedRecordID = WF.LinkedRecordID) "
                        lsSQL = lsSQL & " AND (WorkFlow.LastUpdated = WF.MaxOfLastUpdated)) "
                        lsSQL = lsSQL & " WHERE "
                        lsSQL = lsSQL & " EntryType = " & Val(Request.Params("PEntryType"))
                        lsSQL = lsSQL & " AND WorkFlow.LinkedRecordID = '" & fp_SqlText(Request.Params("PLinkedRecordID")) & "'"
                        lsSQL = lsSQL & " AND WorkFlowType = '" & fp_SqlText(lsWF_Type(liInd)) & "'"
                        lsSQL = lsSQL & " AND WorkFlowAction = " & WorkFlowActions.Rejected
                        lsSQL = lsSQL & ";"
                        lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
                        If lsSQL <> "0" Then
                            Continue For
                        End If
                    End If
                    ' PEntryType is converted with CDbl on each comparison. A non-numeric value
                    ' raises an exception here, and the Catch below logs it. Only the branch that
                    ' matches the entry type runs for this pass.
                    If CDbl(Request.Params("PEntryType")) = gEnumEntryType.TimeEntry Then
                        ' The WHERE clause limits the update to rows whose ApprovalStatus is 1 or
                        ' 3. A row in any other status keeps its value, so running the reject
                        ' again changes no row.
                        lsSQL = "UPDATE TimeEntry SET "
                        lsSQL = lsSQL & " ApprovalStatus = 4 "
                        ' Jet needs date literals wrapped in # signs, while other providers take a
                        ' quoted string. Both forms use the current time converted to UTC.
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            lsSQL = lsSQL & ",LastUpdated = #" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                        Else
                            lsSQL = lsSQL & ",LastUpdated = '" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "' "
                        End If
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND "
                        lsSQL = lsSQL & " TEID = "
                        ' Jet compares GUID columns against a {guid {...}} literal. Other
                        ' providers get the braced GUID as a quoted string.
                        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                            lsSQL = lsSQL & " {guid {" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}}"
                        Else
                            lsSQL = lsSQL & " '{" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}'"
                        End If
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        ' Records the rejection in WorkFlow with the current user, the employee
                        ' id, the trimmed and cleaned memo text, and the workflow type of this
                        ' pass. The earlier Count checks depend on these rows.
                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.TimeEntry,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        ' A notice is queued only when pEmpID is non-empty and the list builder
                        ' returns True for that id. Otherwise the type is cleared, though
                        ' lvProjMgr_mail may still hold names from an earlier pass.
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT TIME"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.Expense Then
                        ' Expense entries follow the same steps as time entries, with ExpenseLog
                        ' keyed by ELID.
                        lsSQL = "UPDATE ExpenseLog SET "
                        lsSQL = lsSQL & " ApprovalStatus = 4 "
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            lsSQL = lsSQL & ",LastUpdated = #" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                        Else
                            lsSQL = lsSQL & ",LastUpdated = '" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "' "
                        End If
                        'Expensing data after being rejected goes back to Save, so allow anything other than Rejected or Save.
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND "
                        lsSQL = lsSQL & " ELID = "
                        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                            lsSQL = lsSQL & " {guid {" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}}"
                        Else
                            lsSQL = lsSQL & " '{" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}'"
                        End If
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.Expense,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT EXPENSE"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.Invoice Then
                        ' Invoices are keyed by the invoice number as text. This branch also
                        ' stores the rejecting user in ApprovedBy and leaves LastUpdated alone.
                        ' Rows that already have a PayID are excluded, so invoice lines that carry
                        ' a payment keep their status.
                        lsSQL = "UPDATE TransactionTable SET "
                        lsSQL = lsSQL & " ApprovalStatus = 4, "
                        lsSQL += " ApprovedBy = " & "'" & Session("gs_UserID") & "'"
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND "
                        lsSQL = lsSQL & " TransactionInvNum= " & "'" & fp_SqlText(Request.Params("PLinkedRecordID")) & "' AND (PayID IS NULL) "
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.Invoice,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)

                        Dim lsDataO2 As String
                        ' The invoice recipient is not pEmpID. It is the ActionBy of a WorkFlow
                        ' row for this record, found by literal EntryType and WorkFlowAction
                        ' codes. An empty result means no notice is queued.
                        lsDataO2 = gf_ExecuteQueryScalar("SELECT ActionBy FROM WorkFlow WHERE EntryType=9 AND WorkFlowAction=1 AND LinkedRecordID='" & fp_SqlText(Request.Params("PLinkedRecordID").ToString().Trim()) & "'", Session("cnGlobal"))
                        'get email address for the owner
                        If lsDataO2 <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, lsDataO2.Trim()) Then
                            lsNotificationType = "REJECT INVOICE"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.PTO Then
                        ' PTO requests are keyed by PTOID in GUID form and record the rejecting
                        ' user in ApprovedBy. Unlike time and expense entries, LastUpdated is not
                        ' set.
                        lsSQL = "UPDATE PTORequests SET ApprovalStatus= 4, ApprovedBy='" & Session("gs_UserID") & "'"
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND PTOID = "
                        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                            lsSQL = lsSQL & " {guid {" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}}"
                        Else
                            lsSQL = lsSQL & " '{" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}'"
                        End If
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.PTO,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT PTO"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.PurchaseOrder Then
                        ' Purchase orders use the same pattern keyed by POID: status 4, ApprovedBy
                        ' set, and only rows at status 1 or 3.
                        lsSQL = "UPDATE PurchaseOrder SET ApprovalStatus= 4, ApprovedBy='" & Session("gs_UserID") & "'"
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND POID = "

                        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                            lsSQL = lsSQL & " {guid {" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}}"
                        Else
                            lsSQL = lsSQL & " '{" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}'"
                        End If
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.PurchaseOrder,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT PO"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.VendorBill Then
                        ' Vendor bills use the same pattern keyed by VendorBillID.
                        lsSQL = "UPDATE VendorBill SET ApprovalStatus= 4, ApprovedBy='" & Session("gs_UserID") & "'"
                        lsSQL = lsSQL & " WHERE (ApprovalStatus = 1 OR ApprovalStatus = 3) AND VendorBillID = "
                        If Session("gs_DataProvider").ToString().ToUpper() = "JET" Then
                            lsSQL = lsSQL & " {guid {" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}}"
                        Else
                            lsSQL = lsSQL & " '{" & fp_SqlGuid(Request.Params("PLinkedRecordID")) & "}'"
                        End If
                        lsSQL = lsSQL & ";"
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.VendorBill,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT VB"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.Budget Then
                        'linked record is the projectid
                        Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"),
                         "UPDATE BUDGET SET ApprovalStatus= 4, " &
                         "ApprovedBy='" & Session("gs_UserID") & "' WHERE (ApprovalStatus = 1" &
                          " OR ApprovalStatus = 3)" &
                         " AND BudgetID = '" & fp_SqlText(Request.Params("PLinkedRecordID")) & "';")

                        ' The budget update matches BudgetID as quoted text, not as a GUID
                        ' literal, so Jet and other providers share one statement.
                        gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                         gEnumEntryType.Budget,
                         WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                        If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                            lsNotificationType = "REJECT BUDGET"
                        Else
                            lsNotificationType = ""
                        End If

                    ElseIf CDbl(Request.Params("PEntryType")) = gEnumEntryType.Estimate Then
                        ' Estimates are stored in the BUDGET table. They are rejected only when
                        ' the session flag fbEstimateAllowApprove is True. Otherwise this pass
                        ' changes nothing and leaves lsNotificationType and the recipient list as
                        ' they were.
                        If Session("fbEstimateAllowApprove") = True Then
                            Call gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"),
                             "UPDATE BUDGET SET ApprovalStatus= 4, " &
                             "ApprovedBy='" & Session("gs_UserID") & "' WHERE (ApprovalStatus = 1" &
                              " OR ApprovalStatus = 3)" &
                             " AND BudgetID = '" & fp_SqlText(Request.Params("PLinkedRecordID")) & "';")

                            gf_WriteToWorkFlow(Request.Params("PLinkedRecordID"),
                             gEnumEntryType.Estimate,
                             WorkFlowActions.Rejected, Session("gs_UserID"), Request.Params("pEmpID"), gf_CleanString(txtMemo.Text.Trim), lsWF_Type(liInd), Nothing, Nothing, "", -1)
                            If Request.Params("pEmpID") <> "" AndAlso gf_BuildListOfUsersForEmailAndNotification(lvProjMgr_mail, Request.Params("pEmpID")) Then
                                lsNotificationType = "REJECT ESTIMATE"
                            Else
                                lsNotificationType = ""
                            End If
                        End If 'allow edits

                    End If 'entry types
                Next liInd 'liInd is the loop thru all Working Types

                'send emails and intenal notification
                If lvProjMgr_mail Is Nothing = False Then
                    If lvProjMgr_mail.Length > 0 Then
                        gf_SendNotification(Page, lvProjMgr_mail, Session("gs_UserID"), lsNotificationType, Session("cnGlobal"), "", Nothing)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any failure, such as a conversion error or a database error, is logged and not
            ' rethrown. Updates and workflow rows written before the failure are not undone here.
            gp_LogExceptionHandler(ex, False, "")
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Locks the submit panel: when pType is REJECT (compared upper-case), the Reject option is
    ''' pre-checked. Then every routing radio button and the submit-type combo are disabled, so the
    ''' user cannot change the route.
    ''' </summary>
    Private Sub fp_handleSumbitPanelWorkFlow()

        'Warning!!! Be very careful when trying to alter the workflow radio selection logic

        'disable the radiobuttons, the workflow cannot be changed by the user
        If Not Request.Params("pType") Is Nothing Then
            ' Only rbReject is set here. Other buttons keep whatever Checked state the page gave
            ' them, and disabling below does not change that state.
            If Request.Params("pType").ToUpper = "REJECT" Then
                rbReject.Checked = True
            End If
        End If
        rbClientmanager.Enabled = False
        rbEmpManager.Enabled = False
        rbProjManager.Enabled = False
        rbReject.Enabled = False
        rbUnSubmit.Enabled = False
        rbApprove.Enabled = False
        cmbSubmitType.Enabled = False
    End Sub

    ''' <summary>
    ''' Appending "" turns a missing session value into an empty string, so an absent custom label
    ''' leaves the default control text in place.
    ''' </summary>
    Private Sub fp_setCustomLabels()
        If Session("Client_CustomLabel") & "" <> "" Then rbClientmanager.Text = Session("Client_CustomLabel") & " Manager"
        If Session("gs_Project_CusLabels_0") & "" <> "" Then rbProjManager.Text = Session("gs_Project_CusLabels_0") & " Manager"

        ' The vendor checkbox text is built from the label with an "s" added. For example, a label
        ' of Supplier gives "Show Suppliers".
        If Session("VNDRCustonLabel") & "" <> "" Then chk_ShowVendors.Text = "Show " & Session("VNDRCustonLabel") & "s"

    End Sub
    ''' <summary>
    ''' Builds the confirmation prompt, preferring the custom label when it is non-empty. For
    ''' example, pMsgFor "Project" with pCustomLabel Nothing gives "Do you want to submit to Project
    ''' Manager?". With pCustomLabel "Site" it gives "Do you want to submit to Site Manager?".
    ''' </summary>
    Private Function fp_getMsgForSubmitingToManager(ByVal pMsgFor As String, ByVal pCustomLabel As String) As String
        Dim lsMsg As String = String.Empty
        If (pCustomLabel & "") <> "" Then
            lsMsg = "Do you want to submit to " & pCustomLabel & " Manager?"
        Else
            lsMsg = "Do you want to submit to " & pMsgFor & " Manager?"
        End If
        Return lsMsg
    End Function

End Class
