#Region "IMPORTS"

Imports System.Data.OleDb
Imports System.Net.Mail

#End Region

Partial Class SubmitForm
    Inherits System.Web.UI.Page

#Region "PO"
    ''' <summary>
    ''' Decides the next approval state of one purchase order from the status and approver posted in
    ''' the request and the checked radio button, writes it with a single UPDATE, and sends at most
    ''' one notification. The vendor list is built only on approve or reject and, when non-empty,
    ''' takes priority over the workflow list filled through gp_ProcessWorkFlow and
    ''' gf_BuildListOfUsersForEmailAndNotification.
    ''' </summary>
    Private Sub fp_SubmitPO(ByVal conn As OleDb.OleDbConnection)
        Dim li_ApprovalStatus As Integer
        Dim lb_RejectMessage As Boolean
        Dim lb_UnSubmitMessage As Boolean
        Dim ls_ApprovalStatus As String
        Dim ls_ApprovedBy As String
        Dim ls_NewApprovedBy As String
        Dim ls_ToMailID As String
        Dim ls_ShiptoClientOrCon As String
        'Declare and Initialize Local variables
        Dim ls_VendorID As String
        Dim ls_LoginSQL As String
        Dim ls_SubmitTo_ID As String
        Dim ls_ClientID As String
        Dim ls_ProjectID As String
        Dim lActionTypeIDAry() As String = Nothing
        Dim lVendorActionTypeIDAry() As String
        Dim lb_isSupervisor As Boolean
        Dim lb_IsFinalApproved As Boolean = True
        Dim ls_Action As String = ""
        Dim ls_StatusMsg As String
        Dim ls_Message As String

        Try
            Dim recipients As String

            ' Current state is taken from request parameters, not reread from the database, so the
            ' transitions below act on what the caller passed.
            ls_ApprovalStatus = Request.Params("pPO_ApprovalStatus")
            ls_ApprovedBy = Request.Params("pPO_ApprovedBy")
            ls_ShiptoClientOrCon = Request.Params("pShipToAdres_ProjCliOrCliCon")
            ls_VendorID = Request.Params("pVendorIDPO")
            ls_ClientID = Request.Params("pClientID")
            ls_ProjectID = Request.Params("pProjectID")

            ls_ToMailID = ""

            'check whether SubmitTo ID is same as the login ID
            lb_isSupervisor = False

            recipients = Nothing

            ' Same parsing as the invoice path: "E100 |. Name" yields "E100"; the SUPERVISOR item
            ' is kept as its literal text, and any other text leaves recipients Nothing.
            If cmbEmp.SelectedItem.Text.IndexOf("|. ") > 0 Then
                'Employee selected from the list
                recipients = cmbEmp.SelectedItem.Text.Substring(0, cmbEmp.SelectedItem.Text.IndexOf("|. ")).Trim
            ElseIf cmbEmp.SelectedItem.Text.ToUpper = "SUPERVISOR" Then
                recipients = cmbEmp.SelectedItem.Text
            End If

            lb_IsFinalApproved = True
            ls_StatusMsg = "Selected entries are successfully Submitted for Approval"


            ' The PO values are packed into an object array in a fixed order (ID, status, vendor,
            ' project, client); lActionTypeIDAry is passed here and later to the list builder for
            ' the submit branches.
            Call mdlGProc.gp_ProcessWorkFlow(Me.Page, New Object() {Request.Params("pPOID"), Request.Params("pPO_ApprovalStatus"), Request.Params("pVendorIDPO"), Request.Params("pProjectID"), Request.Params("pClientID")}, "PurchaseOrder", Nothing, lActionTypeIDAry)


            If ls_ApprovalStatus = "" Then li_ApprovalStatus = 0 '----N/A. 9-NotCreated. 0-NotSubmitted. 1-Submitted. 2-Approved. 3-Forwarded. 4-Rejected.

            ' An approved order is never changed: lb_isSupervisor makes the method return before
            ' the UPDATE and notifications.
            If ls_ApprovalStatus = "2" Then
                lb_isSupervisor = True
            Else
                ' Unsubmit applies only to a blank or "1" status; it resets to 0 and records the
                ' current user as ApprovedBy.
                If rbUnSubmit.Checked = True Then
                    If ls_ApprovalStatus = "" Or ls_ApprovalStatus = "1" Then
                        li_ApprovalStatus = 0
                        ls_NewApprovedBy = Session("gs_UserID")
                        ls_ToMailID = ""
                        lb_UnSubmitMessage = True
                    End If
                ElseIf rbApprove.Checked Then
                    ' lb_IsFinalApproved is set True above and not changed, so approval always
                    ' sets status 2.
                    If lb_IsFinalApproved Then
                        li_ApprovalStatus = 2
                        ls_NewApprovedBy = Session("gs_UserID")
                        ls_ToMailID = ""

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lVendorActionTypeIDAry, ls_VendorID.Trim) Then
                            ls_Action = "Approved"
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If

                    End If
                ElseIf rbReject.Checked Then
                    If ls_ApprovalStatus <> "" Then
                        ' Only submitted (1) or forwarded (3) orders can be rejected.
                        If ls_ApprovalStatus = "1" Or ls_ApprovalStatus = "3" Then
                            li_ApprovalStatus = 4
                            ls_NewApprovedBy = Session("gs_UserID")
                            ls_ToMailID = ""
                            lb_RejectMessage = True

                            'GET USERS TO BE NOTIFIED FOR VENDOR
                            If gf_BuildListOfUsersForEmailAndNotification(lVendorActionTypeIDAry, ls_VendorID.Trim) Then
                                ls_Action = "Rejected"
                            Else
                                ls_Action = "" '--- Vendor/User is not setup for notify on any action. So do not try to send any email
                            End If

                        End If
                    End If
                Else
                    ' Without Submit To the approver comes from gp_GetSubmitToID_PO using the
                    ' posted project and client.
                    If rbSubmitTo.Checked = False Then
                        ls_SubmitTo_ID = ""
                        ls_SubmitTo_ID = mdlGProc.gp_GetSubmitToID_PO(Me.Page, ls_ProjectID, ls_ClientID)
                        If ls_ApprovalStatus = "" Then
                            'Normal Submit
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        ElseIf ls_ApprovalStatus = "0" Then
                            'Submit again after unsubmitted
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        ElseIf ls_ApprovalStatus = "1" Then
                            'Submit again after rejected
                            If ls_SubmitTo_ID.ToUpper <> ls_ApprovedBy.ToUpper Then
                                If rbEmpManager.Checked Then
                                    li_ApprovalStatus = 1
                                Else
                                    li_ApprovalStatus = 3 'Forwarded
                                End If
                                ls_NewApprovedBy = ls_SubmitTo_ID
                                ls_ToMailID = ls_SubmitTo_ID
                            Else
                                li_ApprovalStatus = CInt(ls_ApprovalStatus)
                                ls_NewApprovedBy = ls_ApprovedBy
                                ls_ToMailID = ""
                            End If
                        ElseIf ls_ApprovalStatus = "4" Then  '-- REJECTED STAGE. SUBMIT AGAIN
                            'next level approval need to be done so approval status reset to 1(the page gets locked)
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        End If

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lActionTypeIDAry, ls_SubmitTo_ID) Then
                            If li_ApprovalStatus = 1 Then
                                ls_Action = "Submit"
                            ElseIf li_ApprovalStatus = 3 Then
                                ls_Action = "Forwarded"
                            End If
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If

                    Else
                        ' Submit To uses the combo value. A status-1 order goes to 3 when the
                        ' chosen ID differs, compared case-sensitively, and the chosen ID becomes
                        ' ApprovedBy either way.
                        If ls_ApprovalStatus = "" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "0" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "1" Then
                            If recipients <> ls_ApprovedBy Then
                                li_ApprovalStatus = 3
                            Else
                                li_ApprovalStatus = CInt(ls_ApprovalStatus)
                            End If
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "4" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "3" Then
                            li_ApprovalStatus = CInt(ls_ApprovalStatus)
                            ls_NewApprovedBy = ls_ApprovedBy
                            ls_ToMailID = recipients
                            If recipients = ls_ApprovedBy Then
                                lb_isSupervisor = True
                            End If
                        End If

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lActionTypeIDAry, recipients) Then
                            ls_Action = "Submit"
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If
                    End If


                End If
            End If

            If lb_RejectMessage Or lb_UnSubmitMessage Then
                'Display the Reject/Un-Submit Message Button
                If lb_RejectMessage Then
                    ls_Message = "Do you want to give reasons for rejection?"
                Else
                    ls_Message = "Do you want to give reasons for Un-Submit?"
                End If


            End If

            If ls_ApprovalStatus = "2" Then
                li_ApprovalStatus = 2
                ls_NewApprovedBy = ls_ApprovedBy
            End If

            lb_UnSubmitMessage = False

            ls_LoginSQL = ""


            ' Set for an approved order or a repeat forward to the current approver; the method
            ' returns without touching the database.
            If lb_isSupervisor Then Exit Sub

            'If the DB provider is JET, the ID is passed as a GUID literal, otherwise as a quoted string.
            ls_LoginSQL = "Update PurchaseOrder set ApprovalStatus=" & li_ApprovalStatus & ", SubmittedBy='" & fp_SqlText(Session("gs_UserID")) & "', " & " ApprovedBy='" & fp_SqlText(ls_NewApprovedBy) & "' WHERE POID= "
            ' fp_SqlGuid reduces the posted ID to the hyphenated form without braces, which the
            ' two branches wrap differently; an ID that does not parse becomes the text of
            ' Guid.Empty.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_LoginSQL = ls_LoginSQL & " {guid {" & fp_SqlGuid(Request.Params("pPOID")) & "}}"
            Else
                ls_LoginSQL = ls_LoginSQL & " '{" & fp_SqlGuid(Request.Params("pPOID")) & "}'"
            End If

            ' The affected-row count is not checked; notification is attempted either way.
            If gf_ExecuteQuery(conn, ls_LoginSQL) > 0 Then
            End If
            ' A non-empty vendor list wins: the vendor notification is sent with ls_Action and the
            ' method ends, so the workflow users are not notified.
            If Not ls_Action = "" And (Not IsNothing(lVendorActionTypeIDAry) AndAlso lVendorActionTypeIDAry.Length > 0) Then
                'Send Notification
                gf_SendNotification(Me.Page, lVendorActionTypeIDAry, Session("gs_UserID"), "Submit Purchase Order", conn, ls_Action, Nothing)
                Exit Sub
            End If
            'Send Notification
            If Not ls_Action = "" And (Not IsNothing(lActionTypeIDAry) AndAlso lActionTypeIDAry.Length > 0) Then
                gf_SendNotification(Me.Page, lActionTypeIDAry, Session("gs_UserID"), "Submit PO", conn, "Submit", Nothing)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "VendorBill"
    ''' <summary>
    ''' Vendor-bill counterpart of fp_SubmitPO with the same transitions, writing to VendorBill.
    ''' Differences: the bill ID comes from the query string only, the computed approver uses
    ''' project and vendor, a status-1 bill with a new computed approver always goes to 3, and
    ''' unsubmit compares the status numerically.
    ''' </summary>
    Private Sub fp_SubmitVB(ByVal conn As OleDb.OleDbConnection)
        Dim li_ApprovalStatus As Integer
        Dim lb_RejectMessage As Boolean
        Dim lb_UnSubmitMessage As Boolean
        Dim ls_ApprovalStatus As String
        Dim ls_ApprovedBy As String
        Dim ls_NewApprovedBy As String
        Dim ls_ToMailID As String
        Dim ls_SupervisorID As String
        'Declare and Initialize Local variables
        Dim ls_VendorID As String
        Dim ls_SubmitTo_ID As String
        Dim lActionTypeIDAry() As String
        Dim lVendorActionTypeIDAry() As String
        Dim lb_isSupervisor As Boolean
        Dim lb_IsFinalApproved As Boolean
        Dim ls_Action As String


        Try
            Dim recipients As String

            Dim ls_StatusMsg As String

            Dim ls_ProjectID As String


            recipients = Nothing

            ' Same parsing as the purchase order path; any text other than an "|. " entry or
            ' SUPERVISOR leaves recipients Nothing.
            If cmbEmp.SelectedItem.Text.IndexOf("|. ") > 0 Then
                'Employee selected from the list
                recipients = cmbEmp.SelectedItem.Text.Substring(0, cmbEmp.SelectedItem.Text.IndexOf("|. ")).Trim
            ElseIf cmbEmp.SelectedItem.Text.ToUpper = "SUPERVISOR" Then
                recipients = cmbEmp.SelectedItem.Text
            End If


            ls_ApprovalStatus = Request.Params("pVB_ApprovalStatus")
            ls_ApprovedBy = Request.Params("pVB_ApprovedBy")
            ls_VendorID = Request.Params("pVB_VendorID")
            ls_SupervisorID = Request.Params("pVB_SubmittedBy")
            ls_ProjectID = Request.Params("pVB_ProjectID")


            ls_Action = ""
            ls_ToMailID = ""
            ' - initialize to -blank 
            lb_isSupervisor = False
            lb_IsFinalApproved = True
            ls_StatusMsg = "Selected entries are successfully Submitted for Approval"

            ' The bill ID is read from the query string, while the other values come from
            ' Request.Params, which also searches form fields, cookies and server variables.
            Call mdlGProc.gp_ProcessWorkFlow(Me.Page, New Object() {Request.QueryString("pVB_GuidID"), Request.Params("pVB_ApprovalStatus"), Request.Params("pVB_VendorID"), Request.Params("pVB_ProjectID")}, "VendorBills", Nothing, lActionTypeIDAry)

            If ls_ApprovalStatus = "" Then li_ApprovalStatus = 0 '----N/A.9-NotCreated. 0-NotSubmitted. 1-Submitted. 2-Approved. 3-Forwarded. 4-Rejected.

            If ls_ApprovalStatus = "2" Then
                lb_isSupervisor = True
            Else
                If rbUnSubmit.Checked = True Then
                    ' OrElse keeps CDbl from running on a blank status; because the test is
                    ' numeric, "1.0" also counts as submitted.
                    If ls_ApprovalStatus = "" OrElse CDbl(ls_ApprovalStatus) = 1 Then
                        li_ApprovalStatus = 0
                        ls_NewApprovedBy = Session("gs_UserID")
                        ls_ToMailID = ""
                        lb_UnSubmitMessage = True
                    End If
                ElseIf rbApprove.Checked Then
                    If lb_IsFinalApproved = True Then
                        li_ApprovalStatus = 2
                        ls_NewApprovedBy = Session("gs_UserID")
                        ls_ToMailID = ""

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lVendorActionTypeIDAry, ls_VendorID.Trim) Then
                            ls_Action = "Approved"
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If

                    End If
                ElseIf rbReject.Checked Then
                    If ls_ApprovalStatus <> "" Then
                        If ls_ApprovalStatus = "1" Or ls_ApprovalStatus = "3" Then
                            li_ApprovalStatus = 4
                            ls_NewApprovedBy = Session("gs_UserID")
                            ls_ToMailID = ""
                            lb_RejectMessage = True

                            'GET USERS TO BE NOTIFIED
                            If gf_BuildListOfUsersForEmailAndNotification(lVendorActionTypeIDAry, ls_VendorID.Trim) Then
                                ls_Action = "Rejected"
                            Else
                                ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                            End If

                        End If
                    End If
                Else
                    If rbSubmitTo.Checked = False Then

                        ls_SubmitTo_ID = ""
                        ls_SubmitTo_ID = mdlGProc.gp_GetSubmitToID_VB(Me.Page, ls_ProjectID, ls_VendorID)
                        If ls_ApprovalStatus = "" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        ElseIf ls_ApprovalStatus = "0" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        ElseIf ls_ApprovalStatus = "1" Then
                            ' Unlike the purchase order path there is no Employee Manager case: a
                            ' different computed approver always forwards (3); the same approver
                            ' keeps status and approver and leaves the mail address blank.
                            If ls_SubmitTo_ID.ToUpper <> ls_ApprovedBy.ToUpper Then
                                li_ApprovalStatus = 3
                                ls_NewApprovedBy = ls_SubmitTo_ID
                                ls_ToMailID = ls_SubmitTo_ID
                            Else
                                li_ApprovalStatus = CInt(ls_ApprovalStatus)
                                ls_NewApprovedBy = ls_ApprovedBy
                            End If
                        ElseIf ls_ApprovalStatus = "4" Then
                            'next level approval need to be done so approval status reset to 1(the page gets locked)
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = ls_SubmitTo_ID
                            ls_ToMailID = ls_SubmitTo_ID
                        End If

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lActionTypeIDAry, ls_SubmitTo_ID) Then
                            If li_ApprovalStatus = 1 Then
                                ls_Action = "Submit"
                            ElseIf li_ApprovalStatus = 3 Then
                                ls_Action = "Forwarded"
                            End If
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If


                    Else
                        If ls_ApprovalStatus = "" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "0" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "1" Then
                            ' Here the chosen ID is trimmed and compared case-insensitively,
                            ' whereas the status-3 check below compares exactly.
                            If recipients.Trim.ToUpper <> ls_ApprovedBy.ToUpper Then
                                li_ApprovalStatus = 3
                            Else
                                li_ApprovalStatus = CInt(ls_ApprovalStatus)
                            End If
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "4" Then
                            li_ApprovalStatus = 1
                            ls_NewApprovedBy = recipients
                            ls_ToMailID = recipients
                        ElseIf ls_ApprovalStatus = "3" Then
                            li_ApprovalStatus = CInt(ls_ApprovalStatus)
                            ls_NewApprovedBy = ls_ApprovedBy
                            ls_ToMailID = recipients
                            ' As for purchase orders, re-forwarding to the current approver ends
                            ' the method before the UPDATE and notifications.
                            If recipients = ls_ApprovedBy Then lb_isSupervisor = True
                        End If

                        'GET USERS TO BE NOTIFIED
                        If gf_BuildListOfUsersForEmailAndNotification(lActionTypeIDAry, recipients) Then
                            ls_Action = "Submit"
                        Else
                            ls_Action = "" '--- User is not setup for notify on any action. So do not try to send any email
                        End If
                    End If
                End If

            End If

            If ls_ApprovalStatus = "2" Then
                li_ApprovalStatus = 2
                ls_NewApprovedBy = ls_ApprovedBy
            End If

            If lb_isSupervisor Then Exit Sub

            Dim ls_SQL As String

            ls_SQL = ""
            'If the DB provider is JET, the ID is passed as a GUID literal, otherwise as a quoted string.
            ls_SQL = "Update VendorBill set ApprovalStatus=" & li_ApprovalStatus & ", SubmittedBy='" & fp_SqlText(Session("gs_UserID")) & "', " & " ApprovedBy='" & fp_SqlText(ls_NewApprovedBy) & "' " & " WHERE VendorBillID= "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Only the query-string ID is used, normalised by fp_SqlGuid, so a bill ID posted
                ' only in the form body is not picked up.
                ls_SQL = ls_SQL & " {guid {" & fp_SqlGuid(Request.QueryString("pVB_GuidID")) & "}}"
            Else
                ls_SQL = ls_SQL & " '{" & fp_SqlGuid(Request.QueryString("pVB_GuidID")) & "}'"
            End If

            If gf_ExecuteQuery(conn, ls_SQL) > 0 Then
            End If
            ' Same priority as for purchase orders: a non-empty vendor list is notified with
            ' ls_Action and the workflow users are then skipped.
            If Not ls_Action = "" And (Not IsNothing(lVendorActionTypeIDAry) AndAlso lVendorActionTypeIDAry.Length > 0) Then
                'Send Notification
                gf_SendNotification(Me.Page, lVendorActionTypeIDAry, Session("gs_UserID"), "Submit Vendor Bill", conn, ls_Action, Nothing)
                Exit Sub
            End If
            'Send Notification
            If Not ls_Action = "" And (Not IsNothing(lActionTypeIDAry) AndAlso lActionTypeIDAry.Length > 0) Then
                gf_SendNotification(Me.Page, lActionTypeIDAry, Session("gs_UserID"), "Submit VB", conn, "Submit", Nothing)
            End If

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "SQL Values"
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. it's becomes
    ''' it''s; appending "" turns a Nothing result into an empty string.
    ''' </summary>
    Private Function fp_SqlText(ByVal pValue As Object) As String
        Return Replace(CStr(pValue) & "", "'", "''")
    End Function

    ''' <summary>
    ''' Guid.TryParse accepts hyphenated, braced and other standard forms, and ToString() returns
    ''' lowercase hyphenated digits without braces, so callers add their own braces; Nothing or
    ''' unparseable input yields the text of Guid.Empty.
    ''' </summary>
    Private Function fp_SqlGuid(ByVal pValue As String) As String
        Dim lg_ID As Guid
        If Guid.TryParse(pValue, lg_ID) Then Return lg_ID.ToString()
        Return Guid.Empty.ToString()
    End Function
#End Region

#Region "Send Email"


    ''' <summary>
    ''' Sends one plain-text message and returns an empty string on success or when no To address is
    ''' given; otherwise it returns text for the user, either a request to set the SMTP server or
    ''' the exception message from Send. The host is read per user through conn, every other SMTP
    ''' setting globally through the session connection.
    ''' </summary>
    Friend Function fp_SendEmail(ByVal pToAddress As String, ByVal pCCAddress As String, ByVal pBCCAddress As String, ByVal pFromAddress As String, ByVal pSubject As String, ByVal pMessage As String, ByVal conn As OleDb.OleDbConnection) As String
        Dim SmtpServer As New SmtpClient
        Dim SmtpMail As New MailMessage()
        Dim ls_Temp As String = ""
        Dim ls_CompanyEmailID As String = ""
        Dim ls_Port As String = ""
        Dim lo_cred As System.Net.NetworkCredential
        Dim ls_Login As String
        Dim ls_Password As String
        Dim lb_Authenticate As Boolean

        ls_Login = Session("gs_UserID")
        Try
            ' An empty To address returns "" without reading settings or sending anything.
            If pToAddress = "" Then
                fp_SendEmail = ""
            Else

                'Get the SMTP server
                ls_Temp = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(ls_Login), False)
                If ls_Temp.Trim <> "" Then
                    SmtpServer.Host = ls_Temp
                Else
                    fp_SendEmail = "Please specify SMTP Address in Preferences"
                    Exit Function
                End If


                'Setting UseDefaultCredentials property to False for SmtpClient object to set password.
                SmtpServer.UseDefaultCredentials = False
                ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPUSEAUTHENTICATION", "", False, "", False)
                'Authentication off ("0") sends no credentials; server, port and delivery are still read
                lb_Authenticate = (ls_Temp.Trim <> "0")

                ' Blank or "0" is replaced by "True", so the settings block below runs unless the
                ' value converts to False, e.g. "False"; lb_Authenticate still keeps credentials
                ' off for "0".
                If ls_Temp.Trim = "" Or ls_Temp.Trim = "0" Then ls_Temp = True
                If ls_Temp <> "" AndAlso CBool(ls_Temp) = True Then
                    ' The host is read again and, when found, also stored in ls_CompanyEmailID.
                    ls_Temp = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(ls_Login), False)
                    If ls_Temp <> "" Then
                        SmtpServer.Host = ls_Temp
                        ls_CompanyEmailID = ls_Temp
                    End If

                    ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPPORTNO", "", False, "", False)
                    If ls_Temp <> "" Then
                        ' The port is overridden only when set; otherwise the SmtpClient default
                        ' stays.
                        SmtpServer.Port = CType(ls_Temp, Integer)
                        ls_Port = ls_Temp
                    End If

                    ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPDELIVERYMETHOD", "", False, "", False)

                    If ls_Temp <> "" Then
                        ' "1" sends over the network, "2" writes to the folder named by
                        ' SMTPPICKUPDIRNAME, "3" and any other value use the IIS pickup folder; a
                        ' blank setting leaves the client default.
                        Select Case UCase(ls_Temp)
                            Case "1"
                                SmtpServer.DeliveryMethod = SmtpDeliveryMethod.Network
                            Case "2"
                                SmtpServer.PickupDirectoryLocation = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPPICKUPDIRNAME", "", False, "", False)
                                SmtpServer.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                            Case "3"
                                SmtpServer.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                            Case Else
                                'Default to the IIS pickup directory
                                SmtpServer.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                        End Select
                    End If

                    ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)

                    ' Credentials are configured only when an auth type is set and authentication
                    ' was not turned off with "0".
                    If ls_Temp <> "" AndAlso lb_Authenticate Then
                        lo_cred = New System.Net.NetworkCredential

                        Select Case UCase(ls_Temp)
                            ' Type 1 leaves default credentials off and assigns no credentials
                            ' object.
                            Case "1" 'LoginID & Password
                                SmtpServer.UseDefaultCredentials = False

                            ' NT login starts from default credentials; when a stored login ID
                            ' exists, assigning Credentials replaces them with that login and the
                            ' decrypted stored password.
                            Case "3" 'NT Login
                                ls_Password = ""
                                ls_Login = ""
                                SmtpServer.UseDefaultCredentials = True

                                ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)
                                If ls_Temp <> "" Then
                                    lo_cred.UserName = ls_Temp
                                End If

                                ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)
                                If ls_Temp <> "" Then
                                    lo_cred.Password = DoDecrypt(ls_Temp)
                                End If
                                If lo_cred.UserName <> "" Then SmtpServer.Credentials = lo_cred
                            ' Any other type assigns the stored login and decrypted password, even
                            ' when both are empty.
                            Case Else 'Network
                                SmtpServer.UseDefaultCredentials = False
                                ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)
                                If ls_Temp <> "" Then
                                    lo_cred.UserName = ls_Temp
                                End If

                                ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)
                                If ls_Temp <> "" Then
                                    lo_cred.Password = DoDecrypt(ls_Temp)
                                End If
                                SmtpServer.Credentials = CType(lo_cred, System.Net.ICredentialsByHost)
                        End Select
                    End If

                End If

                ' Kept in its own Try so a value CType cannot turn into a Boolean leaves EnableSsl
                ' unchanged and sending continues.
                Try
                    ls_Temp = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPUSESSL", "", False, "", False)
                    If ls_Temp <> "" Then
                        SmtpServer.EnableSsl = CType(ls_Temp, Boolean)
                    End If
                Catch ex As Exception

                End Try


                ' MailAddressCollection.Add accepts a comma-separated list, so pToAddress may name
                ' several recipients; an address that cannot be parsed throws to the outer Catch.
                SmtpMail.To.Add(pToAddress)
                If pCCAddress <> "" Then SmtpMail.CC.Add(pCCAddress)
                If pBCCAddress <> "" Then SmtpMail.Bcc.Add(pBCCAddress)
                SmtpMail.From = New System.Net.Mail.MailAddress(pFromAddress)
                SmtpMail.Subject = pSubject
                SmtpMail.IsBodyHtml = False

                SmtpMail.Body = pMessage


                Try
                    ' Only a successful Send registers the client-side confirmation; a Send
                    ' failure returns ex.Message to the caller without any alert.
                    SmtpServer.Send(SmtpMail)
                    Page.ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Info!", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Mail Sent Successfully.',1100); </script>")
                    fp_SendEmail = String.Empty
                Catch ex As Exception
                    fp_SendEmail = ex.Message
                End Try
            End If
        Catch
        End Try

    End Function

#End Region

End Class
