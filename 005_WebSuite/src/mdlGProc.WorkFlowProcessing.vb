' Routes time entries, expense logs, invoices, purchase orders, vendor bills, budgets and
' estimates through an approval workflow. For each one it works out the action and the next
' approver, then records them with gf_WriteToWorkFlow. gp_ProcessWorkFlow is the entry point: with
' no page it does a plain submit of a time or expense row; otherwise it reads the approval page's
' radio buttons, memo and drop-downs. The next approver for a submit or forward comes from the
' gp_GetSubmitToID functions, which return an employee ID for the client's, project's or session
' user's manager. Every path needs Session("gs_UserID") and Session("cnGlobal") set for the
' current request.
Imports System.Data.OleDb
Imports adoHelper.clsDBConnHelper
Imports System.Math
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports ExcelLibrary
Imports System.DateTime
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI.WebControls
Imports daoWorkFlows
Imports daoVendorBill_v2019

Partial Public Module mdlGProc

    ''' <summary>
    ''' Workflow type written on the page-less submit path; the page path takes the type from
    ''' cmbSubmitType instead.
    ''' </summary>
    Public Const cWorkFlowTypeBillingAndPayroll As String = "Billing and Payroll"


    ''' <summary>
    ''' prow is read by column name ("TEID", "ProjectID") for time, expense and invoice rows, and by
    ''' position for PO, vendor bill, budget and estimate rows, where index 0 is the document ID and
    ''' index 1 the approval status. Any exception is logged and not rethrown, so the caller gets no
    ''' sign that nothing was written.
    ''' </summary>
    Public Sub gp_ProcessWorkFlow(ByRef frmSub As System.Web.UI.Page, _
                                 ByRef prow As Object, _
                                 ByVal psFormCalledFrom As String, _
                                 Optional ByVal psMiscInfo As String = Nothing, _
                                 Optional ByRef ps_EmailTo() As String = Nothing)
        Try
            Dim lsDocID As String = String.Empty
            Dim lsApprovedBy As String = String.Empty
            Dim ls_Comment As String = String.Empty
            Dim ls_ApprovalStatus As String = String.Empty
            Dim leWSAction As New enWorkFlowAction
            Dim leTable As New enTables
            ' A Nothing page means a submit with no approval form. Only "TimeEntry" and
            ' "ExpenseLog" fill in the document here; any other psFormCalledFrom leaves lsDocID
            ' empty.
            If IsNothing(frmSub) = True Then
                'This is submit case
                If psFormCalledFrom = "TimeEntry" Then
                    lsDocID = prow("TEID").ToString  '0510103233-1 
                    leTable = enTables.TimeEntries
                    lsApprovedBy = prow("EmployeeID")
                    ls_ApprovalStatus = prow("ApprovalStatus").ToString
                ElseIf psFormCalledFrom = "ExpenseLog" Then
                    lsDocID = prow("ELID").ToString
                    leTable = enTables.ExpenseLog
                    lsApprovedBy = prow("EmployeeID")
                    ls_ApprovalStatus = prow("ApprovalStatus").ToString
                End If
                ' psMiscInfo is passed as the CM/PM/EM code, so an empty value or "0" picks the
                ' project's employee. This replaces the EmployeeID read just above.
                Dim lsNewApprovedSucc As String = gp_GetSubmitToID(Nothing, prow("ProjectID"), psMiscInfo)
                lsApprovedBy = lsNewApprovedSucc
                ' Statuses "", "0", "2" and "4" give Submit, and "1" and "3" give Forward. Any
                ' other value leaves leWSAction at its initial default.
                If ls_ApprovalStatus = "" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "0" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "1" Then
                    leWSAction = enWorkFlowAction.Forward
                ElseIf ls_ApprovalStatus = "2" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "3" Then
                    leWSAction = enWorkFlowAction.Forward
                ElseIf ls_ApprovalStatus = "4" Then
                    leWSAction = enWorkFlowAction.Submit
                End If
                ' The session user is recorded as the actor, and lsApprovedBy as the next
                ' approver.
                gf_WriteToWorkFlow(lsDocID, leTable, leWSAction, HttpContext.Current.Session("gs_UserID"), lsApprovedBy, ls_Comment, cWorkFlowTypeBillingAndPayroll, ps_EmailTo, Nothing, "", -1)
                Exit Sub
            End If
            ' These controls must exist on the calling page. A missing one leaves Nothing here,
            ' and the first use throws into the Catch below.
            Dim ltxtMemo As TextBox = frmSub.FindControl("txtMemo")
            Dim lbUnSubmit As RadioButton = frmSub.FindControl("rbUnSubmit")
            Dim lbApprove As RadioButton = frmSub.FindControl("rbApprove")
            Dim lbReject As RadioButton = frmSub.FindControl("rbReject")
            Dim lbSubmitTo As RadioButton = frmSub.FindControl("rbSubmitTo")
            Dim lcmbEmp As DropDownList = frmSub.FindControl("cmbEmp")
            Dim lcmbSubmitType As DropDownList = frmSub.FindControl("cmbSubmitType")
            If ltxtMemo.Text.Trim <> "" Then
                ls_Comment = CRTF2Text(ltxtMemo.Text.Trim) 'remove html tags
            End If
            ' Time and expense keep the row's EmployeeID as approver; the other tables start with
            ' no approver. Approve leaves this value unchanged.
            If psFormCalledFrom = "TimeEntry" Then
                lsDocID = prow("TEID").ToString  '0510103233-1 
                leTable = enTables.TimeEntries
                lsApprovedBy = prow("EmployeeID")
                ls_ApprovalStatus = prow("ApprovalStatus").ToString
            ElseIf psFormCalledFrom = "ExpenseLog" Then
                lsDocID = prow("ELID").ToString
                leTable = enTables.ExpenseLog
                lsApprovedBy = prow("EmployeeID")
                ls_ApprovalStatus = prow("ApprovalStatus").ToString
            ElseIf psFormCalledFrom = "InvReview" Then
                lsDocID = prow("TransactionInvNum").ToString
                leTable = enTables.Invoices
                lsApprovedBy = ""
                ls_ApprovalStatus = prow("ApprovalStatus").ToString
            ElseIf psFormCalledFrom = "PurchaseOrder" Then
                ' For PO, vendor bill, budget and estimate rows, index 1 is a status string that
                ' the Submit/Forward mapping below compares directly.
                lsDocID = prow(0)
                leTable = enTables.Purchase_Order
                lsApprovedBy = ""
                ls_ApprovalStatus = prow(1)
            ElseIf psFormCalledFrom = "VendorBills" Then
                lsDocID = prow(0)
                leTable = enTables.VendorBill
                lsApprovedBy = ""
                ls_ApprovalStatus = prow(1)
            ElseIf psFormCalledFrom = "Budget" Or psFormCalledFrom = "Estimate" Then
                lsDocID = prow(0)
                If psFormCalledFrom = "Estimate" Then
                    leTable = enTables.Estimates
                Else
                    leTable = enTables.Budget
                End If
                lsApprovedBy = ""
                ls_ApprovalStatus = prow(1)
            End If
            ' The radio buttons are checked in this order: unsubmit, approve, reject, and
            ' otherwise submit/forward. If several are checked, the first in this order wins.
            If lbUnSubmit.Checked = True Then
                leWSAction = enWorkFlowAction.UnSubmit

            ElseIf lbApprove.Checked = True Then
                leWSAction = enWorkFlowAction.Approve
                If leTable = enTables.TimeEntries Then
                End If

            ElseIf lbReject.Checked = True Then
                leWSAction = enWorkFlowAction.Reject
                ' On reject, the approver becomes the ActionBy already recorded in WorkFlow for
                ' this document ID, which sends the document back to that person.
                lsApprovedBy = gf_ExecuteQueryScalar("SELECT ActionBy FROM WorkFlow  WHERE LinkedRecordID='" & Replace(lsDocID, "'", "''") & "';", _
                                                    HttpContext.Current.Session("cnGlobal"))

            Else
                Dim lsNewApprovedSucc As String = ""
                ' Drop-down values have the form "<ID>|. <text>", apart from "SUPERVISOR". For
                ' example, "e12|. Jane" becomes "E12|. JANE" and then "E12". A value without "|. "
                ' makes IndexOf return -1, and Substring then throws. The parse runs before the
                ' rbSubmitTo check, so it runs whichever radio is chosen.
                Dim lsSubmitTo As String = lcmbEmp.SelectedValue.ToString.ToUpper.Trim
                If lsSubmitTo <> "SUPERVISOR" Then
                    lsSubmitTo = lsSubmitTo.Substring(0, lsSubmitTo.IndexOf("|. "))
                End If

                ' An explicitly chosen employee wins; otherwise a lookup specific to the table
                ' picks the approver from the page's manager radios.
                If lbSubmitTo.Checked = True Then
                    lsNewApprovedSucc = lsSubmitTo.Trim
                Else
                    If leTable = enTables.Purchase_Order Then
                        ' Purchase orders pass prow(4) as the client ID, so the client is looked
                        ' up directly rather than through the project.
                        lsNewApprovedSucc = gp_GetSubmitToID_PO(frmSub, prow("ProjectID"), prow(4))
                    ElseIf leTable = enTables.VendorBill Then
                        lsNewApprovedSucc = gp_GetSubmitToID_VB(frmSub, prow("ProjectID"), prow(2))
                    ElseIf leTable = enTables.Budget Or leTable = enTables.Estimates Then
                        lsNewApprovedSucc = gp_GetSubmitToID_BE(frmSub, "", "")
                    ElseIf leTable = enTables.Invoices Then
                        lsNewApprovedSucc = gp_GetSubmitToID(frmSub, prow("ProjectID"), "")
                    Else
                        lsNewApprovedSucc = gp_GetSubmitToID(frmSub, prow("ProjectID"), "")
                    End If
                End If
                lsApprovedBy = lsNewApprovedSucc
                If ls_ApprovalStatus = "" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "0" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "1" Then
                    leWSAction = enWorkFlowAction.Forward
                ElseIf ls_ApprovalStatus = "2" Then
                    leWSAction = enWorkFlowAction.Submit
                ElseIf ls_ApprovalStatus = "3" Then
                    leWSAction = enWorkFlowAction.Forward
                ElseIf ls_ApprovalStatus = "4" Then
                    leWSAction = enWorkFlowAction.Submit
                End If

            End If
            ' The workflow type comes from the submit-type drop-down, not from
            ' cWorkFlowTypeBillingAndPayroll.
            gf_WriteToWorkFlow(lsDocID, leTable, leWSAction, HttpContext.Current.Session("gs_UserID"), lsApprovedBy, _
                                ls_Comment, lcmbSubmitType.SelectedValue, ps_EmailTo, Nothing, "", -1)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the employee ID of the chosen approver. With a page, the choice comes from the
    ''' rbClientmanager, rbProjManager and rbEmpManager radios. Without a page, lsSubmitTo "CM",
    ''' "PM" or "EM" picks it, and "" or "0" falls back to the project manager. If nothing is
    ''' selected, the result is "".
    ''' </summary>
    Public Function gp_GetSubmitToID(ByRef frmSub As System.Web.UI.Page, ByVal psProjectID As String, _
                                     Optional ByVal lsSubmitTo As String = "") As String
        Dim lbClientmanager As Boolean
        Dim lbEmpManager As Boolean
        Dim lbProjManager As Boolean
        Dim lsEmpID As String = ""
        If Not IsNothing(frmSub) Then
            Dim lrbClientmanager As RadioButton = frmSub.FindControl("rbClientmanager")
            Dim lrbEmpManager As RadioButton
            Dim lrbProjManager As RadioButton = frmSub.FindControl("rbProjManager")
            lrbEmpManager = frmSub.FindControl("rbEmpManager")
            lbClientmanager = lrbClientmanager.Checked
            lbProjManager = lrbProjManager.Checked
            lbEmpManager = lrbEmpManager.Checked
        Else
            lbClientmanager = IIf(lsSubmitTo = "CM", True, False)
            lbProjManager = IIf(lsSubmitTo = "PM", True, False)
            lbEmpManager = IIf(lsSubmitTo = "EM", True, False)
            If lsSubmitTo = "" Or lsSubmitTo = "0" Then
                lbProjManager = True
            End If
        End If
        ' The checks run in priority order: client manager, then project manager, then employee
        ' manager. An empty client result falls back to the project's EmployeeID.
        If lbClientmanager Then
            lsEmpID = gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Project LEFT JOIN Client ON Project.ClientID = Client.ClientID WHERE Project.ProjectID ='" & Replace(psProjectID, "'", "''") & "'", _
                                                HttpContext.Current.Session("cnGlobal"))
            If lsEmpID.Trim = "" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(psProjectID, "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
            End If
        ElseIf lbProjManager Then
            lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(psProjectID, "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
        ElseIf lbEmpManager Then
            ' A user whose ID is "SUPERVISOR" (any case) skips the EmpManager lookup. That user,
            ' like anyone whose manager is blank, gets the project's EmployeeID instead.
            If UCase(HttpContext.Current.Session("gs_UserID") & "") <> "SUPERVISOR" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", _
                                                    HttpContext.Current.Session("cnGlobal"))
            End If
            If lsEmpID.Trim = "" Or UCase(HttpContext.Current.Session("gs_UserID") & "") = "SUPERVISOR" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(psProjectID, "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
            End If
        End If
        Return lsEmpID
    End Function

    ''' <summary>
    ''' Whatever is passed in, the result is the session user's EmpManager. The first block skips
    ''' the query for "SUPERVISOR", and the second block runs the same query when the result is
    ''' still blank or the user is "SUPERVISOR". Errors are logged and "" is returned.
    ''' </summary>
    Public Function gp_GetSubmitToID_BE(ByRef frmSub As System.Web.UI.Page, Optional ByVal psEmpID As String = "", Optional ByVal lsSubmitTo As String = "") As String
        Dim lsEmpID As String = ""
        Try
            'Approve process 
            If UCase(HttpContext.Current.Session("gs_UserID") & "") <> "SUPERVISOR" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", _
                                                    HttpContext.Current.Session("cnGlobal"))
            End If
            If lsEmpID.Trim = "" Or UCase(HttpContext.Current.Session("gs_UserID") & "") = "SUPERVISOR" Then

                lsEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", _
                                                    HttpContext.Current.Session("cnGlobal"))
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return lsEmpID
    End Function

    ''' <summary>
    ''' Same priority and fallbacks as gp_GetSubmitToID, but the client manager comes straight from
    ''' psClientID, and both IDs are trimmed before quoting. frmSub must be a real page with all
    ''' three radios, because nothing here checks for Nothing.
    ''' </summary>
    Public Function gp_GetSubmitToID_PO(ByRef frmSub As System.Web.UI.Page, ByVal psProjectID As String, _
                                        ByVal psClientID As String) As String
        Dim lsEmpID As String = ""
        Dim lbClientmanager As RadioButton = frmSub.FindControl("rbClientmanager")
        Dim lbEmpManager As RadioButton
        Dim lbProjManager As RadioButton = frmSub.FindControl("rbProjManager")
        lbEmpManager = frmSub.FindControl("rbEmpManager")
        If lbClientmanager.Checked = True Then
            lsEmpID = gf_ExecuteQueryScalar("SELECT Client.EmployeeID FROM Client WHERE Client.ClientID ='" & Replace(Trim(psClientID), "'", "''") & "'", _
                                                HttpContext.Current.Session("cnGlobal"))
            If lsEmpID.Trim = "" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(Trim(psProjectID), "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
            End If
        ElseIf lbProjManager.Checked = True Then
            lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(Trim(psProjectID), "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
        ElseIf lbEmpManager.Checked = True Then
            If UCase(HttpContext.Current.Session("gs_UserID") & "") <> "SUPERVISOR" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT Employee.EmpManager FROM Employee WHERE EmployeeID='" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", _
                                                    HttpContext.Current.Session("cnGlobal"))
            End If
            ' For a supervisor, or a user with no EmpManager, the approver falls back to the
            ' project's EmployeeID.
            If lsEmpID.Trim = "" Or UCase(HttpContext.Current.Session("gs_UserID") & "") = "SUPERVISOR" Then
                lsEmpID = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID = '" & Replace(Trim(psProjectID), "'", "''") & "';", _
                                                HttpContext.Current.Session("cnGlobal"))
            End If
        End If

        Return lsEmpID
    End Function

End Module
