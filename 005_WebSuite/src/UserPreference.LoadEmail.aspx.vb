' Fills the e-mail controls on the user preference page from stored settings for the current
' session user. A single method reads each value through gf_GetSettings. It uses the
' OleDbConnection held in Session("cnGlobal") and the upper-cased Session("gs_UserID"), and writes
' each result straight into a text box, check box or drop-down. The password passes through
' DoDecrypt and the message bodies through gf_RemoveRTFFormatting before they are shown. The
' general report fields load before the purchase-order report fields because their text is passed
' into the purchase-order lookups.
Imports System.Data.OleDb
Partial Public Class UserPreference
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every lookup sits in one Try block, so the first exception stops loading and any control
    ''' below it keeps whatever value it already had; the exception is passed to
    ''' gp_LogExceptionHandler and is not rethrown.
    ''' </summary>
    Private Sub fp_GetEMailSettings()
        Try
            ' Check boxes take the returned value through Visual Basic's implicit conversion to
            ' Boolean; this lookup and EMAIL_AUTHENTICATE pass "1" after the key, while most text
            ' fields pass an empty string and the port passes "25".
            chkUseSSL.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USESSL", "1", True, UCase(Session("gs_UserID")), True)
            txtOutGoingMailServer.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(Session("gs_UserID")), True)
            chkUseSMTPServerAuth.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATE", "1", True, UCase(Session("gs_UserID")), True)
            txtYourName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DISPLAYNAME", "", True, UCase(Session("gs_UserID")), True)
            txtEmlFrom.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ADDRESS", "", True, UCase(Session("gs_UserID")), True)
            txtMailCC.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_CCMAILTO", "", True, UCase(Session("gs_UserID")), True)
            txtMailBCC.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_BCCMAILTO", "", True, UCase(Session("gs_UserID")), True)
            txtEmailUserName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USERNAME", "", True, UCase(Session("gs_UserID")), True)
            ' Only this setting goes through DoDecrypt, so the text box shows what DoDecrypt
            ' returns rather than the stored text.
            txtEmailPassword.Text = DoDecrypt(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PASSWORD", "", True, UCase(Session("gs_UserID")), True))
            ' In ASP.NET, setting SelectedValue to a value with no matching list item can raise an
            ' exception, and that would skip every setting below this one.
            ddDeliveryMethod.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DELIVERY", "", True, UCase(Session("gs_UserID")), True)
            txtDirName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DIRNAME", "", True, UCase(Session("gs_UserID")), True)
            txtPortNo.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PORT", "25", True, UCase(Session("gs_UserID")), True)
            ddAuthenticate.SelectedValue = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATION", "", True, UCase(Session("gs_UserID")), True)
            txtInvoiceSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_INV", "", True, UCase(Session("gs_UserID")), True)
            txtInvPDFFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_INV", "", True, UCase(Session("gs_UserID")), True)
            txtJInvPDFFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_JINV", "", True, UCase(Session("gs_UserID")), True)
            ' Message bodies go through gf_RemoveRTFFormatting so the plain text box gets the text
            ' without RTF markup.
            txtInvoiceMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGE", "", True, UCase(Session("gs_UserID")), True))

            txtStatementSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_STMTS", "", True, UCase(Session("gs_UserID")), True)
            txtStatmentPDFName.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_STMTS", "", True, UCase(Session("gs_UserID")), True)
            txtStatementMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGESTATEMENTS", "", True, UCase(Session("gs_UserID")), True))

            txtReportsSubjectG.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_REPORTS", "", True, UCase(Session("gs_UserID")), True)
            txtReportPDFFNameG.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_REPORTS", "", True, UCase(Session("gs_UserID")), True)
            txtReportMessageG.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGEREPORTS", "", True, UCase(Session("gs_UserID")), True))


            ' The general report subject, attachment name and message loaded above are passed here
            ' instead of an empty string, so these three purchase-order lookups depend on running
            ' after those lines.
            txtReportsSubjectPO.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_REPORTS_PO", txtReportsSubjectG.Text, True, UCase(Session("gs_UserID")), True)
            txtReportPDFFNamePO.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_ATTACHMENT_REPORTS_PO", txtReportPDFFNameG.Text, True, UCase(Session("gs_UserID")), True)
            txtReportMessagePO.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGEREPORTS_PO", txtReportMessageG.Text, True, UCase(Session("gs_UserID")), True))


            txtPaymentRSubject.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SUBJECT_PAYMENTRECEIPT", "", True, UCase(Session("gs_UserID")), True)


            txtPaymentRMessage.Text = gf_RemoveRTFFormatting(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_MESSAGE_PAYMENTRECEIPT", "", True, UCase(Session("gs_UserID")), True))

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
End Class
