' Implements the SMTP test on the user preference page: a button handler reads the user's saved
' sender and user name, builds a plain-text test message and passes it to fp_SendEmail. That
' function configures a Net.Mail.SmtpClient from per-user settings read through gf_GetSettings on
' the session connection, sends the message and returns a status string. The handler shows that
' string in an alert. Failures come back as text rather than as exceptions.
#Region "Imports..."
Imports BQTimeLock2017Netx64
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Security.Cryptography
Imports BQTimeLock2017Netx64.mdlOperation
#End Region

Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Both settings are read for the upper-cased session user ID; an empty sender address or user
    ''' name stops here with an alert, before anything is sent.
    ''' </summary>
    Protected Sub cmdTestSMTP_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdTestSMTP.Click
        Dim pFromAddress As String
        Dim pUserName As String
        Dim pMessage As String
        Dim pError As String
        pFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ADDRESS", "", True, UCase(Session("gs_UserID")), True)
        pUserName = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USERNAME", "", True, UCase(Session("gs_UserID")), True)
        If pFromAddress = "" Then
            Alert.Show("Please specify Email From Address.", "", False, "", Page.Title)
            Exit Sub
        End If

        If pUserName = "" Then
            Alert.Show("Please specify User Name.", "", False, "", Page.Title)
            Exit Sub
        End If

        pMessage = ""
        pMessage = "Test email send successfully!" & Environment.NewLine & Environment.NewLine
        pMessage += ("This is an test e-mail sent automatically by " & Session("MyProductName") & " while testing the settings for your account." & Environment.NewLine & Environment.NewLine)
        ' The closing line depends on the session "Mode": "HOST" gets one footer and every other
        ' value gets the other.
        If Session("Mode") = "HOST" Then
            pMessage += "For more please visit http://www.hosted-service.example"
        Else
            pMessage += ("Check our Promise Package [" + "http://www.vendor.example/Services.asp?pageId=Promise" + "] to ensure you are up and running with " + Session("gs_MyProductName") + " as quickly as possible.")
        End If

        ' The configured e-mail user name is passed as the recipient, so the test message goes to
        ' that account; no CC or BCC is used.
        pError = fp_SendEmail(pUserName, "", "", pFromAddress, Session("MyProductName") & " Test Message", pMessage, Session("cnGlobal"))
        Alert.Show(pError, "Alert Message", True, "MID", "Information")
    End Sub

    ''' <summary>
    ''' Returns a status string for every outcome: a validation message, a success line, a formatted
    ''' failure text or a bare exception message. Settings are read one by one from the session's
    ''' "cnGlobal" connection for the current user.
    ''' </summary>
    Friend Function fp_SendEmail(ByVal pToAddress As String, ByVal pCCAddress As String, ByVal pBCCAddress As String, _
    ByVal pFromAddress As String, ByVal pSubject As String, ByVal pMessage As String, ByVal conn As OleDbConnection) As String

        Dim smtp As New Net.Mail.SmtpClient
        Dim msg As New Net.Mail.MailMessage
        Dim pAccountSettings As String
        Dim pSettingValue As String
        Dim pPort As String
        Dim pError As String
        Dim pCredential As System.Net.NetworkCredential
        Dim psmtpAuthPassword As String
        Dim psmtpUserName As String
        Dim pAuthenticate As Boolean

        pSettingValue = ""
        pAccountSettings = ""
        pPort = ""
        pError = ""
        Try
            ' With no recipient, nothing else is read and the Finally block still disposes the
            ' message and client.
            If pToAddress = "" Then
                fp_SendEmail = "Please specify Outgoing Email Address."
                Exit Function
            End If

            pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(Session("gs_UserID")), True)

            If pSettingValue.Trim() <> "" Then
                smtp.Host = pSettingValue
            Else
                ' This text is not returned by itself; it only appears inside the failure text
                ' built at 184 or 191 if sending later fails.
                pError = "Please specify SMTP Server Address."
            End If
            smtp.UseDefaultCredentials = False
            pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATE", "1", True, UCase(Session("gs_UserID")), True)
            ' Authentication turned off ("0") sends no credentials; the server, port and delivery
            ' below are still read.
            pAuthenticate = (pSettingValue.Trim() <> "0")
            ' Worked case: a saved "0" or blank becomes "True", so the comparison at 87 is true; a
            ' saved "1" also compares as True through VB's numeric-to-Boolean conversion. Either
            ' way the block below runs.
            If pSettingValue.Trim() = "" Or pSettingValue.Trim() = "0" Then
                pSettingValue = True
            End If
            If pSettingValue <> "" Then
                If pSettingValue = True Then
                    pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(Session("gs_UserID")), True)
                    If pSettingValue <> "" Then
                        smtp.Host = pSettingValue
                        pAccountSettings = pSettingValue
                    End If

                    pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PORT", "25", True, UCase(Session("gs_UserID")), True)
                    If pSettingValue <> "" Then
                        ' The string is implicitly converted to Integer; a non-numeric port throws
                        ' and the outer Catch returns only the exception message.
                        smtp.Port = pSettingValue
                        pPort = pSettingValue
                    Else
                        pError = "Please specify SMTP Server Port Number."
                    End If
                    pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DELIVERY", "", True, UCase(Session("gs_UserID")), True)
                    If Not pSettingValue = "" Then
                        ' Matching is case-insensitive; an unrecognised value falls back to IIS
                        ' pickup, and an empty value leaves the client's default delivery method.
                        Select Case UCase(pSettingValue)
                            Case "NETWORK"
                                smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
                            Case "SPECIFIED PICKUP DIRECTORY"
                                ' The pickup folder is read only for this mode.
                                smtp.PickupDirectoryLocation = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DIRNAME", "", True, UCase(Session("gs_UserID")), True)
                                smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                            Case "PICK FROM IIS"
                                smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                            Case Else
                                smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                        End Select
                    End If

                    ' With no saved authentication type, or authentication off, the client's
                    ' credentials are left unset.
                    pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATION", "", True, UCase(Session("gs_UserID")), True)
                    If pSettingValue <> "" AndAlso pAuthenticate Then
                        pCredential = New System.Net.NetworkCredential
                        Select Case UCase(pSettingValue)
                            Case "ANONYMOUS"
                                smtp.UseDefaultCredentials = False
                            Case "NTLM"
                                psmtpAuthPassword = ""
                                psmtpUserName = ""
                                ' Turning on default credentials gives the process identity; the
                                ' explicit credential assigned at 136 replaces it only when a user
                                ' name is saved.
                                smtp.UseDefaultCredentials = True
                                pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USERNAME", "", True, UCase(Session("gs_UserID")), True)
                                If pSettingValue <> "" Then
                                    pCredential.UserName = pSettingValue
                                End If
                                pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PASSWORD", "", True, UCase(Session("gs_UserID")), True)
                                If pSettingValue <> "" Then
                                    ' Stored passwords are passed through DoDecrypt before use.
                                    pCredential.Password = DoDecrypt(pSettingValue)
                                End If
                                If pCredential.UserName <> "" Then smtp.Credentials = pCredential
                            Case Else
                                ' For any other authentication type, the credential is always
                                ' assigned, even when the user name or password is empty.
                                smtp.UseDefaultCredentials = False
                                pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USERNAME", "", True, UCase(Session("gs_UserID")), True)
                                If pSettingValue <> "" Then
                                    pCredential.UserName = pSettingValue
                                End If
                                pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PASSWORD", "", True, UCase(Session("gs_UserID")), True)
                                If pSettingValue <> "" Then
                                    pCredential.Password = DoDecrypt(pSettingValue)
                                End If
                                smtp.Credentials = pCredential
                        End Select
                    End If
                End If
            End If
            pSettingValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USESSL", "1", True, UCase(Session("gs_UserID")), True)
            If pSettingValue <> "" Then
                ' "1" converts to True and "0" to False under VB's string-to-Boolean rules; a
                ' value that is neither numeric nor "True"/"False" throws and is returned as the
                ' exception message.
                smtp.EnableSsl = CType(pSettingValue, Boolean)
            End If
            ' An address the MailAddress parser rejects throws here, outside the inner Try, so the
            ' caller gets just the exception message.
            msg.To.Add(pToAddress)
            If Not pCCAddress = "" Then
                msg.CC.Add(pCCAddress)
            End If
            If Not pBCCAddress = "" Then
                msg.Bcc.Add(pBCCAddress)
            End If
            msg.From = New Net.Mail.MailAddress(pFromAddress)
            msg.Subject = pSubject

            msg.IsBodyHtml = False

            msg.Body = pMessage
            Try
                ' The timeout is in milliseconds, so a send may block for up to 100 seconds.
                smtp.Timeout = 100000
                Try
                    smtp.Send(msg)
                    pError = " Testing successful, Settings OK"
                    ' The event log entry is written only after a successful send.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Email", "Email Send To", pToAddress)

                Catch Ex As Net.Mail.SmtpException
                    ' These branches compare the exact exception text, so any other wording from
                    ' the server or framework falls through to the generic branch.
                    If Ex.Message = "Syntax error, command unrecognized. The server response was: Syntax error, command unrecognised." Then
                        pError = "Test Connection Failed <br>"
                        pError = pError & "Check the Credentials in SMTP Settings."
                    ElseIf Ex.Message = "The SMTP host was not specified." Then
                        pError = "Test Connection Failed <br>"
                        pError = pError & "Please specify SMTP Server Address."
                    Else
                        pError = "Test Connection Failed <br>" & pError
                        pError &= "<br>Change the settings and try again."
                        ' VB does not treat "\n" as an escape, so these characters reach the alert
                        ' text as written.
                        pError = pError & "\n\nError Message:\n" & Ex.Message
                    End If
                End Try
                fp_SendEmail = pError
            Catch Ex As Exception
                ' Catches any non-SMTP failure from the send block; pError still holds any
                ' missing-server or missing-port text from above.
                fp_SendEmail = "Test Connection Failed <br>" & pError & "\n\nError Message:\n" & Ex.Message
                Exit Function
            End Try
        Catch Ex As Exception
            fp_SendEmail = Ex.Message
        Finally
            ' Finally also runs after the Exit Function statements, so both objects are disposed
            ' on every path.
            msg.Dispose()
            smtp.Dispose()
        End Try
    End Function
End Class
