' Sends plain-text mail through System.Net.Mail and takes every SMTP option from stored settings
' read with gf_GetSettings: server, port, delivery method, authentication and SSL.
' SendSMTPTestEmail is the entry point for a settings check. It first calls ValidateSMTPSettings,
' which shows an alert and returns False when the server, sender or login is blank. Only then does
' it build a fixed test message and hand it to SendSMTPEmail. SendSMTPEmail catches exceptions and
' returns a user-facing status string, which the test path shows through Alert.Show. All three
' members depend on the current HttpContext session for the user ID and the "cnGlobal" connection.
Imports System.Web

Public Class clsSMTPEmail

#Region "SMTP Email"
    ' ---------------------------------------------------------
    ' Procedure : SendSMTPEmail
    ' DateTime  : 6/16/2010
    ' Purpose   : Send Email using SMTP Server.
    ' ---------------------------------------------------------
    '
    Protected Friend Shared Function SendSMTPEmail(ByVal pToAddress As String _
                                      , ByVal pCCAddress As String _
                                      , ByVal pBCCAddress As String _
                                      , ByVal pFromAddress As String _
                                      , ByVal pSubject As String _
                                      , ByVal pMessage As String _
                                      , ByVal conn As OleDb.OleDbConnection _
                                       ) As String

        ' The client and message are created before the Try, so the Finally block disposes both on
        ' every exit, including the early return for a missing recipient.
        Dim oSMTPClient As New System.Net.Mail.SmtpClient()
        Dim oEmailMessage As New System.Net.Mail.MailMessage()
        Dim ls_SMTPSettingsDefaultValue As String = ""

        Dim ls_SMTPServerAddress As String = ""
        Dim ls_smtpPortNo As String = ""
        Dim ls_CurrentUserID As String = HttpContext.Current.Session("gs_UserID")
        ' Collects configuration problems found while reading settings, a missing server or a
        ' missing port, and a later problem overwrites an earlier one. The text reaches the caller
        ' only through the generic SmtpException branch or the middle Catch, because a successful
        ' send replaces it.
        Dim ls_ErrorMessage As String = ""
        Dim lb_Authenticate As Boolean

        Try
            If pToAddress = "" Then
                Return "Please specify Outgoing Email Address."
                End If
                ' The server is read on the caller's connection with the upper-cased user ID.
                ' Every other SMTP setting below comes from the session's "cnGlobal" connection
                ' with an empty user.
                ls_SMTPSettingsDefaultValue = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(ls_CurrentUserID), False)

                ' A blank server does not stop the method. Sending is still attempted, and the
                ' client then raises the "host was not specified" SmtpException handled below.
                If (ls_SMTPSettingsDefaultValue.Trim <> "") Then
                    oSMTPClient.Host = ls_SMTPSettingsDefaultValue
                Else
                    ls_ErrorMessage = "Please specify SMTP Server Address."
                End If

                oSMTPClient.UseDefaultCredentials = False

                ' AUTHENTICATION
                ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPUSEAUTHENTICATION", "", False, "", False)
                ' Authentication turned off ("0") sends no credentials; the server, port and
                ' delivery below are still read.
                lb_Authenticate = (ls_SMTPSettingsDefaultValue.Trim <> "0")
                ' Blank and "0" become the string "True", so both still enter the block below. A
                ' stored "False" skips the block, leaving port, delivery method and credentials at
                ' the client's defaults. Text that CBool cannot parse throws to the outer Catch.
                If (ls_SMTPSettingsDefaultValue.Trim = "" Or ls_SMTPSettingsDefaultValue.Trim = "0") Then
                    ls_SMTPSettingsDefaultValue = True
                End If
                If ls_SMTPSettingsDefaultValue <> "" Then
                    If CBool(ls_SMTPSettingsDefaultValue) = True Then
                        ' SMTP SERVER ADDRESS
                        ls_SMTPSettingsDefaultValue = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(ls_CurrentUserID), False)
                        If (ls_SMTPSettingsDefaultValue <> "") Then
                            oSMTPClient.Host = ls_SMTPSettingsDefaultValue
                            ls_SMTPServerAddress = ls_SMTPSettingsDefaultValue
                        End If

                        ' SMTP SERVER PORT
                        ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPPORTNO", "", False, "", False)
                        If (ls_SMTPSettingsDefaultValue <> "") Then
                            ' CInt turns text such as "587" into the port. Non-numeric text throws
                            ' InvalidCastException, and the outer Catch then returns only the
                            ' exception message. A blank value leaves the client's default port
                            ' and records a message.
                            oSMTPClient.Port = CInt(ls_SMTPSettingsDefaultValue)
                            ls_smtpPortNo = ls_SMTPSettingsDefaultValue
                        Else
                            ls_ErrorMessage = "Please specify SMTP Server Port Number."
                        End If

                        ' DELIVERY METHOD
                        ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPDELIVERYMETHOD", "", False, "", False)
                        If (ls_SMTPSettingsDefaultValue <> "") Then
                            ' "1" sends over the network. "2" writes message files into the folder
                            ' named by SMTPPICKUPDIRNAME. "3" and any other value use the IIS
                            ' pickup directory. A blank setting keeps the client's default network
                            ' delivery.
                            Select Case UCase(ls_SMTPSettingsDefaultValue)
                                Case "1"
                                    oSMTPClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
                                Case "2"
                                    oSMTPClient.PickupDirectoryLocation = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPPICKUPDIRNAME", "", False, "", False)
                                    oSMTPClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                                Case "3"
                                    oSMTPClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                                Case Else
                                    oSMTPClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                            End Select
                        End If

                        ' AUTHENTICATION TYPE
                        ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)

                        ' Credentials are configured only when an authentication type is stored
                        ' and lb_Authenticate is True. The NetworkCredential is created once here
                        ' and filled from smtpLoginID and the decrypted smtpPassword in the
                        ' branches that use it.
                        If (ls_SMTPSettingsDefaultValue <> "") AndAlso lb_Authenticate Then
                            Dim loNetworkCredential As New System.Net.NetworkCredential
                            Select Case UCase(ls_SMTPSettingsDefaultValue)
                                ' Type "1" attaches no credential at all.
                                Case "1"
                                    oSMTPClient.UseDefaultCredentials = False
                                Case "3"
                                    Dim ls_UserDomain As String = ""
                                    Dim ls_UserID As String = ""

                                    ' Type "3" starts from the process's default network
                                    ' credentials. Those are replaced by the stored login only
                                    ' when smtpLoginID is non-empty.
                                    oSMTPClient.UseDefaultCredentials = True

                                    ' EMAIL USERID
                                    ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpLoginID", "", False, "", False)
                                    If (ls_SMTPSettingsDefaultValue <> "") Then
                                        loNetworkCredential.UserName = ls_SMTPSettingsDefaultValue
                                    End If


                                    ' PASSWORD
                                    ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpPassword", "", False, "", False)
                                    If (ls_SMTPSettingsDefaultValue <> "") Then
                                        loNetworkCredential.Password = DoDecrypt(ls_SMTPSettingsDefaultValue)
                                    End If
                                    If loNetworkCredential.UserName <> "" Then oSMTPClient.Credentials = loNetworkCredential

                                ' Any other type, "2" included, attaches the stored credential.
                                Case Else
                                    oSMTPClient.UseDefaultCredentials = False

                                    ' EMAIL USERID
                                    ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpLoginID", "", False, "", False)
                                    If (ls_SMTPSettingsDefaultValue <> "") Then
                                        loNetworkCredential.UserName = ls_SMTPSettingsDefaultValue
                                    End If


                                    ' PASSWORD
                                    ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpPassword", "", False, "", False)
                                    If (ls_SMTPSettingsDefaultValue <> "") Then
                                        loNetworkCredential.Password = DoDecrypt(ls_SMTPSettingsDefaultValue)
                                    End If
                                    ' The login and password are attached to the client. An
                                    ' empty stored password leaves Password unset.
                                    oSMTPClient.Credentials = loNetworkCredential
                            End Select
                        End If
                    End If
                End If

                ' SMTP SERVER SSL USE
                ls_SMTPSettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPUSESSL", "", False, "", False)
                ' SSL is read outside the authentication block, so it applies however
                ' authentication was set. CBool accepts "True"/"False" or a number, where "0" is
                ' False and any other number True. Other text throws to the outer Catch.
                If (ls_SMTPSettingsDefaultValue <> "") Then
                    oSMTPClient.EnableSsl = CBool(ls_SMTPSettingsDefaultValue)
                End If

                ' To.Add also accepts a comma-separated list. A malformed address here, or an
                ' empty sender for MailAddress, throws before the inner Try, so the outer Catch
                ' returns just the exception text.
                oEmailMessage.To.Add(pToAddress)
                If (pCCAddress <> "") Then oEmailMessage.CC.Add(pCCAddress)
                If (pBCCAddress <> "") Then oEmailMessage.Bcc.Add(pBCCAddress)
                oEmailMessage.From = New System.Net.Mail.MailAddress(pFromAddress)
                oEmailMessage.Subject = pSubject
                oEmailMessage.IsBodyHtml = False
                oEmailMessage.Body = pMessage
                Try
                    ' 100000 milliseconds is 100 seconds.
                    oSMTPClient.Timeout = 100000
                    Try
                        oSMTPClient.Send(oEmailMessage)
                        ' Success replaces any message collected above, so a missing-port note
                        ' does not appear when the send still works. The send is then logged under
                        ' the session user ID.
                        ls_ErrorMessage = " Testing successful, Settings OK"
                        WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString, "Email", "Email Send To", pToAddress)
                    Catch ex As System.Net.Mail.SmtpException
                        ' The two known failures are matched on the exact exception text, so they
                        ' apply only when the framework reports that wording. Every other
                        ' SmtpException gets the generic text built from the collected
                        ' configuration message and ex.Message. VB treats "\n" as two plain
                        ' characters, so they reach the caller unchanged beside the "<br>" markup.
                        If ex.Message = "Syntax error, command unrecognized. The server response was: Syntax error, command unrecognised." Then
                            ls_ErrorMessage = "Test Connection Failed <br>"
                            ls_ErrorMessage = ls_ErrorMessage & "Check the Credentials in SMTP Settings."
                        ElseIf ex.Message = "The SMTP host was not specified." Then
                            ls_ErrorMessage = "Test Connection Failed <br>"
                            ls_ErrorMessage = ls_ErrorMessage & "Please specify SMTP Server Address."
                        Else
                            ls_ErrorMessage = "Test Connection Failed <br>" & ls_ErrorMessage
                            ls_ErrorMessage = ls_ErrorMessage & "<br>Change the settings and try again."
                            ls_ErrorMessage = ls_ErrorMessage & "\n\nError Message:\n" & ex.Message
                        End If
                    End Try
                    Return ls_ErrorMessage
                Catch ex As Exception
                    ' Failures other than SmtpException return whatever message was collected so
                    ' far, followed by the exception text.
                    Return ls_ErrorMessage & "\n\nError Message:\n" & ex.Message
                End Try

            Catch ex As Exception
                ' Reached by failures before the send, such as an unparseable port, flag or
                ' address. Only the exception message is returned.
                Return ex.Message
            Finally
                ' Runs after the Return value has been computed, on every path.
                oEmailMessage.Dispose()
                oSMTPClient.Dispose()
            End Try
    End Function

    ' ---------------------------------------------------------
    ' Procedure : SendSMTPTestEmail
    ' DateTime  : 6/16/2010
    ' Purpose   : Send a test Email using SMTP Server.
    ' ---------------------------------------------------------
    '
    Protected Friend Shared Sub SendSMTPTestEmail(ByVal RunTest As Boolean)
        Dim ls_SettingsDefaultValue As String
        ' Validation runs even when RunTest is False, so a missing setting still raises its alert
        ' without any mail being sent.
        If ValidateSMTPSettings() = True Then
            If RunTest = True Then
                Dim pMessage As String = ""
                pMessage = "Test email send successfully!" & Environment.NewLine & Environment.NewLine
                pMessage += "This is an test e-mail sent automatically by " & HttpContext.Current.Session("MyProductName") & " while testing the settings for your account." & Environment.NewLine & Environment.NewLine
                ' A session "Mode" of "HOST" selects the first closing line. Any other value, a
                ' missing one included, selects the second.
                If HttpContext.Current.Session("Mode") = "HOST" Then
                    pMessage += "For more please visit http://www.product-online.example"
                Else
                    pMessage += "Check our Promise Package [http://www.vendor.example/Services.asp?pageId=Promise] to ensure you are up and running with " + HttpContext.Current.Session("gs_MyProductName") + " as quickly as possible."
                End If

                ' The test mail goes from the global SMTP_EMAIL_FROM address to the smtpLoginID
                ' value, so the login must itself be a deliverable address. Passing cnGlobal as
                ' the connection makes SendSMTPEmail's server lookup use the same connection as
                ' its other settings.
                ls_SettingsDefaultValue = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTP_EMAIL_FROM", "", False, "", False)
                Dim ls_emailLoginID As String = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpLoginID", "", False, "", False)
                Dim ls_ErrorMessage As String = SendSMTPEmail(ls_emailLoginID, "", "", ls_SettingsDefaultValue, HttpContext.Current.Session("MyProductName") & " Test Message", pMessage, CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection))
                ' Shows the status string from SendSMTPEmail, whether it reports success or
                ' failure.
                Alert.Show(ls_ErrorMessage, "Alert Message", True, "MID", "Information")
            End If
        End If
    End Sub

    Protected Friend Shared Function ValidateSMTPSettings() As Boolean
        Dim ls_SMTPFromAddress As String
        Dim ls_SMTPUserName As String
        Dim ls_SMTPServerAddress As String
        Dim ls_ErrorMessage As String
        ' Option Strict is off, so the string converts implicitly to Boolean. The default "0"
        ' gives False and selects the global settings, while "1" or "True" selects the user's own.
        ' Other text throws InvalidCastException, which nothing here catches.
        Dim lb_UseUserSMTPAddress As Boolean = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "0", False, "", False)
        If lb_UseUserSMTPAddress = True Then
            Dim lb_Check As Boolean = False
            ' The per-user branch reads the EMAIL_ADDRESS, EMAIL_USERNAME and
            ' EMAIL_SMTPSERVERADDRESS keys for the upper-cased session user. SendSMTPEmail reads
            ' none of these keys.
            ls_SMTPFromAddress = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "EMAIL_ADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
            ls_SMTPUserName = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "EMAIL_USERNAME", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
            ls_SMTPServerAddress = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)

            ls_ErrorMessage = "Please configure SMTP Server information under User Preferences."
            ' Only the server is trimmed, so a sender or user name made of spaces passes. The
            ' non-short-circuit Or evaluates all three tests.
            If (ls_SMTPServerAddress.Trim = "") Or (ls_SMTPFromAddress = "") Or (ls_SMTPUserName = "") Then
                Alert.Show(ls_ErrorMessage, "", False, "", "SMTP Information")
                lb_Check = False
            Else
                lb_Check = True
            End If
            Return lb_Check
        Else
            ValidateSMTPSettings = False
            ls_SMTPFromAddress = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTP_EMAIL_FROM", "", False, "", False)
            ls_SMTPUserName = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "smtpLoginID", "", False, "", False)
            ' The global branch reads SMTPOUTGOINGMAILSERVER with an empty user, whereas
            ' SendSMTPEmail reads it with the session user ID.
            ls_SMTPServerAddress = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
            ls_ErrorMessage = "Please configure SMTP Server information under Global Settings."
            ' Returns True only when server, sender and login are all present. Otherwise an alert
            ' points the user to Global Settings.
            If (ls_SMTPServerAddress.Trim = "") Or (ls_SMTPFromAddress = "") Or (ls_SMTPUserName = "") Then
                Alert.Show(ls_ErrorMessage, "", False, "", "SMTP Information")
                Return False
            Else
                Return True
            End If
        End If


    End Function
#End Region
End Class
