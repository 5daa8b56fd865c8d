' Handles the global settings page's server actions. It fills four activity lists from the
' Activity table and applies auto-approve flags to projects and employees, but only after the
' closing date held in session. It builds a test email from stored SMTP settings and returns the
' outcome as a status string. It also runs a password-gated dialog for the DCAA and closing-date
' settings. A checkbox change or link click stores in ViewState("IsClosingDatePassword") which
' password is in use, and the later OK, Close and save postbacks read that flag to pick the same
' settings key. While a dialog panel is open, the options, side navigation and top panels stay
' disabled, and each close or success path enables them again.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Control
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.HttpServerUtility
Imports System.IO
Imports System.Web.SessionState
Imports System.Net.Mail

Partial Public Class GlobalSettings
    Inherits BasePage

#Region "Functions"
    'Populate using activity table 'Vacation, Sick, Holiday and Comp. time.
    Sub fp_populateActivity()
        Dim lsSql As String
        Dim ldt As DataTable
        ' Any failure is reported, and the four lists are left unbound.
        Try
            Dim lconnection As OleDbConnection
            ' SQL Server concatenates with + and needs coalesce so that a null description does
            ' not null the whole text. The other provider uses &. Either way the "ID" column reads
            ' "<ActivityID> |. <description>", and ActivityID stays the value field.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSql = "SELECT ActivityID, ActivityID + ' |. ' + coalesce(ActivityDescription,'')  as ID"
            Else
                lsSql = "SELECT ActivityID, ActivityID & "" |. "" & ActivityDescription  as ID"
            End If

            ' Only active activities (IsInActive = 0) are listed, sorted by their ID.
            lsSql = lsSql & " FROM Activity WHERE IsInActive = 0 ORDER BY ActivityID; "
            lconnection = Session("CnGlobal")
            ldt = gf_GetDataTable(lconnection, lsSql, 1, 100, Session("MaximumRecords"), True)
            ' One DataTable feeds all four lists, so they always show the same items. Each list
            ' still needs its own value and text field names set before DataBind.
            ddVacationTime.DataValueField = "ActivityID"
            ddVacationTime.DataTextField = "ID"
            ddVacationTime.DataSource = ldt
            ddVacationTime.DataBind()
            ddSickTime.DataValueField = "ActivityID"
            ddSickTime.DataTextField = "ID"
            ddSickTime.DataSource = ldt
            ddSickTime.DataBind()
            ddHolidayTime.DataValueField = "ActivityID"
            ddHolidayTime.DataTextField = "ID"
            ddHolidayTime.DataSource = ldt
            ddHolidayTime.DataBind()
            ddCompTime.DataValueField = "ActivityID"
            ddCompTime.DataTextField = "ID"
            ddCompTime.DataSource = ldt
            ddCompTime.DataBind()
        Catch ex As Exception
            Alert.Show(ex.Message, "", False, "", Page.Title)
        Finally
        End Try
    End Sub

    Protected Sub cmdApplyAutoApproveTE_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdApplyAutoApproveTE.Click
        ' Assigning a Boolean to a Short gives -1 for True and 0 for False, so the SQL literal
        ' below is "-1" or "0".
        Dim llAutoApproveTimeRecord As Short
        If chkTEAuto.Checked = True Then
            llAutoApproveTimeRecord = True
        Else
            llAutoApproveTimeRecord = False
        End If
        Dim lsSql As String
        'Checking for closing date restriction
        If TimeZone.CurrentTimeZone.ToUniversalTime(Now) > Session("gs_ClosingDate") Then
            ' The statement has no WHERE clause, so every project row gets the same flag, for
            ' example "UPDATE PROJECT SET AutoApproveTE = -1;".
            lsSql = "UPDATE PROJECT SET AutoApproveTE = " & llAutoApproveTimeRecord & ";"
            gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            ' When the hidden tab flag is "1", every unposted time entry (TEPosted null or 0) is
            ' also marked posted (-1).
            If HiddenTETab.Value = "1" Then
                lsSql = "UPDATE TimeEntry SET TEPosted = -1 WHERE (TEPosted IS NULL) OR (TEPosted = 0);"
                gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            End If
        Else
            ' The alert runs on the client. Because the key is fixed, a second block with the same
            ' type and key is not added in the same response.
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Entries with date prior to the closing date cannot be updated.'); </script>")
        End If
    End Sub
    Protected Sub cmdApplyAutoApproveEL_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdApplyAutoApproveEL.Click
        Dim llAutoApprove As Short
        If chkAppExpLog.Checked = True Then
            llAutoApprove = True
        Else
            llAutoApprove = False
        End If
        Dim lsSql As String

        'Checking for closing date restriction
        If TimeZone.CurrentTimeZone.ToUniversalTime(Now) > Session("gs_ClosingDate") Then
            ' Works like the time-entry version, but sets AutoApproveEL on every project row to -1
            ' or 0.
            lsSql = "UPDATE PROJECT SET AutoApproveEL = " & llAutoApprove & ";"
            gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            ' The expense posting step is gated on the same HiddenTETab field as the time-entry
            ' handlers.
            If HiddenTETab.Value = "1" Then
                lsSql = "UPDATE ExpenseLog SET ELPosted = -1 WHERE (ELPosted IS NULL) OR(ELPosted = 0);"
                gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            End If
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Entries with date prior to the closing date cannot be updated.'); </script>")
        End If
    End Sub

    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        ' The server does no other work; the registered script calls LogoutNavigator(false) in the
        ' browser.
        Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>  LogoutNavigator(false); </script>")
    End Sub

    Private Sub fp_CustomLabel()
    End Sub
    ''' <summary>
    ''' Shared, so it needs no page instance. A Nothing argument raises NullReferenceException.
    ''' </summary>
    Public Shared Function ConvertToUpperCase(ByVal str As String) As String
        Return (str.ToUpper())
    End Function
    ''' <summary>
    ''' Returns a message string instead of throwing: "Testing successful, Settings OK" on success,
    ''' otherwise a hint or an exception's Message. The lsSMTPServer variable is reused for every
    ''' setting read, so its meaning changes at each step.
    ''' </summary>
    Friend Function fp_SendEmail(ByVal pToAddress As String, ByVal pCCAddress As String, ByVal pBCCAddress As String, ByVal pFromAddress As String, ByVal pSubject As String, ByVal pMessage As String, ByVal conn As OleDb.OleDbConnection) As String
        Dim lmailClient As New System.Net.Mail.SmtpClient
        Dim lmailMessage As New System.Net.Mail.MailMessage
        Dim lsSMTPServer As String = ""
        Dim lsDefaultSmtpHost As String = ""
        Dim lsDefaultSmtpPort As String = ""
        Dim lsUserID As String = Session("gs_UserID")
        Dim lsPassword As String
        Dim lsAuthType As String
        Dim lsMessage As String = ""
        Dim lbAuthenticate As Boolean
        Try
            ' This early return still runs the Finally block, which disposes the client and
            ' message.
            If pToAddress = "" Then
                lsMessage = "Please specify Outgoing Email Address."
                Return lsMessage
            End If
            'To Get the SMTP Mail Server
            lsSMTPServer = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(lsUserID), False)

            ' A missing host only records a warning and processing continues. The warning appears
            ' again only if Send later fails in the generic SmtpException branch.
            If lsSMTPServer.Trim <> "" Then
                lmailClient.Host = lsSMTPServer
            Else
                lsMessage = "Please specify SMTP Server Address."
            End If
            lmailClient.UseDefaultCredentials = False

            ' Authentication is read through the global session connection, while the host is read
            ' per user (upper-cased user ID) through the conn argument.
            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "SMTPUSEAUTHENTICATION", "", False, "", False)

            ' An empty or "0" SMTPUSEAUTHENTICATION becomes the string "True", so the host, port
            ' and delivery settings below are still read; "0" (authentication off) sends no
            ' credentials. Any other value must pass CBool ("1" does). Otherwise CBool throws,
            ' and the outer Catch returns the exception text.
            lbAuthenticate = (lsSMTPServer.Trim <> "0")
            If lsSMTPServer.Trim = "" Or lsSMTPServer.Trim = "0" Then
                lsSMTPServer = True
            End If

            ' A stored "False" makes CBool false and skips this whole block. In that case the
            ' host, port, delivery method and credentials keep the SmtpClient defaults.
            If lsSMTPServer <> "" AndAlso CBool(lsSMTPServer) = True Then

                lsSMTPServer = gf_GetSettings(conn, "SMTPOUTGOINGMAILSERVER", "", False, UCase(lsUserID), False)
                If lsSMTPServer <> "" Then
                    lmailClient.Host = lsSMTPServer
                    lsDefaultSmtpHost = lsSMTPServer
                End If

                ' The port string is converted implicitly; "587" becomes 587. Non-numeric text
                ' throws InvalidCastException, and the outer Catch returns its message.
                lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "SMTPPORTNO", "", False, "", False)
                If lsSMTPServer <> "" Then
                    lmailClient.Port = lsSMTPServer
                    lsDefaultSmtpPort = lsSMTPServer
                Else
                    lsMessage = "Please specify SMTP Server Port Number."
                End If

                'To Get the DeliveryMethod
                lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "SMTPDELIVERYMETHOD", "", False, "", False)

                ' An empty delivery method leaves the SmtpClient default, which is Network.
                If lsSMTPServer <> "" Then
                    Select Case UCase(lsSMTPServer)
                        Case "1" 'Network
                            lmailClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                        Case "2" 'PickUp Directory
                            ' Value "2" writes into the folder named by SMTPPICKUPDIRNAME instead
                            ' of connecting to a server.
                            lmailClient.PickupDirectoryLocation = gf_GetSettings(Session("cnGlobal"), "SMTPPICKUPDIRNAME", "", False, "", False)
                            lmailClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                        Case "3" 'PickUp Directory From IIS 
                            lmailClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                        ' Any unrecognised value is handled the same as "3".
                        Case Else
                            lmailClient.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                    End Select
                End If

                'To Get the SMTP Authentication
                lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "SMTPAUTHTYPE", "", False, "", False)

                ' Credentials are applied only when an auth type is stored and
                ' SMTPUSEAUTHENTICATION was not "0".
                If lsSMTPServer <> "" AndAlso lbAuthenticate Then
                    Dim lNetworkCredential As System.Net.NetworkCredential = New System.Net.NetworkCredential
                    Select Case UCase(lsSMTPServer)
                        ' Value "1" assigns no credentials at all.
                        Case "1" 'Anonymous Access
                            lmailClient.UseDefaultCredentials = False
                        Case "3" 'NTLM (the saved login, else the account the site runs as)
                            lsAuthType = ""
                            lsPassword = ""
                            ' UseDefaultCredentials is set first, and a later Credentials
                            ' assignment replaces it, so a stored login ID takes priority over the
                            ' process account.
                            lmailClient.UseDefaultCredentials = True
                            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "smtpLoginID", "", False, "", False)
                            If lsSMTPServer <> "" Then
                                lNetworkCredential.UserName = lsSMTPServer
                            End If
                            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "smtpPassword", "", False, "", False)
                            If lsSMTPServer <> "" Then
                                ' The stored password is kept encrypted and decrypted only here,
                                ' just before use.
                                lNetworkCredential.Password = DoDecrypt(lsSMTPServer)
                            End If
                            If lNetworkCredential.UserName <> "" Then lmailClient.Credentials = lNetworkCredential
                        ' Any auth type other than "1" or "3", for example "2", assigns a
                        ' NetworkCredential, even one with an empty user name and password.
                        Case Else 'Basic Authentication
                            lmailClient.UseDefaultCredentials = False
                            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "smtpLoginID", "", False, "", False)
                            If lsSMTPServer <> "" Then
                                lNetworkCredential.UserName = lsSMTPServer
                            End If
                            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "smtpPassword", "", False, "", False)
                            If lsSMTPServer <> "" Then
                                lNetworkCredential.Password = DoDecrypt(lsSMTPServer)
                            End If
                            lmailClient.Credentials = lNetworkCredential
                    End Select
                End If
            End If

            'To Get the SMTP SSL
            lsSMTPServer = gf_GetSettings(Session("cnGlobal"), "SMTPUSESSL", "", False, "", False)

            If lsSMTPServer <> "" Then
                lmailClient.EnableSsl = CBool(lsSMTPServer)
            End If
            ' An invalid address string throws FormatException, which reaches the outer Catch and
            ' is returned as the message.
            lmailMessage.To.Add(pToAddress)
            If pCCAddress <> "" Then
                lmailMessage.CC.Add(pCCAddress)
            End If
            If pBCCAddress <> "" Then
                lmailMessage.Bcc.Add(pBCCAddress)
            End If
            lmailMessage.From = New System.Net.Mail.MailAddress(pFromAddress)
            lmailMessage.Subject = pSubject
            lmailMessage.IsBodyHtml = False
            lmailMessage.Body = pMessage
            Try
                ' Timeout is in milliseconds, so 100000 allows 100 seconds.
                lmailClient.Timeout = 100000
                Try
                    lmailClient.Send(lmailMessage)
                    lsMessage = " Testing successful, Settings OK"
                    ' A log entry is written only after Send returns without error.
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Email", "Email Send To", pToAddress)
                Catch lSMTPException As System.Net.Mail.SmtpException
                    ' The two known server errors are matched by exact text, so any other wording
                    ' falls through to the generic branch. The results contain "<br>" tags for
                    ' display as HTML.
                    If lSMTPException.Message = "Syntax error, command unrecognized. The server response was: Syntax error, command unrecognised." Then
                        lsMessage = "Test Connection Failed <br>"
                        lsMessage = lsMessage & "Check the Credentials in SMTP Settings."
                    ElseIf lSMTPException.Message = "The SMTP host was not specified." Then
                        lsMessage = "Test Connection Failed <br>"
                        lsMessage = lsMessage & "Please specify SMTP Server Address."
                    Else
                        ' The generic branch puts the earlier warning first, for example "Test
                        ' Connection Failed <br>Please specify SMTP Server Address.<br>Change the
                        ' settings…". VB does not treat \n as an escape, so those characters reach
                        ' the caller as written.
                        lsMessage = "Test Connection Failed <br>" & lsMessage
                        lsMessage = lsMessage & "<br>Change the settings and try again."
                        lsMessage = lsMessage & "\n\nError Message:\n" & lSMTPException.Message
                    End If
                End Try
                Return lsMessage
            Catch ex As Exception
                ' Catches non-SMTP exceptions thrown by Send or by the timeout assignment.
                Return ex.Message
            End Try

        Catch ex As Exception
            Return ex.Message
        Finally
            ' Runs on every return path, including the early return for a missing To address.
            lmailMessage.Dispose()
            lmailClient.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends a test message to the address stored as the SMTP login ID, so the login must be a
    ''' valid email address. Both the From address and the login must be set before anything is
    ''' sent.
    ''' </summary>
    Protected Sub cmdTestSMTP_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdTestSMTP.Click
        Dim lsMessage As String
        Dim lsFrom, lsTo, lstext As String

        'To Get the SMTP EMAIL FROM
        lsFrom = gf_GetSettings(Session("cnGlobal"), "SMTP_EMAIL_FROM", "", False, "", False)
        lsTo = gf_GetSettings(Session("cnGlobal"), "smtpLoginID", "", False, "", False)
        If lsFrom = "" Then
            Alert.Show("Please specify Email From Address.", "", False, "", Page.Title)
            Exit Sub
        End If
        If lsTo = "" Then
            Alert.Show("Please specify User Name.", "", False, "", Page.Title)
            Exit Sub
        End If

        'Creating the mail message text
        lstext = ""
        lstext = "Test email send successfully!" & System.Environment.NewLine & System.Environment.NewLine
        lstext += "This is an test e-mail sent automatically by " & Session("MyProductName") & " while testing the settings for your account." & System.Environment.NewLine & System.Environment.NewLine

        ' The closing paragraph of the message depends on whether Session("Mode") is "HOST".
        If Session("Mode") = "HOST" Then
            lstext = lstext & "For more please visit http://www.online-suite.example"
        Else
            lstext += "Check our Promise Package [http://www.vendor.example/Services.asp?pageId=Promise] to ensure you are up and running with " + Session("gs_MyProductName") + " as quickly as possible."
        End If


        'To Send an email to the designated email address.
        lsMessage = fp_SendEmail(lsTo, "", "", lsFrom, Session("MyProductName") & " Test Message", lstext, Session("cnGlobal"))
        Alert.Show(lsMessage, "Alert Message", True, "MID", "Information")
    End Sub

    ''' <summary>
    ''' Employee-level version of the time auto-approve action. The Integer holds -1 or 0 and
    ''' updates every Employee row.
    ''' </summary>
    Protected Sub cmdAutoApproveTEEmp_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAutoApproveTEEmp.Click
        Dim lsSql As String = ""
        Dim llAutoApproveTimeRecord As Integer
        If chkAutoApproveTEEmp.Checked = True Then
            llAutoApproveTimeRecord = True
        Else
            llAutoApproveTimeRecord = False
        End If
        'Checking for closing date restriction
        If TimeZone.CurrentTimeZone.ToUniversalTime(Now) > Session("gs_ClosingDate") Then
            lsSql = "UPDATE Employee SET AutoApproveTime = " & llAutoApproveTimeRecord & ";"

            gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            If HiddenTETab.Value = "1" Then
                lsSql = "UPDATE TimeEntry SET TEPosted = -1 WHERE (TEPosted IS NULL) OR (TEPosted = 0);"
                gf_ExecuteQuery(Session("cnGlobal"), lsSql)
                ' Resetting the hidden flag means a later click will not repeat the posting update
                ' unless the flag is set to "1" again.
                HiddenTETab.Value = "0"
            End If
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Entries with date prior to the closing date cannot be updated.'); </script>")
        End If
    End Sub

    ''' <summary>
    ''' Expense counterpart to the employee time handler, updating AutoApproveExpense on every
    ''' Employee row.
    ''' </summary>
    Protected Sub cmdAutoApproveELEmp_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAutoApproveELEmp.Click
        Dim lsSql As String = ""
        Dim llAutoApprove As Integer
        If chkAutoApproveELEmp.Checked = True Then
            llAutoApprove = True
        Else
            llAutoApprove = False
        End If

        'Checking for closing date restriction
        If TimeZone.CurrentTimeZone.ToUniversalTime(Now) > Session("gs_ClosingDate") Then
            lsSql = "UPDATE Employee SET AutoApproveExpense = " & llAutoApprove & ";"
            gf_ExecuteQuery(Session("cnGlobal"), lsSql)
            If HiddenTETab.Value = "1" Then
                lsSql = "UPDATE ExpenseLog SET ELPosted = -1 WHERE (ELPosted IS NULL) OR(ELPosted = 0);"
                gf_ExecuteQuery(Session("cnGlobal"), lsSql)
                ' Same reset as the time handler, so posting is applied once per time the flag is
                ' set.
                HiddenTETab.Value = "0"
            End If
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Entries with date prior to the closing date cannot be updated.'); </script>")
        End If

    End Sub

    ''' <summary>
    ''' The checkbox has already changed when this runs. The dialog asks for the password, and
    ''' cancelling it through cmdDCAAClose_Click reverses the change.
    ''' </summary>
    Protected Sub chkDCAACompliant_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDCAACompliant.CheckedChanged
        pnlChangeDCAASetting.GroupingText = "Change DCAA setting"
        fpChangePasswordDialog(True)
        fp_ChangePasswordLabels()
    End Sub

    ''' <summary>
    ''' The closing-date dialog does not call fp_ChangePasswordLabels here; that call happens only
    ''' through lnkSetClosingDatePassword_Click when no password is stored yet.
    ''' </summary>
    Private Sub chkPwdClosingDate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPwdClosingDate.CheckedChanged
        pnlChangeDCAASetting.GroupingText = "Provide Closing Date Setting"
        fpChangePasswordDialog(False)
    End Sub

    ''' <summary>
    ''' Checks the raw stored value without decrypting it. If nothing is stored, the change-password
    ''' panel opens instead, so a first password gets set before any checking is possible.
    ''' </summary>
    Public Sub fpChangePasswordDialog(Optional ByVal IsDCAA As Boolean = True)
        Dim lsSql As String = ""
        Dim lsPasswordtxt As String = ""
        If IsDCAA = False Then
            lsSql = "GENERAL_CLOSINGPASSWORD"
            ' The OK, Close and save handlers read this flag on later postbacks. Without it they
            ' fall back to the DCAA key.
            ViewState("IsClosingDatePassword") = True
        Else
            lsSql = "GENERAL_DCAAPASSWORD"
            ViewState("IsClosingDatePassword") = False
        End If
        lsPasswordtxt = gf_GetSettings(Session("cnGlobal"), lsSql, "", False, "", False)
        If lsPasswordtxt = "" Then
            If IsDCAA = False Then
                lnkSetClosingDatePassword_Click(Nothing, Nothing)
            Else
                ' Records the caller in ViewState before opening the DCAA password panel.
                ViewState("GS_CalledBy") = "chkDCAACompliant_CheckedChanged"
                lnkChangeDCAAPassword_Click(Nothing, Nothing)
            End If
        Else
            ' The panel is placed at 120px and the surrounding panels are disabled, so the dialog
            ' acts as modal until OK or Close.
            pnlChangeDCAASetting.Visible = True
            pnlChangeDCAASetting.Style.Add("top", "120px")
            pnlOptions.Enabled = False
            pnlSideNavigation.Enabled = False
            pnlTop.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Compares the typed text with the decrypted password exactly, with case mattering. On a match
    ''' it only closes the dialog and keeps the checkbox change; it does not save that change
    ''' itself.
    ''' </summary>
    Protected Sub cmdDACCOk_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdDACCOk.Click
        Dim lsSql As String = ""
        Dim lsPasswordtxt As String = ""

        ' A missing ViewState entry selects the DCAA key.
        If ViewState("IsClosingDatePassword") IsNot Nothing AndAlso ViewState("IsClosingDatePassword") = True Then
            lsSql = "GENERAL_CLOSINGPASSWORD"
        Else
            lsSql = "GENERAL_DCAAPASSWORD"
        End If

        lsPasswordtxt = gf_GetSettings(Session("cnGlobal"), lsSql, "", False, "", False)
        lsPasswordtxt = DoDecrypt(lsPasswordtxt)

        If txtDCAAPass.Text = lsPasswordtxt Then
            pnlChangeDCAASetting.Visible = False
            pnlOptions.Enabled = True
            pnlSideNavigation.Enabled = True
            pnlTop.Enabled = True
        Else
            txtDCAAPass.Text = ""
            txtDCAAPass.Focus()
            ' Page.Title is inserted into the script text inside single quotes.
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Please enter a valid password') </script>")
        End If
    End Sub

    Protected Sub lnkDACCOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDACCOk.Click
        ' The handler ignores its arguments, so passing Nothing is enough to reuse it for the
        ' link.
        cmdDACCOk_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Cancelling re-enables the page and flips back whichever checkbox opened the dialog, using
    ''' the ViewState flag to choose between them.
    ''' </summary>
    Protected Sub cmdDCAAClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdDCAAClose.Click
        pnlChangeDCAASetting.Visible = False
        pnlOptions.Enabled = True
        pnlSideNavigation.Enabled = True
        pnlTop.Enabled = True
        If ViewState("IsClosingDatePassword") IsNot Nothing AndAlso ViewState("IsClosingDatePassword") = True Then
            chkPwdClosingDate.Checked = Not CBool(chkPwdClosingDate.Checked)
        Else
            chkDCAACompliant.Checked = Not CBool(chkDCAACompliant.Checked)
        End If
    End Sub

    Protected Sub lnkDCAAClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDCAAClose.Click
        cmdDCAAClose_Click(Nothing, Nothing)
    End Sub

    Protected Sub lnkChangeDCAAPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkChangeDCAAPassword.Click
        pnlChangePassword.GroupingText = "Change DCAA password"
        ' Sets the flag to the DCAA key, so the save step writes GENERAL_DCAAPASSWORD.
        fpChangePassword(True)
        fp_ChangePasswordLabels()
    End Sub

    Private Sub lnkSetClosingDatePassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSetClosingDatePassword.Click
        pnlChangePassword.GroupingText = "Change Closing Date password"
        ' Sets the flag to the closing-date key, so the save step writes GENERAL_CLOSINGPASSWORD.
        fpChangePassword(False)
        fp_ChangePasswordLabels()
    End Sub

    ''' <summary>
    ''' Prepares the change-password panel for one of the two keys. It decrypts the stored value to
    ''' decide whether a current password must be entered.
    ''' </summary>
    Private Sub fpChangePassword(Optional ByVal IsDCAA As Boolean = True)
        Dim lsSql As String = ""
        Dim lsPasswordtxt As String = ""

        If IsDCAA = False Then
            lsSql = "GENERAL_CLOSINGPASSWORD"
            ViewState("IsClosingDatePassword") = True
        Else
            lsSql = "GENERAL_DCAAPASSWORD"
            ViewState("IsClosingDatePassword") = False
        End If

        lsPasswordtxt = gf_GetSettings(Session("cnGlobal"), lsSql, "", False, "", False)
        lsPasswordtxt = DoDecrypt(lsPasswordtxt)

        ' An empty decrypted value means no password is set yet. The current-password box is
        ' disabled, and the save check then compares against an empty string.
        If lsPasswordtxt = "" Then
            txtChangeCurrentPass.Enabled = False
        Else
            txtChangeCurrentPass.Enabled = True
        End If

        pnlChangePassword.Visible = True
        pnlChangePassword.Style.Add("top", "60px")
        pnlOptions.Enabled = False
        pnlSideNavigation.Enabled = False
        pnlTop.Enabled = False
        'Hide the Decimal Places
        ddDecNo.Visible = False
    End Sub

    ''' <summary>
    ''' Closes without saving and restores the controls that fpChangePassword disabled or hid.
    ''' </summary>
    Protected Sub lnkChangePassClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkChangePassClose.Click
        pnlChangePassword.Visible = False
        pnlOptions.Enabled = True
        pnlSideNavigation.Enabled = True
        pnlTop.Enabled = True
        'Show the Decimal Places
        ddDecNo.Visible = True
    End Sub

    Protected Sub lnkChangePassOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkChangePassOk.Click
        fpSaveChangePassWord()
    End Sub

    ''' <summary>
    ''' Checks run in order: current password, non-blank new password, then matching confirmation.
    ''' Any failure exits before anything is written. The current-password and confirmation checks
    ''' ignore case; for example a stored "Abc" accepts a typed "ABC".
    ''' </summary>
    Public Sub fpSaveChangePassWord()
        Dim lsSql As String = ""
        Dim lsPasswordtxt As String = ""
        If ViewState("IsClosingDatePassword") IsNot Nothing AndAlso ViewState("IsClosingDatePassword") = True Then
            lsSql = "GENERAL_CLOSINGPASSWORD"
        Else
            lsSql = "GENERAL_DCAAPASSWORD"
        End If

        lsPasswordtxt = gf_GetSettings(Session("cnGlobal"), lsSql, "", False, "", False)
        lsPasswordtxt = DoDecrypt(lsPasswordtxt)

        If txtChangeCurrentPass.Text.ToUpper <> lsPasswordtxt.ToUpper Then
            Alert.Show("You have entered an invalid 'current password'. Please try again", "", False, "", Page.Title)
            txtChangeCurrentPass.Focus()
            Exit Sub
        End If

        ' Only the blank check trims. The new password is encrypted exactly as typed, so " x " is
        ' saved with its spaces.
        If (txtNewPass.Text.Trim = "") Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Password cannot be blank. Please enter a valid password.') </script>")
            txtNewPass.Focus()
            Exit Sub
        Else
            ' On a mismatch both boxes are cleared so the user enters the password twice again.
            If txtNewPass.Text.ToUpper <> txtConfirmPass.Text.ToUpper Then
                Alert.Show("The 'New Password' and 'Confirm New Password' values are not matching.", "", False, "", Page.Title)
                txtNewPass.Text = ""
                txtConfirmPass.Text = ""
                txtNewPass.Focus()
                Exit Sub
            End If
        End If

        ' Only the encrypted form is written, using the same key that was used for the
        ' current-password check.
        lsPasswordtxt = DoEncrypt(txtNewPass.Text)
        gf_WriteSettings(Session("cnGlobal"), lsSql, lsPasswordtxt, False, "", False)

        pnlChangePassword.Visible = False
        pnlOptions.Enabled = True
        pnlSideNavigation.Enabled = True
        pnlTop.Enabled = True

        'Show the Decimal Places
        ddDecNo.Visible = True

        ' The success message is shown on the client only after the write, once the panel is
        ' closed and the other panels are enabled.
        Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalSettings), "Alert Message", "<script language=Javascript>gf_DisplayUpdateAddMessage('Password changed successfully.','MID') </script>")
    End Sub
#End Region



End Class
