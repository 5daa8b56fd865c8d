Imports System.Data.OleDb
Imports System.Reflection
Imports System.IO.Compression
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Collections.ArrayList
Imports System.Web.HttpApplication
Imports System.Web.Security
Imports System.Web.Caching
Imports System.Web.SessionState

Partial Public Module mdlReports

#Region "Send Email Report"

    Private Function fp_SendSMTPMail(ByVal pRpt As ArrayList, _
                                            ByVal pFormat As String, ByVal pMailArray() As String, _
                                            Optional ByRef pUserAttachment As ArrayList = Nothing, _
                                            Optional ByRef pIsGlobalSMTP As Boolean = False, _
                                            Optional ByRef pAttachmentName As String = "", _
                                            Optional ByVal pInvNum As String = "") As Boolean
        Dim FileLocation As String
        Dim crDiskfileDestinationOptions As CrystalDecisions.Shared.DiskFileDestinationOptions = ExportOptions.CreateDiskFileDestinationOptions()
        Dim crExcelFormatOpts As CrystalDecisions.Shared.ExcelFormatOptions
        Dim crExportOpts As New CrystalDecisions.Shared.ExportOptions()
        Dim FilePath As String = ""
        Dim crPDFFormatOpts As CrystalDecisions.Shared.PdfFormatOptions
        Dim crWordFormatOpts As CrystalDecisions.Shared.PdfRtfWordFormatOptions
        Dim FolderPath As String
        Dim mailAttachment As System.Net.Mail.Attachment
        Dim AttachmentCollection As ArrayList
        Dim mailClient As System.Net.Mail.SmtpClient
        Dim mailMessage As System.Net.Mail.MailMessage

        Dim Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strTemp As String
        Dim enuReport As System.Collections.IEnumerator
        Dim SmtpHost As String
        Dim Appname As String
        Dim Recipients As String()
        Dim tempUserID As String
        Dim ExportedFiles As New ArrayList
        Dim ReportFailed As Boolean = False

        Dim cnGlobal As OleDbConnection = CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
        Dim sSettingName As String = "GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS"
        Dim UpEnabled As Boolean = gf_GetSettings(cnGlobal, sSettingName, "0", False, "", False)
        AttachmentCollection = Nothing
        FolderPath = gf_GetReportExportsPhysicalFolderPath(True)
        mailClient = New System.Net.Mail.SmtpClient
        mailMessage = New System.Net.Mail.MailMessage
        mailAttachment = Nothing

        'Loop through the report documents.  There may be more than one.
        enuReport = pRpt.GetEnumerator
        Do While enuReport.MoveNext = True
            Report = CType(enuReport.Current, CrystalDecisions.CrystalReports.Engine.ReportDocument)
            Try

                'If needed, create the path.
                If Not System.IO.Directory.Exists(FolderPath) Then
                    System.IO.Directory.CreateDirectory(FolderPath)
                End If

                'Set up the report path.
                strTemp = ""
                'Build the report type.
                If pAttachmentName = "" Then
                    strTemp = Report.FileName.Substring(Report.FileName.LastIndexOf("\") + 1, Report.FileName.LastIndexOf(".") - 1 - Report.FileName.LastIndexOf("\"))
                Else
                    strTemp = pAttachmentName
                End If

                If Not System.Web.HttpContext.Current.Session("EmailNoPreview") Is Nothing Then
                    If System.Web.HttpContext.Current.Session("EmailNoPreview") = True Then
                        Dim delim() As String
                        delim = {"AND"}
                        If Report.RecordSelectionFormula.ToUpper.Split(delim, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then

                            If Report.RecordSelectionFormula.ToUpper.Split(delim, StringSplitOptions.RemoveEmptyEntries)(0).Split("="c).Length > 1 Then

                                pInvNum = Report.RecordSelectionFormula.ToUpper.Split(delim, StringSplitOptions.RemoveEmptyEntries)(0).Split("="c)(1)
                            End If
                        End If
                        strTemp = strTemp & pInvNum.Replace(" ", "").Replace("'", "")
                    End If
                End If

                If pFormat = "PDF" Then
                    FilePath = FolderPath & "\" & strTemp & ".pdf"
                    FilePath = FilePath.Replace("\\", "\")

                    crPDFFormatOpts = ExportOptions.CreatePdfFormatOptions

                    'This code block will land onto a file instead of into a memory block.
                    crDiskfileDestinationOptions.DiskFileName = FilePath

                    'Output the report to file.
                    crExportOpts.ExportDestinationOptions = crDiskfileDestinationOptions
                    crExportOpts.ExportDestinationType = ExportDestinationType.DiskFile
                    crExportOpts.ExportFormatType = ExportFormatType.PortableDocFormat

                ElseIf pFormat = "EXCEL" Then
                    FilePath = FolderPath & "\" & strTemp & ".xls"
                    crExcelFormatOpts = ExportOptions.CreateExcelFormatOptions

                    'The export options.
                    'This code block will land onto a file instead of into a memory block.
                    crDiskfileDestinationOptions.DiskFileName = FilePath

                    'Output the report to file.
                    crExportOpts.ExportDestinationOptions = crDiskfileDestinationOptions
                    crExportOpts.ExportDestinationType = ExportDestinationType.DiskFile
                    crExportOpts.ExportFormatType = ExportFormatType.Excel

                Else
                    'Else condition is always default for Word format here. Because, at Email preview window only we have Word format option.
                    FilePath = FolderPath & "\" & strTemp & ".doc"

                    crWordFormatOpts = ExportOptions.CreatePdfRtfWordFormatOptions
                    'The export options.
                    'This code block will land onto a file instead of into a memory block.
                    crDiskfileDestinationOptions.DiskFileName = FilePath

                    'Output the report to file.
                    crExportOpts.ExportDestinationOptions = crDiskfileDestinationOptions
                    crExportOpts.ExportDestinationType = ExportDestinationType.DiskFile
                    crExportOpts.ExportFormatType = ExportFormatType.WordForWindows

                End If

                If IsFileLocked(FilePath) = False Then
                    Report.Export(crExportOpts)
                    ExportedFiles.Add(FilePath)
                End If

                ' Create the attachment object with the file path passed to the routine with the report object.
                mailAttachment = New System.Net.Mail.Attachment(FilePath)

                'Append the report to the mail message if needed.
                Try
                    mailMessage.Attachments.Add(mailAttachment)
                Catch ex1 As Exception
                    'Ignore

                End Try
                If pInvNum <> "" Then
                    AttachmentCollection = gf_BuildAttachments_SWP(pInvNum)
                End If

                If AttachmentCollection IsNot Nothing Then
                    'Loop through all our document attachments placing each in a zip file.
                    Dim cnGlobal1 As OleDbConnection = CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)
                    Dim sSettingName1 As String = "GENERAL_SEND_INVOICE_ATTACHMENT_AS_SINGLE_FILE"
                    Dim MultipleInvoicesEnabled As Boolean = gf_GetSettings(cnGlobal1, sSettingName1, "-1", False, "", False)

                    'Support multiple invoice attachments as a zip file.
                    'Open zip file special for multiple invoices
                    Dim invArchive As IO.Compression.ZipArchive = Nothing
                    Dim strZipPath As String = gf_GetReportExportsPhysicalFolderPath(True) & "\\" & "Attachments_" & Guid.NewGuid().ToString("N") & ".zip"
                    If MultipleInvoicesEnabled Then invArchive = gf_PrepareArchive(strZipPath)
                    For i As Integer = 0 To AttachmentCollection.Count - 1

                        Try
                            Dim Attachment As New System.Net.Mail.Attachment(AttachmentCollection(i))

                            If MultipleInvoicesEnabled Then
                                Attachment.Dispose()
                                invArchive.CreateEntryFromFile(AttachmentCollection(i), Attachment.Name)
                            Else
                                mailMessage.Attachments.Add(Attachment)
                            End If

                        Catch ex2 As Exception
                            'Skip files that cannot be attached.
                        End Try
                    Next
                    If MultipleInvoicesEnabled Then
                        invArchive.Dispose()
                        ExportedFiles.Add(strZipPath)
                        Dim mailAttachmentA As New System.Net.Mail.Attachment(strZipPath)
                        mailAttachmentA.Name = "Attachments.zip"
                        mailMessage.Attachments.Add(mailAttachmentA)
                    End If
                End If

            Catch ex1 As Exception
                fp_SendSMTPMail = False
                ReportFailed = True
            Finally
                If Report IsNot Nothing Then
                    Report.Close()
                    Report.Dispose()
                End If
            End Try
        Loop


        'Set up the email.
        Try
            If ReportFailed Then Return False

            'Validate the email address.
            If pMailArray(0).ToString().IndexOf(",") > -1 Then
                Recipients = pMailArray(0).Split(CType(",".Trim, Char))
            ElseIf pMailArray(0).ToString().IndexOf(";") > -1 Then
                Recipients = pMailArray(0).Split(CType(";".Trim, Char))
            End If

            If Not Recipients Is Nothing Then
                If Recipients.Length > 1 Then
                    For Each Recipient As String In Recipients
                        mailMessage.To.Add(New System.Net.Mail.MailAddress(Recipient))
                    Next
                End If
            Else
                mailMessage.To.Add(pMailArray(0))
            End If

            'Use 'Multiple Invoices Attached' text instead of the invoice number.
            If pRpt.Count > 1 Then
                pMailArray(2) = "Multiple Invoices Attached"
            End If

            'CC List.
            If Not pMailArray(1) = "" Then
                mailMessage.CC.Add(pMailArray(1))
            End If

            'Subject of the email.
            If Not pMailArray(2) = "" Then
                mailMessage.Subject = pMailArray(2)
            End If

            'Email body.
            If Not pMailArray(3) = "" Then
                mailMessage.Body = CRTF2Text(pMailArray(3))
            End If

            'SP-745 pMailArray(3) sometimes has carriage returns
            If Not mailMessage.Body Is Nothing Then
                mailMessage.Body = mailMessage.Body.Replace(vbCr, "<br />").Replace(Environment.NewLine, "<br />")
            End If


            If Not HttpContext.Current.Session("UrlEmail_SWP") Is Nothing Then
                If HttpContext.Current.Session("UrlEmail_SWP") <> "" Then
                    mailMessage.Body += HttpContext.Current.Session("UrlEmail_SWP")
                    HttpContext.Current.Session("UrlEmail_SWP") = ""
                End If
            End If


            'BCC List.
            If Not pMailArray(4) = "" Then
                mailMessage.Bcc.Add(pMailArray(4))
            End If


            If pUserAttachment IsNot Nothing Then
                For Each attchmnt As String In pUserAttachment
                    'Instantiate an Attachment object.
                    Dim oAttchmnt As New System.Net.Mail.Attachment(attchmnt)

                    'Attach to the e-mail message.
                    mailMessage.Attachments.Add(oAttchmnt)
                Next
            End If

            'Select SMTP Server.
            tempUserID = HttpContext.Current.Session("gs_UserID")

            If Not pIsGlobalSMTP Then
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER ", "", False, tempUserID, False)
            Else
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER ", "", False, "", False)
            End If

            If UpEnabled = True Then
                'Pass setting from Web.config
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)


            End If
            'Check if there is anything in the server settings.  If not make other tests.
            If Not SmtpHost.Trim = "" Then
                'OK. SMTP Server is configured properly. Send the email with
                'app server settings.
                mailClient.Host = SmtpHost

                'Check for UserName first. If Username is empty, dont check FROM,
                'Password fields, since they are only required if Login name is provided.

                If Not pIsGlobalSMTP Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPUSERNAME", "", False, tempUserID, False)
                Else
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPUSERNAME", "", False, "", False)
                End If

            Else

                ' BM976 - Check with SMTP Servers, which one is set as ON and send from that Server
                'First Check with GlobalSMTP
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
                If UpEnabled = True Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                End If

                If Not SmtpHost.Trim = "" Then
                    mailClient.Host = SmtpHost
                    tempUserID = ""
                Else
                    Return False
                End If

            End If

            'Cannot proceed if there is no from information.

            If Not pIsGlobalSMTP Then
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_FROM", "", False, "", False)

            Else
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_FROM", "", False, "", False)
            End If

            If UpEnabled = True Then
                'Pass setting from Web.config
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_ADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
            End If

            If SmtpHost.Trim = "" Then
                Return False
            End If
            'Set up the message.
            mailMessage.From = New System.Net.Mail.MailAddress(SmtpHost)
            mailMessage.IsBodyHtml = True

            'Address the email.
            'Check for SMTP Host first. If SMTP host is empty, dont check Port, use SSL
            'fields, since they are only required if SMTP Host is available.
            'Check if there is anything in the server settings.  If not make other tests.

            If Not pIsGlobalSMTP Then
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, tempUserID, False)
            Else
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)

            End If

            If UpEnabled = True Then
                'Pass setting from Web.config
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
            End If

            If Not SmtpHost.Trim = "" Then
                'OK. SMTP Server is configured properly. Send the email with 
                'app server settings.
                mailClient.Host = SmtpHost

            Else
                Return False
            End If


            mailClient.UseDefaultCredentials = False


            'Read the SMTP authentication setting.
            If Not pIsGlobalSMTP Then
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, tempUserID, False)
            Else
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)
            End If

            If UpEnabled = True Then
                'Disable SMTP Authentication for web up
                SmtpHost = ""
            End If

            'Enabling the SMTP settings when no value is set
            If SmtpHost.Trim = "" Then
                SmtpHost = True
            End If

            'Enabling SMTP Setting
            If Not SmtpHost = "" AndAlso CBool(SmtpHost) Then

                'Check for SMTP Host.
                'In .NET 2.0, there is only one property - SMTP Server
                'Property on the server has both of these merged. So check for Host property and set only if we get a value.  If not, use server value.


                If Not pIsGlobalSMTP Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, tempUserID, False)
                Else
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
                End If

                If UpEnabled = True Then
                    'Pass setting from Web.config
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)

                End If

                If Not SmtpHost = "" Then
                    mailClient.Host = SmtpHost
                    FileLocation = SmtpHost
                End If

                If Not pIsGlobalSMTP Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPPORTNO", "", False, tempUserID, False)
                Else
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPPORTNO", "", False, "", False)
                End If

                If UpEnabled = True Then
                    'Pass setting from Web.config
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_PORT", "25", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                End If

                If Not SmtpHost = "" Then
                    mailClient.Port = CInt(SmtpHost)
                    Appname = SmtpHost
                End If ''End 'SMTP Port

                If Not pIsGlobalSMTP Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPDELIVERYMETHOD", "", False, tempUserID, False)
                Else
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPDELIVERYMETHOD", "", False, "", False)
                End If

                If UpEnabled = True Then
                    'Pass setting from Web.config
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_DELIVERY", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                End If
                'Assign these three properties together so that the values are not rewritten 
                If Not SmtpHost = "" Then
                    Dim strTempBuf As String = UCase(SmtpHost)
                    Select Case (strTempBuf)
                        Case "1", "NETWORK"
                            mailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network

                        Case "2", "SPECIFIED PICKUP DIRECTORY"
                            If Not pIsGlobalSMTP Then
                                mailClient.PickupDirectoryLocation = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPPICKUPDIRNAME", "", False, tempUserID, False)
                            Else
                                mailClient.PickupDirectoryLocation = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPPICKUPDIRNAME", "", False, "", False)
                            End If
                            mailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory

                            'e.g. Set c:\slt\etc
                        Case "3", "PICK FROM IIS"
                            mailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                        Case Else
                            mailClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
                    End Select

                End If


                If Not pIsGlobalSMTP Then
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, tempUserID, False)

                Else
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)
                End If

                If UpEnabled = True Then
                    'Pass setting from Web.config
                    SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATION", "", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
                End If
                'Setting permission levels based on the value retrieved from the DB
                If Not SmtpHost = "" Then
                    Dim objCredTemp As New Net.NetworkCredential
                    Dim TempAuthType As String
                    Dim TempAttachFilePath As String
                    Dim strTempBuf As String = UCase(SmtpHost)


                    Select Case (strTempBuf)

                        Case "1", "ANONYMOUS"
                            mailClient.UseDefaultCredentials = False

                        Case "3", "NTLM"
                            TempAuthType = ""
                            TempAttachFilePath = ""
                            'Use System user name which is running this service, unless a login is saved.  
                            'This is set in the folder properties and the NT user must have access rights.
                            mailClient.UseDefaultCredentials = True
                            'Moving these two settings up from lower section.  
                            'Ignore the Authentication setting.
                            If Not pIsGlobalSMTP Then
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpLoginID", "", False, tempUserID, False)

                            Else
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)
                            End If

                            If Not SmtpHost = "" Then
                                objCredTemp.UserName = SmtpHost
                            End If
                            If Not pIsGlobalSMTP Then
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpPassword", "", False, tempUserID, False)

                            Else
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)

                            End If
                            If Not SmtpHost = "" Then
                                objCredTemp.Password = DoDecrypt(SmtpHost)
                            End If
                            If Not objCredTemp.UserName = "" Then mailClient.Credentials = objCredTemp

                        Case Else
                            mailClient.UseDefaultCredentials = False

                            'USE SMTP username & password from App. Server Settings
                            'for authentication. If this is not set or if that fails, return without sending.
                            'Note that we come here only if the authentication is requied for SMTP.
                            If Not pIsGlobalSMTP Then
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpLoginID", "", False, tempUserID, False)

                            Else
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)

                            End If
                            If Not SmtpHost = "" Then
                                objCredTemp.UserName = SmtpHost

                            End If
                            If Not pIsGlobalSMTP Then
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpPassword", "", False, tempUserID, False)

                            Else
                                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)

                            End If
                            If Not SmtpHost = "" Then
                                objCredTemp.Password = DoDecrypt(SmtpHost)
                            End If
                            mailClient.Credentials = objCredTemp
                    End Select

                End If 'End Authtype .

            End If 'End SMTP Host.

            'Check if SSL is to be used.
            If Not pIsGlobalSMTP Then
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPUSESSL", "", False, tempUserID, False)

            Else
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("CnGlobal"), OleDbConnection), "SMTPUSESSL", "", False, "", False)

            End If
            If UpEnabled = True Then
                'Pass setting from Web.config
                SmtpHost = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "EMAIL_USESSL", "1", True, UCase(HttpContext.Current.Session("gs_UserID")), True)
            End If

            mailClient.EnableSsl = (Not SmtpHost.Trim = "" AndAlso CBool(SmtpHost))

            'Finally send the email.
            Try
                mailClient.Send(mailMessage)
                fp_SendSMTPMail = True

                WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString(), "Email", "Email Send To", pMailArray(0))
                'Confirm message out.... 
                Dim pageHandler As Page = TryCast(Web.HttpContext.Current.Handler, Page)
                pageHandler.ClientScript.RegisterClientScriptBlock(pageHandler.GetType(), "Info!", "<script language=Javascript> CheckAfterSends(window,'" & HttpUtility.JavaScriptStringEncode(pMailArray(0)) & "');</script>")
            Catch ex As Exception
                If Not pIsGlobalSMTP Then
                    fp_SendSMTPMail = False

                End If
            End Try

        Catch ex As Exception
            fp_SendSMTPMail = False
        Finally

            Try
                mailMessage.Dispose()
                If Not mailAttachment Is Nothing Then mailAttachment.Dispose()
                For Each ExportedFile As String In ExportedFiles
                    If IO.File.Exists(ExportedFile) Then IO.File.Delete(ExportedFile)
                Next
                If IO.File.Exists(FilePath) Then Kill(FilePath)
                System.IO.Directory.Delete(FolderPath) ''To remove the empty folder

            Catch ex As Exception

            End Try
        End Try

    End Function

#End Region

End Module
