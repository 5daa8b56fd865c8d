' Builds and delivers workflow notifications from the signed-in user to a list of employee IDs.
' These cover submit, approve and reject of time, expenses, invoices, vendor bills, purchase
' orders, time off, budgets and estimates, plus task assignment and project due dates. The single
' function reads the sender's address and delivery mode from settings and picks a subject and body
' by notification type. It then walks the recipient list, checks each recipient's opt-in setting,
' and sends an email through gf_SendEmail, an in-app message through gf_SendMessage, or both.
' Session values such as gs_UserID, cnGlobal, gs_MyProductName and gs_DataProvider must be set
' before it is called.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.Page
Imports System.Drawing
Imports System.Linq
Imports BQTimeLock2017Library
Imports System.Web.UI.WebControls
Imports System.Globalization.CultureInfo

Partial Public Module mdlGProc

#Region "Log file Insert functions"

#Region "Send Notification"
    Public Function gf_SendNotification(ByVal pPage As System.Web.UI.Page, ByVal pSubmitToList() As String, ByVal pFromID As String, ByVal pType As String, ByVal conn As OleDbConnection, Optional ByVal pPurpose As String = "Submit", Optional ByRef ptxtMemo As System.Web.UI.WebControls.TextBox = Nothing) As Boolean
        Dim intLoop, intCount As Integer
        Dim strMessage As String = ""
        Dim strEmailAddress As String = ""
        Dim strEmailAddresses As String = ""
        Dim strSMTP_EMAIL, strCCAddress, strEmailInvoiceID, strEmailType As String
        Dim strEmailBody, strEmailSubject, strDestinationID, strSubject As String
        Dim blnSubmitToServer As Boolean
        Dim strSQL, strSQL1 As String

        intCount = 0
        strSQL = ""
        strSQL1 = ""
        strEmailInvoiceID = ""
        strCCAddress = ""
        strEmailType = ""
        strEmailBody = ""
        strEmailSubject = ""
        strSQL1 = ""
        strDestinationID = ""

        blnSubmitToServer = False
        strMessage = ""

        Dim dtRptRows As DataTable
        Dim n As Integer

        ' The sender named in every subject and body is the session user; pFromID is used only
        ' when the session value is empty or missing.
        strDestinationID = HttpContext.Current.Session.Item("gs_UserID")

        blnSubmitToServer = False
        If strDestinationID = "" Then
            strDestinationID = pFromID
        End If
        ' The sender's own address is read on the session's global connection rather than on conn,
        ' and is keyed by the session user even when pFromID was substituted above.
        strSQL1 = "SELECT EmpEmail FROM Employee WHERE EmployeeID ='" & Replace(CStr(HttpContext.Current.Session.Item("gs_UserID")), "'", "''") & "';"
        strMessage = gf_ExecuteQueryScalar(strSQL1, HttpContext.Current.Session.Item("cnGlobal"))
        If strMessage <> "" Then
            strCCAddress = strMessage
        End If

        ' When found, the sender's address is passed later as the fourth argument of gf_SendEmail;
        ' otherwise the configured SMTP From address takes its place.
        If strCCAddress <> "" Then
            strEmailAddress = strCCAddress
            strEmailAddresses = strCCAddress
        End If

        Dim strEmailSendMode As String = String.Empty
        ' strCCAddress is reused to hold the SMTP_EMAIL_FROM setting, and strSMTP_EMAIL keeps a
        ' copy because strCCAddress is overwritten for each recipient in the loop.
        strCCAddress = gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection), "SMTP_EMAIL_FROM", "", False, "", False)
        strSMTP_EMAIL = strCCAddress

        ' The key is built from the upper-cased user ID, e.g. user jdoe reads
        ' JDOE_SEND_BQMESSAGES_FOR_NOTIFICATIONS. The value 1 means email only, 2 means message
        ' only, and 3 or anything else, including the default 0, means both.
        strEmailSendMode = (gf_GetSettings(CType(HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection), HttpContext.Current.Session.Item("gs_UserID").ToString.ToUpper & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "", False))
        If strEmailSendMode = "1" Then
            strEmailSendMode = "Email"
        ElseIf strEmailSendMode = "2" Then
            strEmailSendMode = "Message"
        ElseIf strEmailSendMode = "3" Then
            strEmailSendMode = "Both"
        Else
            strEmailSendMode = "Both"
        End If
        ' Only email-only mode is stopped by a missing From address, because in-app messages do
        ' not use it; returning here sends nothing to any recipient.
        If strEmailSendMode.ToUpper = "EMAIL" Then
            If strCCAddress.Trim = "" Then
                pPage.ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Warning!", "<script language=Javascript> BRINOMEXShowModalAlert('Email','Please specify an Outgoing Email Address in Mail Settings.'); </script>")
                Return False
            End If
        Else
            If strCCAddress.Trim = "" Then
                blnSubmitToServer = True
            End If
        End If

        ' strEmailType becomes the email subject and strEmailBody the body. A pType that matches
        ' no case leaves both empty, yet the loop below still runs for it.
        Select Case pType.ToUpper
            Case "SUBMIT TIME"
                strEmailType = strDestinationID & " has submitted time."
                strEmailBody = strDestinationID & " has submitted time for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "SUBMIT EXPENSE"
                strEmailType = strDestinationID & " has submitted expense."
                strEmailBody = strDestinationID & " has submitted expense for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT TIME"
                strEmailType = strDestinationID & " has rejected your time."
                strEmailBody = strDestinationID & " has rejected your time - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE TIME"
                strEmailType = strDestinationID & " has approved your time."
                strEmailBody = strDestinationID & " has approved your time - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT EXPENSE"
                strEmailType = strDestinationID & " has rejected your expense."
                strEmailBody = strDestinationID & " has rejected your expense - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE EXPENSE"
                strEmailType = strDestinationID & " has approved your expense."
                strEmailBody = strDestinationID & " has approved your expense - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "SUBMIT INVOICE"
                strEmailType = strDestinationID & " has submitted invoice(s)"
                strEmailBody = strDestinationID & " has submitted invoice(s) for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE INVOICE"
                strEmailType = strDestinationID & " has approved your invoice(s)."
                strEmailBody = strDestinationID & " has approved your invoice(s) - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT INVOICE"
                strEmailType = strDestinationID & " has rejected your invoice(s)."
                strEmailBody = strDestinationID & " has rejected your invoice(s) - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"

            Case "SUBMIT VB"
                strEmailType = strDestinationID & " has submitted vendor bill(s)"
                strEmailBody = strDestinationID & " has submitted vendor bill(s) for your approval - Web Suite Notification"
            Case "REJECT VB"
                strEmailType = strDestinationID & " has rejected your vendor bill(s)."
                strEmailBody = strDestinationID & " has rejected your vendor bill(s) - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"

            Case "SUBMIT PO"
                strEmailType = strDestinationID & " has submitted purchase order(s)"
                strEmailBody = strDestinationID & " has submitted purchase order(s) for your approval -" & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"

            Case "SUBMIT PTO"
                strEmailType = strDestinationID & " has requested Personal Time Off"
                strEmailBody = strDestinationID & " has requested Personal Time Off for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE PTO"
                strEmailType = strDestinationID & " has approved your Personal Time Off request"
                strEmailBody = strDestinationID & " has approved your Personal Time Off request - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT PTO"
                strEmailType = strDestinationID & " has rejected your Personal Time Off request"
                strEmailBody = strDestinationID & " has rejected your Personal Time Off request - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "TODO ASSIGNED"
                strEmailType = strDestinationID & " has assigned a new task to you"
                ' pPurpose is inserted as the task wording, e.g. pPurpose "a new" gives "... has
                ' assigned a new task to you".
                strEmailBody = strDestinationID & " has assigned " & pPurpose & " task to you - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"

            Case "PROJECT DUE DATE"
                ' The subject uses the session's custom project label. The body starts empty
                ' because the PROJECT DUE DATE branch in the loop builds it from the user's due
                ' projects.
                strEmailType = HttpContext.Current.Session.Item("gs_Project_CusLabels_0") & " Due Date - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
                strEmailBody = ""
                '---FOR BUDGET
            Case "SUBMIT BUDGET"
                strEmailType = strDestinationID & " has submitted budget."
                strEmailBody = strDestinationID & " has submitted budget for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT BUDGET"
                strEmailType = strDestinationID & " has rejected your budget."
                strEmailBody = strDestinationID & " has rejected your budget - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE BUDGET"
                strEmailType = strDestinationID & " has approved your budget."
                strEmailBody = strDestinationID & " has approved your budget - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"

                '---For Estimate
            Case "SUBMIT ESTIMATE"
                strEmailType = strDestinationID & " has submitted estimate."
                strEmailBody = strDestinationID & " has submitted estimate for your approval - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "REJECT ESTIMATE"
                strEmailType = strDestinationID & " has rejected your estimate."
                strEmailBody = strDestinationID & " has rejected your estimate - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
            Case "APPROVE ESTIMATE"
                strEmailType = strDestinationID & " has approved your estimate."
                strEmailBody = strDestinationID & " has approved your estimate - " & HttpContext.Current.Session.Item("gs_MyProductName") & " Notification"
        End Select

        strEmailSubject = ""

        strMessage = ""


        ' Empty entries in the list are skipped, and each remaining recipient must pass an opt-in
        ' check for the notification type before anything is sent.
        If pSubmitToList.Length > 0 Then
            For intLoop = 0 To pSubmitToList.Length - 1
                If pSubmitToList(intLoop) <> "" Then

                    ' Each case reads a setting named "<recipientID>_NOTIFY_..." and jumps to
                    ' NextRecord when it is empty or "0", so that recipient gets neither email nor
                    ' message. REJECT VB and unmatched types have no case here and are never
                    ' filtered.
                    Select Case pType.ToUpper
                        Case "APPROVE TIME", "APPROVE EXPENSE"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_TNEAPPREJ_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "REJECT TIME", "REJECT EXPENSE"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_TNEREJ_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT TIME", "SUBMIT EXPENSE"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT INVOICE"
                            ' Unlike most checks, this one passes "-1" rather than an empty string
                            ' as the third argument to gf_GetSettings.
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_INV_VIA_EMAIL", "-1", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "APPROVE INVOICE", "REJECT INVOICE"
                            ' This check also passes the recipient ID as the fifth argument to
                            ' gf_GetSettings.
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_INV_APPREJ", "0", False, pSubmitToList(intLoop), False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT PO"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_PO_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT VB"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_VB_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                            '---For PTO
                        Case "SUBMIT PTO"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_PTO_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "APPROVE PTO", "REJECT PTO"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_PTOAPPREJ_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord

                        Case "TODO ASSIGNED"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_TODO_VIA_EMAIL", "", True, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord

                            '---For Budget
                        Case "REJECT BUDGET", "APPROVE BUDGET"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_BUDGET_APPREJ", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord

                            '---For Estimate
                        Case "REJECT ESTIMATE", "APPROVE ESTIMATE"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_ESTIMATE_APPREJ", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT BUDGET"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_BUDGET_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                        Case "SUBMIT ESTIMATE"
                            strMessage = gf_GetSettings(conn, pSubmitToList(intLoop) & "_NOTIFY_ESTIMATE_VIA_EMAIL", "", False, "", False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord

                        Case "PROJECT DUE DATE"
                            ' The due-date switch and the day count are read for the session user,
                            ' not the recipient, so every recipient on the list receives the same
                            ' project list.
                            strMessage = gf_GetSettings(conn, "NOTIFY_PROJECT_DUE_DATE", "0", True, HttpContext.Current.Session.Item("gs_UserID") & "".ToUpper, False)
                            If strMessage = "" Or strMessage = "0" Then GoTo NextRecord
                            strMessage = gf_GetSettings(conn, "NOTIFY_PROJECT_DUE_DATE_DAYS", "7", True, HttpContext.Current.Session.Item("gs_UserID") & "".ToUpper, False)
                            ' The cutoff is today plus the configured days, e.g. "7" gives the
                            ' short date a week ahead. The string is converted implicitly to a
                            ' Double for AddDays, so a non-numeric setting throws here.
                            strSubject = Format(Now.AddDays(strMessage), "Short Date")
                            strSQL = "SELECT ProjectID, DueDate "
                            strSQL += " FROM Project "
                            ' Non-supervisors, when security is on and project security setting 14
                            ' is 0, only see projects linked to them in EmployeeControl with
                            ' ControlType 1.
                            If ((UCase(HttpContext.Current.Session.Item("gs_UserID") & "") <> "SUPERVISOR") AndAlso (HttpContext.Current.Session.Item("gb_SecurityOn") = True And gf_GetSingleSecuritySetting(SecurityModuleID.Project, 14) = 0)) Then
                                strSQL += " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & Replace(CStr(HttpContext.Current.Session.Item("gs_UserID")), "'", "''") & "') EC "
                                strSQL += " ON Project.ProjectID = EC.ControlID "
                            End If
                            ' The cutoff literal follows the provider: SQL takes a quoted ISO
                            ' date, and any other provider takes a #-delimited US date.
                            Select Case HttpContext.Current.Session.Item("gs_DataProvider").ToUpper
                                Case "SQL"
                                    strSQL = strSQL & " WHERE (DueDate<='" & gf_ConvertDateToISOFormat(strSubject) & "' AND ProjectStatus <> 'Canceled' AND ProjectStatus <> 'Inactive' AND ProjectStatus <> 'Completed')"
                                Case Else
                                    strSQL = strSQL & " WHERE (DueDate<=#" & MakeUSDATE(strSubject, False) & "# AND ProjectStatus <> 'Canceled' AND ProjectStatus <> 'Inactive' AND ProjectStatus <> 'Completed')"
                            End Select
                            ' Only projects owned by the session user are listed. There is no
                            ' lower bound on DueDate, so already overdue open projects appear
                            ' alongside upcoming ones.
                            strSQL += " AND Project.EmployeeID = '" & Replace(CStr(HttpContext.Current.Session.Item("gs_UserID")), "'", "''") & "'"
                            strSQL += " ;"
                            dtRptRows = gf_GetDataTable2(conn, strSQL, True)
                            ' strSQL is cleared and reused as the accumulator for the project
                            ' lines of the body.
                            strSQL = ""
                            If dtRptRows.Rows.Count > 0 Then
                                For n = 0 To dtRptRows.Rows.Count - 1
                                    ' Each row adds a line "ProjectID | due date", keeping the
                                    ' date part and dropping any time of day.
                                    strSQL = strSQL + dtRptRows.Rows(n).Item(0) + " | " + CDate(dtRptRows.Rows(n).Item(1)).Date + vbCrLf
                                Next
                            End If
                            ' The header repeats the day count, e.g. "...due date falls within 7
                            ' day(s)." It is followed by a column title line and the accumulated
                            ' project lines.
                            strEmailBody = "For following " & HttpContext.Current.Session.Item("gs_Project_CusLabels_0") & "(s) due date falls within " & strMessage & " day(s)." & vbCrLf & vbCrLf
                            strEmailBody += HttpContext.Current.Session.Item("gs_Project_CusLabels_0") & " | " & "Due Date" & vbCrLf & strSQL
                    End Select

                    ' The recipient's address is read on conn, with apostrophes in the ID doubled
                    ' for the SQL literal.
                    strSQL = "SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & pSubmitToList(intLoop).Replace("'", "''") & "';"
                    strEmailAddress = gf_ExecuteQueryScalar(strSQL, conn)

                    strCCAddress = ""
                    ' strBaseBody keeps the body without the memo, so each recipient's memo suffix
                    ' is built fresh instead of piling up across iterations; it is restored for
                    ' the message copy and again at the end of the iteration.
                    Dim strBaseBody As String = strEmailBody

                    If strEmailAddress <> "" Then
                        ' Email goes out only when the recipient has an address on file. The
                        ' in-app message below does not depend on the address and is still sent in
                        ' Both or Message mode.
                        If strEmailSendMode.ToUpper = "BOTH" Or strEmailSendMode.ToUpper = "EMAIL" Then
                            If ptxtMemo IsNot Nothing Then
                                strEmailBody += "<br/><br/>" & vbCrLf & "--------------------------------------<br/><br/>"
                                strEmailBody += ptxtMemo.Text.Trim
                            End If
                            ' The sender's own address is preferred as the fourth argument; the
                            ' SMTP From setting is used only when the sender has none on file.
                            If strEmailAddresses <> "" Then
                                strCCAddress = gf_SendEmail(strEmailAddress, "", "", strEmailAddresses, strEmailType, strEmailBody)
                            Else
                                strCCAddress = gf_SendEmail(strEmailAddress, "", "", strSMTP_EMAIL, strEmailType, strEmailBody)
                            End If
                        End If
                    End If

                    If strEmailSendMode.ToUpper = "BOTH" Or strEmailSendMode.ToUpper = "MESSAGE" Then
                        strEmailBody = strBaseBody
                        If ptxtMemo IsNot Nothing Then
                            ' The message copy separates the memo with plain line breaks instead
                            ' of the <br/> tags used in the email copy.
                            strEmailBody += vbCrLf & vbCrLf & "--------------------------------------" & vbCrLf & vbCrLf
                            strEmailBody += ptxtMemo.Text.Trim
                        End If
                        ' Any <br/> tags still in the text, such as ones typed into the memo, are
                        ' removed from the message copy.
                        strEmailBody = strEmailBody.Replace("<br/>", "")
                        ' The in-app message is addressed to the recipient ID and sent from the
                        ' session user.
                        gf_SendMessage(strEmailBody, pSubmitToList(intLoop), HttpContext.Current.Session.Item("gs_UserID")) ' send message
                    End If
                    strEmailBody = strBaseBody

                End If
' The label sits just before Next, so each GoTo moves straight on to the next recipient.
NextRecord:
            Next
        End If

        ' Reached after every recipient is processed; failures of individual email or message
        ' sends do not change this result.
        Return True

    End Function
#End Region

#End Region

End Module
