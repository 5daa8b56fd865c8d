' Gathers helper routines that run against the session's "cnGlobal" connection. Three routines
' count the tasks, linked files or notification members tied to a record through scalar SQL
' queries. Two others send email with an SmtpClient built from stored settings: gf_SendEmail reads
' the global settings, and hands the whole send to gf_SendEmailUsingUserSetting when the override
' setting is on. gf_AutoIncrement produces the next draft number or the next number inside a
' brace-marked identifier, and gf_CleanNumber writes a Double with a dot as the decimal separator.
' State is shared through the session items "cnGlobal", "gs_UserID", "currencyDecimalSeparator"
' and a per-session reply-to flag, and the email routines report problems as returned message text
' rather than as exceptions.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web


Partial Public Module mdlGProc


    ''' <summary>
    ''' Returns display text for the task count and writes the count to the ByRef pCount. A blank ID
    ''' skips the query and leaves pCount untouched. Any exception, including a Nothing ID failing
    ''' on Trim, is logged and returns an empty string.
    ''' </summary>
    Public Function gf_GetTodoListsCount(ByVal pEntryType As Integer, ByVal pLinkRecordID As String, Optional ByRef pCount As Integer = 0) As String
        Dim strSQLQuery As String = String.Empty
        Dim pReturnInfo As String = String.Empty
        Dim strCount As String
        Dim strCondition As String = ""
        Try

            If pLinkRecordID.Trim <> "" Then
                ' Doubling single quotes keeps the ID inside the SQL string literal, so O'Brien
                ' becomes O''Brien. The entry type is inserted as a bare number.
                strCondition = "SELECT COUNT(ToDoID) FROM ToDoTable WHERE EntryType=" & pEntryType & " AND LinkedRecordID='" & pLinkRecordID.Replace("'", "''") & "';"
                strCount = gf_ExecuteQueryScalar(strCondition, HttpContext.Current.Session("cnGlobal"))
                ' An empty scalar result is read as zero, so CInt below does not throw when no
                ' value comes back.
                If String.IsNullOrEmpty(strCount) Then strCount = "0"
                pCount = CInt(strCount)
                If pCount > 0 Then
                    pReturnInfo = " [ " & strCount & " ] Tasks  to this record."
                Else
                    pReturnInfo = "No Tasks  to this record."
                End If
            ElseIf pLinkRecordID.Trim = "" Then
                pReturnInfo = "No Tasks linked to this record."
            End If

            Return pReturnInfo

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Function    : gf_GetLinkFilesCount
    ''' </summary>
    Public Function gf_GetLinkFilesCount(ByVal pEntryType As Integer, ByVal pLinkRecordID As String, Optional ByRef pCount As Integer = 0) As String
        ' The default text is returned for a blank ID, a zero count or a failed query. pCount is
        ' written only when the count is above zero; otherwise the caller's value, or the optional
        ' 0, stays as it was.
        Dim pReturnInfo As String = "No file attached to this record."
        Dim strsql As String
        Try
            If pLinkRecordID.Trim <> "" Then
                strsql = ""
                ' The text returned by gf_GetFileLinkedRecordIDFormat goes into the SQL unchanged,
                ' so it has to carry whatever quoting the LinkedRecordID column needs.
                strsql = "SELECT COUNT(*) FROM LinkedFiles WHERE EntryType=" & pEntryType &
                " AND LinkedRecordID = " & gf_GetFileLinkedRecordIDFormat(pEntryType, pLinkRecordID) & ""
                ' A result that CInt cannot convert throws, is logged in the Catch, and leaves the
                ' default text.
                Dim dblCount As Integer = CInt(gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session.Item("cnGlobal"), "Double"))
                If dblCount > 0 Then
                    pCount = dblCount
                    pReturnInfo = " [ " & dblCount & " ] file(s) attached to this record."
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

        Return pReturnInfo
    End Function


    ''' <summary>
    ''' Returns -1 when no ID is given, which keeps "no record" apart from "zero members". In VB a
    ''' Nothing string equals "", so Nothing also gives -1. There is no Try, so query errors reach
    ''' the caller.
    ''' </summary>
    Public Function gf_GetNotificationsCount(ByVal pLinkedRecordID As String, _
            ByVal pNotificationType As NotificationType, Optional ByVal pCallingform As String = "") As Integer
        Dim pCount As Integer = -1
        If pLinkedRecordID <> "" Then
            Dim strNotifyMemberSQL As String = ""
            ' Only an ID shaped like "{guid {0A1B-22}}" (optional spaces, case-insensitive regex)
            ' goes into the SQL unquoted. Anything else is wrapped as a string literal with its
            ' quotes doubled. Because Contains("guid") is case-sensitive, "{GUID {...}}" is
            ' quoted.
            If pLinkedRecordID.Contains("guid") = False OrElse _
                Not Regex.IsMatch(pLinkedRecordID.Trim(), "^\{\s*guid\s*\{[0-9A-Fa-f-]+\}\s*\}$", RegexOptions.IgnoreCase) Then
                pLinkedRecordID = "'" & pLinkedRecordID.Replace("'", "''") & "'"
            Else
                pLinkedRecordID = pLinkedRecordID.Trim()
            End If

            strNotifyMemberSQL = "SELECT COUNT(*) FROM NotificationMembers " & _
                            "WHERE (EntryType = " & CInt(pNotificationType) & ") AND (LinkedRecordID = " & pLinkedRecordID & ");"
            ' The scalar result is converted implicitly to Integer for the return value.
            pCount = gf_ExecuteQueryScalar(strNotifyMemberSQL, HttpContext.Current.Session.Item("cnGlobal"), "Double")
        End If
        Return pCount
    End Function


    ''' <summary>
    ''' Sends one message to pToAddress and returns status text, "Mail Sent Successfully." or a
    ''' "Mail Sent Failed" message. Callers have to inspect the text. The body is sent as HTML. When
    ''' the server refuses the sender, the send is repeated from the SMTP_EMAIL_FROM address, and
    ''' later sends in the same session use that address straight away.
    ''' </summary>
    Function gf_SendEmail(ByVal pToAddress As String, ByVal pCCAddress As String, _
    ByVal pBCCAddress As String, ByVal pFromAddress As String, _
    ByVal pSubject As String, ByVal pMessage As String) As String

        Dim SMTPObject As New SmtpClient()
        Dim MailObject As New MailMessage()
        Dim cnGlobal As OleDbConnection = CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
        Dim strVal As String = ""
        Dim strError As String, strMsg As String = ""
        Dim strSMTPServerAddress As String = "", strSMTPServerPort As String = "", strSMTPSendingMethod As String
        Dim strSMTPUserName, strSMTPPassword, strSMTPPickupDirName As String
        Dim strSMTPAuthType As String, strSMTPPrevUserName As String
        Dim blnSetting As Boolean, blnAuthenticate As Boolean
        Dim strSenderUserId As String = CStr(HttpContext.Current.Session("gs_UserID"))

        ' The override is checked before any address validation, so with the override on, only the
        ' checks in gf_SendEmailUsingUserSetting apply.
        blnSetting = CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS", "0", False, "", False))
        If blnSetting Then
            ' These objects are disposed here because this Return comes before the Try whose
            ' Finally disposes them.
            MailObject.Dispose()
            SMTPObject.Dispose()
            Return gf_SendEmailUsingUserSetting(pToAddress, pCCAddress, pBCCAddress, pFromAddress, pSubject, pMessage)
        End If

        Try
            ' A Return inside the Try still runs the Finally, so both objects are disposed on this
            ' early exit.
            If pToAddress = "" Or pFromAddress = "" Then
                strError = "Please specify email address"
                Return strError
            End If
            '============ Getting SMTP Settings , you can comment out 
            ' these lines and assign to your own string variables
            strVal = gf_GetSettings(cnGlobal, "SMTPOUTGOINGMAILSERVER", "", False, "", False)
            ' A blank host only records a message and processing continues; the later Send then
            ' fails and that message feeds the failure text.
            If strVal.Trim <> "" Then
                SMTPObject.Host = strVal    'Host Name or IP address
            Else
                strMsg = "Please specify SMTP Server Address."
            End If
            SMTPObject.UseDefaultCredentials = False
            strVal = gf_GetSettings(cnGlobal, "SMTPUSEAUTHENTICATION", "", False, "", False)
            ' A blank or "0" value is turned into True, so the port and delivery settings are
            ' still read in that case; "0" (authentication off) sends no credentials.
            blnAuthenticate = (strVal.Trim <> "0")
            If strVal.Trim = "" Or strVal.Trim = "0" Then
                strVal = CStr(True)
            End If

            ' After the rewrite above, strVal is "True" or the original non-zero value. "1"
            ' converts to True, "False" skips the port, delivery and credential settings, and text
            ' CBool cannot read throws to the outer Catch.
            If strVal <> "" AndAlso CBool(strVal) = True Then


                ' Specifying the SMTP Seever Port Number
                strVal = gf_GetSettings(cnGlobal, "SMTPPORTNO", "", False, "", False)
                If strVal <> "" Then
                    ' A non-numeric port makes CInt throw, which ends in the outer Catch with the
                    ' generic failure text.
                    SMTPObject.Port = CInt(strVal)
                    strSMTPServerPort = strVal
                Else
                    strMsg = "Please specify SMTP Server Port Number."
                End If
                ' Specifying the SMTP Seever Sending Method
                strVal = gf_GetSettings(cnGlobal, "SMTPDELIVERYMETHOD", "", False, "", False)
                If strVal <> "" Then

                    ' Codes 1 and 2 choose network delivery and a pickup directory named by
                    ' SMTPPICKUPDIRNAME; any other code chooses IIS pickup. A blank setting leaves
                    ' the client's default delivery method.
                    Select Case UCase(strVal)
                        Case ("1")
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.Network
                        Case ("2")
                            SMTPObject.PickupDirectoryLocation = gf_GetSettings(cnGlobal, "SMTPPICKUPDIRNAME", "", False, "", False)
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        Case ("3")
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                        Case Else
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                    End Select
                End If
                'Sever Authentication
                strVal = gf_GetSettings(cnGlobal, "SMTPAUTHTYPE", "", False, "", False)

                ' When SMTPUSEAUTHENTICATION is "0", this whole block is skipped and the client
                ' keeps UseDefaultCredentials False with no credentials assigned.
                If strVal <> "" AndAlso blnAuthenticate Then

                    Dim newCredent As New System.Net.NetworkCredential()

                    ' Auth codes: 1 is anonymous, 3 is NTLM with the stored login (default
                    ' credentials when none is stored), and any other value uses the stored login
                    ' with the decrypted stored password.
                    Select Case UCase(strVal)
                        Case ("1")
                            SMTPObject.UseDefaultCredentials = False
                        Case ("3")
                            strSMTPPrevUserName = ""
                            strSMTPPassword = ""
                            SMTPObject.UseDefaultCredentials = True
                            strVal = gf_GetSettings(cnGlobal, "smtpLoginID", "", False, "", False)
                            If strVal <> "" Then
                                newCredent.UserName = strVal
                            End If
                            strVal = gf_GetSettings(cnGlobal, "smtpPassword", "", False, "", False)
                            If strVal <> "" Then
                                newCredent.Password = DoDecrypt(strVal)
                            End If
                            ' Setting Credentials after UseDefaultCredentials replaces the default
                            ' credentials set by that flag. So the order of these two steps
                            ' decides which login is used.
                            If newCredent.UserName <> "" Then SMTPObject.Credentials = newCredent
                        Case Else
                            SMTPObject.UseDefaultCredentials = False
                            strVal = gf_GetSettings(cnGlobal, "smtpLoginID", "", False, "", False)
                            If strVal <> "" Then
                                newCredent.UserName = strVal
                            End If
                            strVal = gf_GetSettings(cnGlobal, "smtpPassword", "", False, "", False)
                            If strVal <> "" Then
                                newCredent.Password = DoDecrypt(strVal)
                            End If
                            ' A credential is assigned even when both the login and password
                            ' settings are blank, in which case it is empty.
                            SMTPObject.Credentials = newCredent
                    End Select
                End If
            End If

            Try
                ' SSL is read even when the credential block was skipped. Only here does a bad
                ' setting return at once, with its own failure text, instead of falling to the
                ' outer Catch.
                strVal = gf_GetSettings(cnGlobal, "SMTPUSESSL", "", False, "", False)
                If strVal <> "" Then
                    SMTPObject.EnableSsl = CBool(strVal)
                End If
            Catch exE As System.Exception
                strMsg = "Mail Sent Failed <br>"
                strMsg += "Check SMTP Settings and Internet Connection."
                strError = strMsg
                Return strError
            End Try

            ' MailAddressCollection.Add accepts a comma-separated list. A malformed address throws
            ' FormatException, which is caught by the outer handler.
            MailObject.To.Add(pToAddress)

            If pCCAddress <> "" Then
                MailObject.CC.Add(pCCAddress)
            End If
            If pBCCAddress <> "" Then
                MailObject.Bcc.Add(pBCCAddress)
            End If

            MailObject.From = New MailAddress(pFromAddress) 'set from

            MailObject.Subject = pSubject 'set subject            
            MailObject.IsBodyHtml = True
            MailObject.Body = pMessage 'assign callers entered msg
            ' Send the message

            Try
                ' The flag key is built from the SessionID plus a suffix. The flag is set once a
                ' send-as rejection has been retried, so later sends in that session skip the
                ' failing attempt and move the caller's sender to ReplyTo.
                If HttpContext.Current.Session(HttpContext.Current.Session.SessionID & "_USE_REPLY_TO") Is Nothing Then
                    SMTPObject.Send(MailObject)
                Else
                    strVal = gf_GetSettings(cnGlobal, "SMTP_EMAIL_FROM", "", False, "", False)
                    MailObject.ReplyTo = MailObject.From    ' should use ToName and To Address
                    MailObject.From = New MailAddress(strVal)
                    SMTPObject.Send(MailObject)
                End If
                strMsg = "Mail Sent Successfully."
                WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString, "Email", "Email Send To", pToAddress)
                Return strMsg
            Catch ex1 As SmtpException
                gp_LogExceptionHandler(ex1, False, "")
                ' The rejection is recognised by text in the server's message. If the retry Send
                ' throws, the exception leaves this Catch for the outer Catch, so it is logged,
                ' the generic text is returned and the session flag stays unset.
                If ex1.Message.Contains("Client does not have permissions to send as this sender") OrElse _
                ex1.Message.Contains("5.7.60 SMTP") OrElse ex1.Message.Contains("5.7.1 Client") Then

                    strVal = gf_GetSettings(cnGlobal, "SMTP_EMAIL_FROM", "", False, "", False)
                    MailObject.ReplyTo = MailObject.From    ' should use ToName and To Address
                    MailObject.From = New MailAddress(strVal)
                    SMTPObject.Send(MailObject)
                    HttpContext.Current.Session(HttpContext.Current.Session.SessionID & "_USE_REPLY_TO") = "True"
                    strMsg = "Mail Sent Successfully."
                Else
                    ' This text is not returned here; it reaches the final Return after the
                    ' Finally. With no port set, the result is "Mail Sent Failed <br>Please
                    ' specify SMTP Server Port Number.<br>Change the settings under Global
                    ' Settings."
                    strMsg = "Mail Sent Failed <br>" & strMsg
                    strMsg += "<br>Change the settings under Global Settings."
                End If
            Catch exE As System.Exception
                ' Two known messages are matched exactly; any other error gets the generic text
                ' with the earlier configuration message kept inside it.
                If exE.Message = "Syntax error, command unrecognized. The server response was: Syntax error, command unrecognised." Then
                    strMsg = "Mail Sent Failed <br>"
                    strMsg += "Check the Credentials in SMTP Settings."
                ElseIf exE.Message = "The SMTP host was not specified." Then
                    strMsg = "Mail Sent Failed <br>"
                    strMsg += "Please specify SMTP Server Address."
                Else
                    strMsg = "Mail Sent Failed <br>" & strMsg
                    strMsg += "<br>Change the settings under Global Settings."
                End If
                strError = strMsg
                Return strError
            End Try
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' The configuration message gathered so far, such as a missing host, is kept in the
            ' failure text shown to the user.
            strMsg = "Mail Sent Failed <br>" & strMsg
            strMsg += "<br>Change the settings under Global Settings."
        Finally
            MailObject.Dispose()
            SMTPObject.Dispose()
        End Try

        ' Reached after a logged outer exception or a handled SMTP rejection. strMsg then holds
        ' the success or failure text.
        Return strMsg
    End Function

    ''' <summary>
    ''' Applies the same send sequence using the sender's own settings, looked up by the session's
    ''' gs_UserID. Only the To address is checked, and the body is plain text. There is no reply-to
    ''' retry, and an unexpected exception returns its raw message.
    ''' </summary>
    Function gf_SendEmailUsingUserSetting(ByVal pToAddress As String, ByVal pCCAddress As String, _
    ByVal pBCCAddress As String, ByVal pFromAddress As String, _
    ByVal pSubject As String, ByVal pMessage As String) As String

        Dim SMTPObject As New SmtpClient()
        Dim MailObject As New MailMessage()
        Dim cnGlobal As OleDbConnection = CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
        Dim strError As String, strMsg As String = ""
        Dim strSMTPServerAddress As String = "", strSMTPServerPort As String = ""
        Dim strSMTPUserName, strSMTPPassword As String
        Dim strSMTPAuthType As String, strSMTPPrevUserName As String
        Dim strVal As String = ""
        Dim strSenderUserId As String
        Dim blnAuthenticate As Boolean
        strSenderUserId = CStr(HttpContext.Current.Session("gs_UserID"))
        Try
            If pToAddress = "" Then
                strError = "Please specify Outgoing Email Address."
                Return strError
            End If
            '============ Getting SMTP Settings , you can comment out 
            ' these lines and assign to your own string variables
            strVal = gf_GetSettings(cnGlobal, "EMAIL_SMTPSERVERADDRESS", "", True, strSenderUserId, True)
            If strVal.Trim <> "" Then
                SMTPObject.Host = strVal    'Host Name or IP address
            Else
                strMsg = "Please specify SMTP Server Address."
            End If
            SMTPObject.UseDefaultCredentials = False
            ' As on the global path, a blank or "0" value is treated as True; "0" sends no
            ' credentials.
            strVal = gf_GetSettings(cnGlobal, "EMAIL_AUTHENTICATE", "1", True, strSenderUserId, True)
            blnAuthenticate = (strVal.Trim <> "0")
            If strVal.Trim = "" Or strVal.Trim = "0" Then
                strVal = CStr(True)
            End If

            If strVal <> "" AndAlso CBool(strVal) = True Then

                ' Specifying the SMTP Seever Name or IP Address
                strVal = gf_GetSettings(cnGlobal, "EMAIL_SMTPSERVERADDRESS", "", True, strSenderUserId, True)
                ' The host is read a second time here.
                If strVal <> "" Then
                    SMTPObject.Host = strVal    'Host Name or IP address
                    strSMTPServerAddress = strVal
                End If
                ' Specifying the SMTP Seever Port Number
                strVal = gf_GetSettings(cnGlobal, "EMAIL_PORT", "25", True, strSenderUserId, True)
                If strVal <> "" Then
                    SMTPObject.Port = CInt(strVal)
                    strSMTPServerPort = strVal
                Else
                    strMsg = "Please specify SMTP Server Port Number."
                End If
                ' Specifying the SMTP Seever Sending Method
                strVal = gf_GetSettings(cnGlobal, "EMAIL_DELIVERY", "", True, strSenderUserId, True)
                If strVal <> "" Then
                    ' Delivery is named in words here rather than by code. Upper-casing lets
                    ' "Network" match, and unrecognised text falls to IIS pickup.
                    Select Case UCase(strVal)
                        Case ("NETWORK")
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.Network
                        Case ("SPECIFIED PICKUP DIRECTORY")
                            SMTPObject.PickupDirectoryLocation = gf_GetSettings(cnGlobal, "EMAIL_DIRNAME", "", True, strSenderUserId, True)
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        Case ("PICK FROM IIS")
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                        Case Else
                            SMTPObject.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                    End Select
                End If

                'Sever Authentication
                strVal = gf_GetSettings(cnGlobal, "EMAIL_AUTHENTICATION", "", True, strSenderUserId, True)
                If strVal <> "" AndAlso blnAuthenticate Then
                    Dim newCredent As New System.Net.NetworkCredential()
                    ' The word values ANONYMOUS and NTLM mirror codes 1 and 3 of the global path,
                    ' and any other word uses the stored user name and decrypted password.
                    Select Case UCase(strVal)
                        Case ("ANONYMOUS")
                            SMTPObject.UseDefaultCredentials = False
                        Case ("NTLM")
                            strSMTPPrevUserName = ""
                            strSMTPPassword = ""
                            SMTPObject.UseDefaultCredentials = True
                            strVal = gf_GetSettings(cnGlobal, "EMAIL_USERNAME", "", True, strSenderUserId, True)
                            If strVal <> "" Then
                                newCredent.UserName = strVal
                            End If
                            strVal = gf_GetSettings(cnGlobal, "EMAIL_PASSWORD", "", True, strSenderUserId, True)
                            If strVal <> "" Then
                                newCredent.Password = DoDecrypt(strVal)
                            End If
                            If newCredent.UserName <> "" Then SMTPObject.Credentials = newCredent
                        Case Else
                            SMTPObject.UseDefaultCredentials = False
                            strVal = gf_GetSettings(cnGlobal, "EMAIL_USERNAME", "", True, strSenderUserId, True)
                            If strVal <> "" Then
                                newCredent.UserName = strVal
                            End If
                            strVal = gf_GetSettings(cnGlobal, "EMAIL_PASSWORD", "", True, strSenderUserId, True)
                            If strVal <> "" Then
                                newCredent.Password = DoDecrypt(strVal)
                            End If
                            SMTPObject.Credentials = newCredent
                    End Select
                End If
            End If

            ' There is no local Try here, so a value CBool cannot read goes to the outer Catch and
            ' its message is returned.
            strVal = gf_GetSettings(cnGlobal, "EMAIL_USESSL", "1", True, strSenderUserId, True)
            If strVal <> "" Then
                SMTPObject.EnableSsl = CBool(strVal)
            End If

            MailObject.To.Add(pToAddress)

            If pCCAddress <> "" Then
                MailObject.CC.Add(pCCAddress)
            End If
            If pBCCAddress <> "" Then
                MailObject.Bcc.Add(pBCCAddress)
            End If

            MailObject.From = New MailAddress(pFromAddress) 'set from

            MailObject.Subject = pSubject 'set subject            
            MailObject.IsBodyHtml = False
            MailObject.Body = pMessage 'assign callers entered msg
            ' Send the message

            Try
                ' Only SmtpException is mapped to text in this inner block. Other failures from
                ' Send go to the next Catch, which returns strMsg as built so far, for example
                ' "Please specify SMTP Server Address." when the host setting is blank.
                Try
                    SMTPObject.Send(MailObject)
                    strMsg = "Mail Sent Successfully."

                    WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString, "Email", "Email Send To", pToAddress)
                Catch exE As SmtpException
                    If exE.Message = "Syntax error, command unrecognized. The server response was: Syntax error, command unrecognised." Then
                        strMsg = "Mail Sent Failed <br>"
                        strMsg += "Check the Credentials in SMTP Settings."
                    ElseIf exE.Message = "The SMTP host was not specified." Then
                        strMsg = "Mail Sent Failed <br>"
                        strMsg += "Please specify SMTP Server Address."
                    Else
                        ' Any configuration message gathered earlier, such as a missing port, is
                        ' kept between the failure prefix and the advice line.
                        strMsg = "Mail Sent Failed <br>" & strMsg
                        strMsg += "<br>Change the settings under Global Settings."
                    End If
                End Try
                strError = strMsg
                Return strError
            Catch exE As System.Exception
                strError = strMsg
                Return strError
            End Try
        Catch exE As System.Exception
            ' Errors outside the send, such as a malformed address in To.Add or New MailAddress,
            ' return the exception's own message.
            strError = exE.Message
            Return strError
        Finally
            MailObject.Dispose()
            SMTPObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works in two modes. For "DRAFT" it returns the next unused draft number and stores it. For
    ''' other values it raises or lowers the number in the first {...} of passedValue, keeping its
    ''' width. INV and INV_NEXT repeat the raise until the number is unused, and INV and PROJ store
    ''' the result through gp_UpdateInvoiceNum.
    ''' </summary>
    Function gf_AutoIncrement(ByVal passedValue As String, ByVal ParamName As String, _
                            ByVal ReducebyOne As Boolean, ByVal moduleName As String) As String
        ' On Error Resume Next skips a failing statement and carries on. The Err check after the
        ' CInt conversion depends on it to return the value unchanged when the braces hold no
        ' number.
        On Error Resume Next

        Dim FirstAccoldBrace As Integer = -1
        Dim secondAccoldBrace As Integer = -1
        Dim charnum As Integer = 0

        If moduleName = "DRAFT" Then
            Dim strQuery As String = Nothing
            Dim bSuccess As Boolean
            Dim strNewID As String = "1000"
            Dim i As Integer

            ' A blank setting is read as 1000, so the first candidate is 1001. Adding 1 turns the
            ' Integer back into a String through implicit conversion.
            strNewID = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "GENERAL_LASTDRAFTINVNUM", "1000", False, "", False)
            If strNewID = "" Then strNewID = "1000"
            strNewID = CInt(strNewID) + 1

            While True

                ' Draft numbers are stored in angle brackets, so candidate 1001 is looked up as
                ' '<1001>'. The loop stops at the first number whose count is empty or "0".
                strQuery = "SELECT Count(TransactionInvNum) FROM TransactionTable WHERE TransactionInvNum = '<" & strNewID & ">';"
                Dim sTest As String = mdlGDataAccess.gf_ExecuteQueryScalar(strQuery, HttpContext.Current.Session.Item("cnGlobal"))
                If sTest = "" Or sTest = "0" Then
                    Exit While
                Else
                    strNewID = CInt(strNewID) + 1
                End If
            End While

            ' The chosen number is written back, so the next call starts after it. The value is
            ' returned without the angle brackets.
            Call ff_WriteSettings("GENERAL", "LASTDRAFTINVNUM", strNewID, HttpContext.Current.Session("gs_SettingPath"))
            Return strNewID
        Else
            ' Assigning to the function name sets the value that the later Returns and the normal
            ' exit give back.
            gf_AutoIncrement = passedValue
        End If

        If passedValue.Trim = "" Then Return gf_AutoIncrement

        While True
            Dim strInvID As String = String.Empty
            Dim strOldinvName As String = Nothing

            FirstAccoldBrace = -1
            secondAccoldBrace = -1
            charnum = 0

            ' Only the first brace pair is used; with no "{", or no "}" after it, the value comes
            ' back unchanged.
            FirstAccoldBrace = passedValue.IndexOf("{")
            If FirstAccoldBrace >= 0 Then
                secondAccoldBrace = passedValue.IndexOf("}", FirstAccoldBrace)
                If secondAccoldBrace > 0 And secondAccoldBrace > FirstAccoldBrace Then

                    Dim strEndstring As String = passedValue.Substring(secondAccoldBrace + 1)
                    Dim strValuesToReplace As String = passedValue.Substring(FirstAccoldBrace + 1, secondAccoldBrace - FirstAccoldBrace - 1)
                    Dim strBeginingString As String = passedValue.Substring(0, FirstAccoldBrace)
                    charnum = strValuesToReplace.Length
                    Dim iNum As Integer

                    Err.Clear()
                    If ReducebyOne Then
                        iNum = CInt(strValuesToReplace) - 1
                    Else
                        iNum = CInt(strValuesToReplace) + 1
                    End If
                    If Err.Number <> 0 Then Return gf_AutoIncrement

                    Dim strNumNew As String = CStr(iNum)

                    ' Padding keeps the width: "INV{0099}-A" gives 100, padded to "0100",
                    ' returning "INV{0100}-A". A number that outgrows the width is not cut, so
                    ' "{99}" becomes "{100}".
                    If strNumNew.Length < charnum Then
                        strNumNew = Space(charnum - strNumNew.Length) & strNumNew
                        strNumNew = strNumNew.Replace(" ", "0")
                    End If
                    gf_AutoIncrement = strBeginingString & "{" & strNumNew & "}" & strEndstring
                    ' The braces stay in the returned value, but the database check uses this form
                    ' without them, such as "INV0100-A".
                    strInvID = strBeginingString & strNumNew & strEndstring

                    ' For INV and INV_NEXT the new value is fed back as passedValue, so the loop
                    ' keeps stepping until the brace-free number is not in TransactionTable. A
                    ' decrease, or any other module, takes exactly one step.
                    If (moduleName = "INV" Or moduleName = "INV_NEXT") And Not ReducebyOne Then 'in case of reducing we dont want to loop.

                        strOldinvName = String.Empty
                        strOldinvName = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT TransactionInvNum FROM TransactionTable WHERE TransactionInvNum ='" & strInvID.Replace("'", "''") & "';", System.Web.HttpContext.Current.Session.Item("cnGlobal"))
                        If strOldinvName <> "" Then
                            passedValue = gf_AutoIncrement
                        Else
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                Else
                    Return gf_AutoIncrement
                End If
            Else
                Return gf_AutoIncrement
            End If
        End While

        ' Only INV and PROJ store the result; INV_NEXT returns the same unique value without that
        ' call.
        If moduleName = "INV" Or moduleName = "PROJ" Then
            gp_UpdateInvoiceNum(System.Web.HttpContext.Current.Session, moduleName, CStr(gf_AutoIncrement))
        End If
    End Function


    ''-------------------------------------------------------------------------------------------------------------
    '''    Function    : gf_CleanNumber
    '''    Descrption  : Function to clean numbers for insert/update to the database. This is to handle localization
    '''                : so that code can correctly interpret input from the user in different regional settings.
    ''-------------------------------------------------------------------------------------------------------------
    Public Function gf_CleanNumber(ByVal sInput As Double) As String

        ' Returns the number with "." as the decimal point. If the session separator is ".",
        ' CStr's current-culture text is returned as is. Otherwise the separator in ToString's
        ' current-culture text is swapped, so 1234.5 printed as "1234,5" becomes "1234.5".
        Try
            'get the system's decimal separator from the current Culture
            If CStr(HttpContext.Current.Session.Item("currencyDecimalSeparator")).Trim = "." Then
                Return CStr(sInput)
            Else
                Return sInput.ToString.Replace(CStr(HttpContext.Current.Session.Item("currencyDecimalSeparator")).Trim, ".")

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        ' Reached only after an exception is logged, and falls back to the invariant-culture text,
        ' which always uses ".".
        Return sInput.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


End Module
