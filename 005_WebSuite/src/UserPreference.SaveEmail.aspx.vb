' Saves a user's e-mail preferences from the page's form controls into per-user settings storage,
' one key at a time. The single method reads the user ID and a shared OleDb connection from
' session state. It then calls gf_WriteSettings for each key in a fixed order, starting with a
' flag key and ending with the payment receipt texts. The result of every write is folded into one
' Boolean, and only a failed write or an exception produces a message for the user; success is
' silent.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports VB = Microsoft.VisualBasic
Partial Public Class UserPreference
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Writes each e-mail setting as its own gf_WriteSettings call under the upper-cased session
    ''' user ID. Any exception ends the sequence, and calls that already ran are not undone here, so
    ''' a failure can leave some keys new and others old; the user is told when one was not written.
    ''' </summary>
    Private Sub fp_SaveEMailSettings()
        ' Starts True and stays True only while every write returns True; one False result makes
        ' it False for the rest of the method, since And never turns False back into True.
        Dim lb_Saved As Boolean = True
        Try
            With Me
                ' The connection is taken from session under "cnGlobal" and assigned to an
                ' OleDbConnection; each later write re-reads it, so every call receives whatever
                ' object the session holds at that moment.
                Dim lo_Connection As OleDbConnection = Session("cnGlobal")
                ' VB's And, unlike AndAlso, evaluates both sides, so gf_WriteSettings still runs
                ' after an earlier write returned False. For example, if the third write fails,
                ' lb_Saved becomes False and the remaining keys are still written. This flag key
                ' goes first with a constant "1", whatever the form holds.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SETTINGS", "1", True, UCase(Session.Item("gs_UserID")), True)
                ' Checkbox state is stored as the text "1" or "0" rather than as a Boolean;
                ' EMAIL_AUTHENTICATE below uses the same mapping.
                If .chkUseSSL.Checked = True Then
                    lo_Connection = Session("cnGlobal")
                    lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_USESSL", "1", True, UCase(Session.Item("gs_UserID")), True)
                Else
                    lo_Connection = Session("cnGlobal")
                    lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_USESSL", "0", True, UCase(Session.Item("gs_UserID")), True)
                End If
                lo_Connection = Session("cnGlobal")
                ' Text boxes are stored as typed, with no trimming or validation here; the port
                ' number, for instance, is written as text and is not checked to be numeric.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SMTPSERVERADDRESS", .txtOutGoingMailServer.Text, True, UCase(Session.Item("gs_UserID")), True)
                If .chkUseSMTPServerAuth.Checked = True Then
                    lo_Connection = Session("cnGlobal")
                    lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_AUTHENTICATE", "1", True, UCase(Session.Item("gs_UserID")), True)
                Else
                    lo_Connection = Session("cnGlobal")
                    lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_AUTHENTICATE", "0", True, UCase(Session.Item("gs_UserID")), True)
                End If
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_DISPLAYNAME", .txtYourName.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ADDRESS", .txtEmlFrom.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_CCMAILTO", .txtMailCC.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_BCCMAILTO", .txtMailBCC.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_USERNAME", .txtEmailUserName.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                ' Only the password is passed through DoEncrypt before writing; every other value
                ' is stored exactly as it appears on the page.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_PASSWORD", DoEncrypt(.txtEmailPassword.Text), True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                ' Drop-down lists contribute their SelectedValue rather than the visible text, so
                ' the stored value follows the list items' values.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_DELIVERY", .ddDeliveryMethod.SelectedValue, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_DIRNAME", .txtDirName.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_PORT", .txtPortNo.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_AUTHENTICATION", .ddAuthenticate.SelectedValue, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SUBJECT_INV", .txtInvoiceSubject.Text, True, UCase(Session.Item("gs_UserID")), True)


                lo_Connection = Session("cnGlobal")
                ' Invoices have two attachment-name keys, EMAIL_ATTACHMENT_INV and
                ' EMAIL_ATTACHMENT_JINV, each read from its own text box, while they share one
                ' subject and one message key.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ATTACHMENT_INV", .txtInvPDFFName.Text, True, UCase(Session.Item("gs_UserID")), True)

                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ATTACHMENT_JINV", .txtJInvPDFFName.Text, True, UCase(Session.Item("gs_UserID")), True)

                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_MESSAGE", .txtInvoiceMessage.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SUBJECT_STMTS", .txtStatementSubject.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ATTACHMENT_STMTS", .txtStatmentPDFName.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_MESSAGESTATEMENTS", .txtStatementMessage.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SUBJECT_REPORTS", .txtReportsSubjectG.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ATTACHMENT_REPORTS", .txtReportPDFFNameG.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_MESSAGEREPORTS", .txtReportMessageG.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                ' The _PO keys repeat the subject, attachment and message trio for a second report
                ' group, each value read from its own set of text boxes.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SUBJECT_REPORTS_PO", .txtReportsSubjectPO.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_ATTACHMENT_REPORTS_PO", .txtReportPDFFNamePO.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_MESSAGEREPORTS_PO", .txtReportMessagePO.Text, True, UCase(Session.Item("gs_UserID")), True)

                lo_Connection = Session("cnGlobal")
                ' The payment receipt writes only a subject and a message; it has no attachment
                ' key.
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_SUBJECT_PAYMENTRECEIPT", .txtPaymentRSubject.Text, True, UCase(Session.Item("gs_UserID")), True)
                lo_Connection = Session("cnGlobal")
                lb_Saved = lb_Saved And gf_WriteSettings(lo_Connection, "EMAIL_MESSAGE_PAYMENTRECEIPT", .txtPaymentRMessage.Text, True, UCase(Session.Item("gs_UserID")), True)
            End With
        Catch ex As Exception
            ' The exception is logged and the user is told that the save stopped partway.
            gp_LogExceptionHandler(ex, False, "")
            ' Setting False here makes the alert below appear even when every write before the
            ' exception returned True.
            lb_Saved = False
        End Try
        ' The alert is the only feedback; when all writes succeed nothing is shown, and the caller
        ' receives no result either way.
        If Not lb_Saved Then Alert.Show("E-mail settings were not all saved.", "", False, "", Page.Title)
    End Sub

End Class
