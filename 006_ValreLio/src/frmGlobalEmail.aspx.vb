Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.CrystalReports
Imports System.Convert
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports CrystalDecisions.Shared

Partial Public Class GlobalEmail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds "PDF", "EXCEL" or "WORD", set from the EmailType query value on the first load only.
    ''' fp_CreateReportAttachment maps it to a file extension and to a Crystal export format.
    ''' Because it is an instance field, it starts empty again on every request.
    ''' </summary>
    Private f_EmailFormat As String
    ''' <summary>
    ''' Holds the report taken from session, either under the key passed as ReportDoc or under
    ''' "RptInEmail". In single-report mode it is queued into g_ReportObject so the export loop
    ''' handles it like any batch report.
    ''' </summary>
    Private f_ReportObj As ReportDocument
    ''' <summary>
    ''' Holds the attachment base names, without extension, that fp_SetCustomSubjectAndAttachments
    ''' collects in batch mode, one per report and in report order. fp_CreateReportAttachment reads
    ''' them back in that same order. They are cleared after sending and on cancel.
    ''' </summary>
    Public f_AttachmentName As New ArrayList
    ''' <summary>
    ''' Holds the most recent Attachment opened on an exported report file. Each one is also kept in
    ''' the session attachment list, which is what fp_SendMail attaches and later disposes.
    ''' </summary>
    Private lObjAttachment As System.Net.Mail.Attachment = Nothing


#Region " Form Events"
    ''' <summary>
    ''' Page_Load runs in three phases. A confirmation postback with hid_f = "1" rebuilds the
    ''' recipients and adds linked files. An ExportFile request only streams a file back. A first
    ''' load fills recipients, subject and message, sets up client scripts, picks subject and
    ''' attachment names, and exports the report files that fp_SendMail will attach.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' File names that mark statement reports. They choose the statements message setting
        ' below, and they are passed to fp_SetCustomSubjectAndAttachments, which sorts this array
        ' in place before searching it.
        Dim lReportArray() As String = {"Statement(by project).rpt", "Statement(by project) Complete.rpt", "Statement(by client).rpt", "Statement(by client) Complete.rpt", "Statement(detail).rpt"}

        ' hid_f is the hidden field that the client-side confirm fills, raised by
        ' fp_Build_Automatic_Attachments or fp_Build_Automatic_BatchAttachments. The value "1"
        ' means the user agreed to attach the linked files, so recipients, subject and the zip
        ' default are rebuilt before those files are added.
        If Request.Form("hid_f") <> Nothing Then
            If Request.Form("hid_f") = "1" Then
                chkSendInvAttachmentAsZip.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("GENERAL_SEND_INVOICE_ATTACHMENT_AS_SINGLE_FILE"), "-1", False, "", False)

                ' The EmailTo parameter is trimmed and given a trailing separator, so the user can
                ' type further addresses straight after it.
                txtTo.Text = fp_BuildEmailString(IIf(Not Request.Params("EmailTo") Is Nothing, Request.Params("EmailTo").Trim, ""))

                Dim lsCCAddress As String
                Dim lsBCCAddress As String
                ' Global CC and BCC addresses are always used on this confirmation path, whatever
                ' the user-level override setting says.
                lsCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_CC", "", False, "", False)
                If lsCCAddress <> "" Then
                    txtCC.Text = fp_BuildEmailString(lsCCAddress)
                End If

                lsBCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_BCC", "", False, "", False)
                If lsBCCAddress <> "" Then
                    txtBCC.Text = fp_BuildEmailString(lsBCCAddress)
                End If

                txtSubject.Text = IIf(Not Request.Params("pSubject") Is Nothing, Request.Params("pSubject").Trim, "")

                ' This marks the form as posted; the same field is set again a few lines below for
                ' pages that continue past this block.
                hdnFormPosted.Value = "True"
                'set message body
                If ViewState("MessageBody") <> "" Then
                    txtMessage.Text = ViewState("MessageBody")
                End If

                ' In batch mode an empty invoice number makes fp_Build_Automatic_Attachments query
                ' the invoice list held in ViewState, and the load continues. In single-invoice
                ' mode the Exit Sub ends the load here, so no report is exported again on this
                ' postback.
                If Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True Then
                    fp_Build_Automatic_Attachments("", txtAttachment)
                Else
                    fp_Build_Automatic_Attachments(Request.Params("pInvNumber"), txtAttachment)
                    Exit Sub
                End If
            End If
        End If

        'Code added to remove Aspx from Content Page
        If Request.Url.LocalPath.Contains("ContextReportLanding.aspx") Then
            hdnFormPosted.Value = "False"
        Else
            hdnFormPosted.Value = "True"
        End If

        ' The download links built in fp_CreateReportAttachment point back to this page with
        ' ExportFile set. fp_DownloadReportExport streams the file and ends the response, so
        ' nothing below runs for those requests.
        If Request.QueryString("ExportFile") <> Nothing Then
            'Used to download report's export.
            fp_DownloadReportExport(Request.QueryString("ExportFile"), Request.QueryString("ExportType"), Request.QueryString("FileName"))
            Exit Sub
        End If

        If Not IsPostBack Then
            ' The banner is written and flushed before the slow export so the browser shows it at
            ' once. The scripts registered at the end of the first load hide it again. The session
            ' flag suppresses the banner when another page already shows one.
            If Session("LoadingDivPresent") Is Nothing OrElse Session("LoadingDivPresent") = False Then
                Response.Write("<center><div id='LoadingDiv'  Style='top:100px;background-color: #6E9B2B;color: White;font-size: large;border: dotted 1px White;padding: 9px;margin-left: auto;margin-right: auto;'> Processing Request... Please Wait! </div></center>")
                Response.Flush()
            End If

            txtSubject.Text = Request.QueryString("EasyName")

            If Request.QueryString("FullFileName") <> Nothing Then

                ' The message setting is chosen by the report file name after the last backslash.
                ' A ".RPC" name takes "<USER>_EMAIL_MESSAGE". An exact, case-sensitive match in
                ' lReportArray takes "_EMAIL_MESSAGESTATEMENTS", and anything else takes
                ' "_EMAIL_MESSAGEREPORTS". For example, "C:\Reports\Statement(by client).rpt"
                ' gives "Statement(by client).rpt", which matches the statements message.
                If Request.QueryString("FullFileName").Substring(Request.QueryString("FullFileName").LastIndexOf("\") + 1).ToUpper.EndsWith(".RPC") Then
                    txtMessage.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_EMAIL_MESSAGE", "", True, "", False)
                ElseIf Array.IndexOf(lReportArray, Request.QueryString("FullFileName").Substring(Request.QueryString("FullFileName").LastIndexOf("\") + 1)) > -1 Then
                    txtMessage.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_EMAIL_MESSAGESTATEMENTS", "", True, "", False)
                Else
                    txtMessage.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), UCase(Session("gs_UserID")) & "_EMAIL_MESSAGEREPORTS", "", True, "", False)
                End If
            End If

            ' The suggestion table is stored under the session key "EmailSuggestions", the same
            ' name that the PreRender handler passes to the client-side GetItems lookup.
            fp_FillEmailSuggestions()

            If txtMessage.Text <> "" Then
                ' A non-empty stored message is passed through CRTF2Text before it is shown in the
                ' text box.
                txtMessage.Text = CRTF2Text(txtMessage.Text)
            End If

            ' On the client, CheckBeforeSend runs first. The postback is cancelled when both To
            ' and CC are empty; otherwise callValidateEmails decides whether the send goes ahead.
            lnkSend.Attributes.Add("onclick", "JavaScript:CheckBeforeSend(); if (document.getElementById('txtTo').value=='' && document.getElementById('txtCC').value=='') { return false; } return callValidateEmails(); ")

            lnkCancel.Attributes.Add("onclick", "javascript:window.close();")

            Dim lsClientScript As String

            ' Opens the upload page in a small fixed-size popup and returns false so the link
            ' itself does not post back. On a later postback, the branch below reads
            ' AttachmentTempName to add the uploaded file.
            lsClientScript = "JavaScript:var Nwnd= window.open('../FileAttach/UploadFile.aspx?ID=&Type=EMAIL'"
            lsClientScript &= ",'FileUpload',"
            lsClientScript &= "'status=0,top=200,left=300,toolbar=0,scrollbars=0,resizable=0,width=460, "
            lsClientScript &= "Height = 220 '); Nwnd.focus();return false;"
            lnkAttach.Attributes.Add("onclick", lsClientScript)

            ' The invoice number becomes a suffix on the session key for the dynamic attachment
            ' checkboxes, so email windows for different invoices keep separate lists. The list is
            ' reset on each first load so a stale list from an earlier window does not carry over.
            ViewState("UniqueKeyInvoice") = ""
            If Not IsNothing(Request.Params("pInvNumber")) Then
                ViewState("UniqueKeyInvoice") = Request.Params("pInvNumber")
            End If

            Session.Item("DynamicControls" & ViewState("UniqueKeyInvoice")) = Nothing

            ' When this setting is on, CC and BCC come from the current user's preferences;
            ' otherwise they come from global SMTP settings. fp_SendMail makes the same choice for
            ' the server, port, delivery, authentication and SSL.
            Dim lbOverrideEmailSettingForGS As Boolean = gf_GetSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), CStr("GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS"), "0", False, "", False)

            Dim SendCCAddress As String = ""
            Dim SendBCCAddress As String = ""

            If lbOverrideEmailSettingForGS Then  'Code Added for  Email Settings at user level

                SendCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_CCMAILTO", "", True, UCase(Session("gs_UserID")), True)
                If SendCCAddress <> "" Then
                    txtCC.Text = fp_BuildEmailString(SendCCAddress)
                End If
                SendBCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_BCCMAILTO", "", True, UCase(Session("gs_UserID")), True)
                If SendBCCAddress <> "" Then
                    txtBCC.Text = fp_BuildEmailString(SendBCCAddress)
                End If
            Else
                SendCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_CC", "", False, "", False)
                If SendCCAddress <> "" Then
                    txtCC.Text = fp_BuildEmailString(SendCCAddress)
                End If

                SendBCCAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTP_EMAIL_BCC", "", False, "", False)
                If SendBCCAddress <> "" Then
                    txtBCC.Text = fp_BuildEmailString(SendBCCAddress)
                End If
            End If

            ' The zip checkbox default comes from a global setting; fp_SendMail reads the box to
            ' decide whether user attachments are zipped.
            chkSendInvAttachmentAsZip.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("GENERAL_SEND_INVOICE_ATTACHMENT_AS_SINGLE_FILE"), "-1", False, "", False)

        Else
            ' fp_AddAttachments expects "%2F" between the folder and the file name. For example,
            ' LinkedFilePath "D:\Files\" and the field value "x/y/a.pdf" give "D:\Files%2Fa.pdf",
            ' which becomes a checkbox labelled "a.pdf" whose tooltip path is "D:\Files\a.pdf".
            If Me.AttachmentTempName.Value <> "" Then
                ' The upload page saves into the attachments folder (LinkedFilePath): only the file name is taken from the field.
                fp_AddAttachments((Session("LinkedFilePath") & "").TrimEnd("\"c) & "%2F" & Path.GetFileName(Me.AttachmentTempName.Value.Replace("%2F", "/").Replace("\", "/")))
            End If
        End If

        'Below is for Crystal Report, It was not there before and does not need to be there unless from Crystal Report
        If Not Page.IsPostBack Then
            ' EmailType 0, 1 and 2 select PDF, Excel and Word. In single-report mode the
            ' attachment box shows FileName plus the matching extension. In batch mode
            ' fp_SetCustomSubjectAndAttachments fills that box with a count summary instead.
            If Request.QueryString("EmailType") IsNot Nothing Then
                Select Case Request.QueryString("EmailType")
                    Case "0"
                        f_EmailFormat = "PDF"
                        If gbAttachInvtoSingleEmail = False Then
                            txtAttachment.Text = String.Concat(Request.QueryString("FileName"), ".pdf")
                        End If
                    Case "1"
                        f_EmailFormat = "EXCEL"
                        If gbAttachInvtoSingleEmail = False Then
                            txtAttachment.Text = String.Concat(Request.QueryString("FileName"), ".xls")
                        End If
                    Case "2"
                        f_EmailFormat = "WORD"
                        If gbAttachInvtoSingleEmail = False Then
                            txtAttachment.Text = String.Concat(Request.QueryString("FileName"), ".doc")
                        End If
                End Select
            End If

            If (gbAttachInvtoSingleEmail = False) Then
                If Not Request.QueryString("ReportDoc") Is Nothing Then
                    ' The ReportDoc query value is the session key under which the calling page
                    ' stored its report.
                    f_ReportObj = Session(Request.QueryString("ReportDoc"))
                    Dim lsEmailTo As String = ""
                    Dim lsEmailSubject As String = ""

                    ' These values are only applied to the form when the page is not a postback.
                    lsEmailTo = fp_BuildEmailString(IIf(Not Request.Params("EmailTo") Is Nothing, Request.Params("EmailTo").Trim, ""))
                    lsEmailSubject = IIf(Not Request.Params("pSubject") Is Nothing, Request.Params("pSubject").Trim, "")

                    If Not IsPostBack Then
                        'Below is code added to show To Email Address From Proposal,Invoice,Purchases Order.
                        Dim lsCliConEmailAddress As String = ""
                        ' A contact address is found only when the user's IREmailTo setting is
                        ' "Client" and the invoice's project has SendInvToContact set. In that
                        ' case the client's own email is appended to CC. To keeps the EmailTo
                        ' parameter either way.
                        If Not IsNothing(Request.Params("pInvNumber")) AndAlso Request.Params("pInvNumber") <> "" Then
                            lsCliConEmailAddress = fp_GetCliContactEmailID(String.Concat(Request.Params("pInvNumber"), ""))
                        End If
                        If lsCliConEmailAddress <> "" Then
                            txtTo.Text = lsEmailTo
                            txtCC.Text &= fp_BuildEmailString(fp_GetClientEMailID(String.Concat(Request.Params("pInvNumber"), "")))
                        Else
                            txtTo.Text = lsEmailTo
                        End If
                        txtSubject.Text = lsEmailSubject
                    Else
                        If txtTo.Text = "" Then
                            If lsEmailTo <> "" Then
                                txtTo.Text = lsEmailTo
                            End If
                        End If
                        If txtSubject.Text = "" Then
                            If lsEmailSubject <> "" Then
                                txtSubject.Text = lsEmailSubject
                            End If
                        End If
                    End If
                Else
                    ' When no ReportDoc key is given, the report falls back to the one stored
                    ' under "RptInEmail".
                    f_ReportObj = Session.Item("RptInEmail")
                End If
                ' Concatenating with "" turns a missing pInvNumber into an empty string; an empty
                ' value is later replaced by "''" as the lookup number.
                fp_SetCustomSubjectAndAttachments(f_ReportObj, lReportArray, String.Concat(Request.Params("pInvNumber"), ""))
            Else
                ' Each queued batch report sets the subject and appends its attachment name, so
                ' f_AttachmentName ends up in the same order as g_ReportObject.
                For Each lObjReport In g_ReportObject
                    fp_SetCustomSubjectAndAttachments(lObjReport, lReportArray)
                Next
                ' In batch mode, To is only overwritten when EmailTo is present and non-empty.
                If Not Request.QueryString("EmailTo") Is Nothing AndAlso Request.QueryString("EmailTo") <> "" Then
                    txtTo.Text = fp_BuildEmailString(IIf(Not Request.Params("EmailTo") Is Nothing, Request.Params("EmailTo").Trim, ""))
                End If
            End If
            ' The message is saved here so the hid_f confirmation postback can restore it before
            ' the linked-file text is appended.
            ViewState("MessageBody") = txtMessage.Text

            If Not IsPostBack Then
                ' Linked files are offered only for INVOICE reports with an invoice number.
                ' Without a number, batch mode builds the invoice list and may raise the confirm.
                If Not IsNothing(Request.Params("pInvNumber")) AndAlso Request.Params("pInvNumber") <> "" Then
                    If Request.Params("pReportType") = "INVOICE" Then
                        fp_Build_Automatic_Attachments(Request.Params("pInvNumber"), txtAttachment)
                    End If
                Else
                    If Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True Then
                        fp_Build_Automatic_BatchAttachments(Request.Params("pMulInvNums"))

                        Dim lsCliConEmailAddress As String = ""
                        ' CurrentBatchInvoice holds the comma-separated, already formatted ID list
                        ' built by fp_Build_Automatic_BatchAttachments. In multiple mode
                        ' fp_GetCliContactEmailID returns the first contact email it finds. When
                        ' found, that address becomes To and the earlier To text moves to the end
                        ' of CC.
                        If Not IsNothing(ViewState("CurrentBatchInvoice")) Then
                            lsCliConEmailAddress = fp_GetCliContactEmailID(ViewState("CurrentBatchInvoice"), False, True)
                        End If
                        If lsCliConEmailAddress <> "" Then
                            txtCC.Text &= txtTo.Text
                            txtTo.Text = lsCliConEmailAddress
                        End If
                    End If
                End If
            End If

            ' The export runs after the subject and attachment names are settled, because it reads
            ' txtAttachment and f_AttachmentName to name the files.
            fp_CreateReportAttachment()

            ' Registered in the head of the page so the loading banners flushed earlier are hidden
            ' once the export finishes.
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "RemoveLoadingDiv", "<script language=Javascript> if(document.getElementById('LoadingDiv')!=null){document.getElementById('LoadingDiv').style.visibility = 'hidden';document.getElementById('LoadingDiv').style.display = 'none';} </script>")
            Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "RemoveLoadingDivC", "<script language=Javascript> if(document.getElementById('LoadingDivC')!=null){document.getElementById('LoadingDivC').style.visibility = 'hidden';document.getElementById('LoadingDivC').style.display = 'none';} </script>")
        End If
    End Sub

    ''' <summary>
    ''' Append Semicolon at end of email address if it does not exist.
    ''' </summary>
    ''' <param name="pEmailTo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fp_BuildEmailString(pEmailTo As String) As String
        If pEmailTo <> "" Then
            If CType(pEmailTo.Last, String) <> ";" OrElse CType(pEmailTo.Last, String) <> "," Then
                If pEmailTo.Contains(";") Then
                    pEmailTo &= ";"
                    hdnEmailSeperator.Value = ";"
                ElseIf pEmailTo.Contains(",") Then
                    pEmailTo &= ","
                    hdnEmailSeperator.Value = ","
                Else
                    pEmailTo &= ";"
                    hdnEmailSeperator.Value = ";"
                End If
            End If
        End If

        Return pEmailTo
    End Function

    ''' <summary>
    ''' Builds one UNION query that returns a single column ID shaped as "email |. last |. first |.
    ''' middle", with the title added for employees. Employees, clients and active client contacts
    ''' are included when their email is non-empty. Any failure is swallowed, leaving whatever table
    ''' the session already held.
    ''' </summary>
    Private Sub fp_FillEmailSuggestions()
        Try
            Dim la_Emails As DataTable
            Dim ls_SQL As String

            ' The SQL provider uses "+" and coalesce, so a null name part becomes empty. Other
            ' providers use "&" with double-quoted literals.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_SQL = "SELECT EmpEmail + ' |. ' + coalesce(EmpLName,'') + ' |. '  + coalesce(EmpFName,'') + ' |. ' + coalesce(EmpMI,'') + ' |. ' +  coalesce(EmpTitle,'') as ID"
            Else
                ls_SQL = "SELECT EmpEmail & "" |. "" & EmpLName & "" |. ""  & EmpFName & "" |. "" & EmpMI & "" |. "" &  EmpTitle as ID"
            End If
            ls_SQL = ls_SQL & " FROM Employee WHERE EmpEmail IS NOT NULL AND EmpEmail <> '' "
            ls_SQL = ls_SQL & " UNION "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_SQL = ls_SQL & "SELECT ClientEmail + ' |. ' + coalesce(ClientLName,'') + ' |. '  + coalesce(ClientFName,'') + ' |. ' + coalesce(ClientMI,'')  as ID"
            Else
                ls_SQL = ls_SQL & "SELECT ClientEmail & "" |. "" & ClientLName & "" |. ""  & ClientFName & "" |. "" & ClientMI  as ID"
            End If
            ls_SQL = ls_SQL & " FROM Client WHERE ClientEmail IS NOT NULL AND ClientEmail<> '' "
            ls_SQL = ls_SQL & " UNION "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_SQL = ls_SQL & "SELECT CliConEmail + ' |. ' + coalesce(CliConLName,'') + ' |. '  + coalesce(CliConFName,'') + ' |. ' + coalesce(CliConMI,'')  as ID"
            Else
                ls_SQL = ls_SQL & "SELECT CliConEmail & "" |. "" & CliConLName & "" |. ""  & CliConFName & "" |. "" & CliConMI  as ID"
            End If
            ls_SQL = ls_SQL & " FROM Client INNER JOIN ClientContact ON Client.ClientID = ClientContact.ClientID WHERE client.Status IS NULL OR Client.Status = 'Active'  AND ClientContact.CliConEmail IS NOT NULL AND ClientContact.CliConEmail <> '' ORDER BY ID "

            ' The resulting table goes into session for the client autocomplete. The query itself
            ' already orders rows by ID.
            la_Emails = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_SQL, 1, 10, CInt(Session("MaximumRecords")), True)
            Session("EmailSuggestions") = la_Emails
        Catch ls_Exp As Exception
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Sorts the report into INVOICE, PO, STATEMENT or REPORT and pulls a key number from its
    ''' record selection formula. It then asks gf_BuildEmailElements for subject, attachment name
    ''' and message at indexes 0, 1 and 2. Batch mode and single mode apply those values
    ''' differently.
    ''' </summary>
    Private Sub fp_SetCustomSubjectAndAttachments(ByRef pReportObj As ReportDocument, ByVal ls_Array As String(), Optional ByVal pNumber As String = "")
        If Not pReportObj Is Nothing Then
            Dim lsSubject As String = ""
            Dim lsInvNumber As String = ""
            Dim lsProjectID As String = ""
            Dim lsReportName As String = ""
            Dim lsPONumber As String = ""

            ' BinarySearch below needs sorted input. Because arrays are passed by reference, this
            ' also reorders the caller's lReportArray.
            Array.Sort(ls_Array)

            If pReportObj.FileName.Substring(pReportObj.FileName.LastIndexOf("\") + 1).ToUpper.EndsWith(".RPC") Then
                lsSubject = "INVOICE"
                ' Invoice numbers come from the first condition of the upper-cased formula, and
                ' only when it has more than one "AND" part. For example, "{T.InvNum} = 'A100' AND
                ' {T.Type} = 1" gives "{T.INVNUM} = 'A100' ", and the text after "=" is " 'A100'
                ' ", quotes and spaces included.
                If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                    If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=").Length > 1 Then
                        lsInvNumber = pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=")(1)
                    End If
                End If
            ElseIf pReportObj.FileName.ToString.Contains("Purchase Order Invoice.rpl") Then
                lsSubject = "PO"

                If pReportObj.RecordSelectionFormula.ToUpper.Split("=").Length > 1 Then
                    lsPONumber = pReportObj.RecordSelectionFormula.ToUpper.Split("=")(1)
                    lsInvNumber = lsPONumber
                End If
            ElseIf Array.BinarySearch(ls_Array, pReportObj.FileName.Substring(pReportObj.FileName.LastIndexOf("\") + 1).ToString(), New System.Collections.CaseInsensitiveComparer()) > -1 Then
                lsSubject = "STATEMENT"
            Else
                lsSubject = "REPORT"
                Try
                    ' Substring starts at the backslash itself, so the name keeps a leading "\". A
                    ' file name without any backslash makes Substring(-1) throw, and the Catch
                    ' then blanks both values.
                    lsReportName = pReportObj.FileName.Substring(pReportObj.FileName.LastIndexOf("\", StringComparison.Ordinal))
                    If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                        If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=").Length > 1 Then
                            lsProjectID = pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=")(1)
                        End If
                    End If
                Catch ex As Exception
                    lsProjectID = ""
                    lsReportName = ""
                End Try

                ' Reports whose name contains "PURCHASE ORDER" become PO. The number is taken only
                ' when the formula contains the exact, case-sensitive text
                ' "{PurchaseOrder.PONumber} =". No upper-casing is applied here, so the number
                ' keeps its original case.
                Try
                    'here we will check for different type of report 
                    If lsReportName.ToUpper.Contains("PURCHASE ORDER") Then
                        lsSubject = "PO"
                        If pReportObj.RecordSelectionFormula.Contains("{PurchaseOrder.PONumber} =") Then
                            lsInvNumber = pReportObj.RecordSelectionFormula.Split("=")(1)
                        End If

                    End If
                Catch ex As Exception

                End Try
            End If

            ' The array is replaced by the result of gf_BuildEmailElements; only indexes 0 to 2
            ' are read below.
            Dim lsValue(3) As String

            If lsInvNumber = "" Then
                ' With no number parsed, the passed number is quoted. For example, "1001" becomes
                ' "'1001'", and an empty value becomes "''".
                lsInvNumber = String.Concat("'", pNumber, "'")

            End If

            lsValue = gf_BuildEmailElements(lsSubject, lsInvNumber, "")

            ' In batch mode the subject defaults to "Invoices from" plus the company name. The
            ' attachment name defaults to the report file name with ".rpc" removed, matched
            ' case-sensitively. The attachment box shows a summary; for example, three queued
            ' reports with the current one "INV100.rpc" give "3 Attachments of INV100.pdf".
            If gbAttachInvtoSingleEmail Then
                lsValue = gf_BuildEmailElements(lsSubject, lsInvNumber, "")
                If lsValue(0) <> Nothing Then
                    Me.txtSubject.Text = lsValue(0)
                Else
                    Me.txtSubject.Text = String.Concat("Invoices from ", Trim(System.Web.HttpContext.Current.Session("gs_CoName") & ""))
                End If

                If lsValue(1) <> Nothing Then
                    f_AttachmentName.Add(lsValue(1))
                Else
                    f_AttachmentName.Add(pReportObj.FileName.Substring(pReportObj.FileName.LastIndexOf("\") + 1).Replace(".rpc", ""))
                End If

                If lsValue(2) <> "" Then
                    txtMessage.Text = lsValue(2)
                End If
                Dim FirstAttachment As String = pReportObj.FileName.Substring(pReportObj.FileName.LastIndexOf("\") + 1).Replace(".rpc", ".pdf")

                txtAttachment.Text = String.Concat(g_ReportObject.Count.ToString(), " Attachments of ", FirstAttachment)
            Else
                ' In single mode the extension is taken from the current attachment text, so
                ' "Report.pdf" keeps ".pdf" while the base name becomes lsValue(1). The text must
                ' contain a dot. The generated message replaces the text only while
                ' hdnChangeInMailMsg holds "false".
                If txtAttachment.Text <> "" Then
                    Dim ls_FileNameExtension As String = txtAttachment.Text.Substring(txtAttachment.Text.LastIndexOf("."))
                    If Not lsValue Is Nothing AndAlso lsValue.Length <> 0 Then
                        If lsValue(0) <> "" Then
                            txtSubject.Text = lsValue(0)
                        End If
                        If lsValue(1) <> "" Then
                            txtAttachment.Text = String.Concat(lsValue(1), ls_FileNameExtension)
                        End If
                        If lsValue(2) <> "" Then
                            If hdnChangeInMailMsg.Value = "false" Then
                                txtMessage.Text = lsValue(2)
                            End If
                        End If
                    End If

                    Dim ls_DeliveryName As String = txtAttachment.Text.Substring(0, txtAttachment.Text.LastIndexOf("."))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The send button does all its work in fp_SendMail.
    ''' </summary>
    Protected Sub lnkSend_Click(sender As Object, e As EventArgs) Handles lnkSend.Click
        fp_SendMail()
    End Sub

#End Region

    ''' <summary>
    ''' Exports every queued report into the ReportExports folder in the chosen format, each under a
    ''' file name not yet used there. Each export gets a download link. Each exported file is stored
    ''' in a session list as an Attachment followed by its path, which fp_SendMail later attaches
    ''' and cleans up.
    ''' </summary>
    Private Sub fp_CreateReportAttachment()
        Dim lobjReport As New ReportDocument
        Dim ls_ExportPath As String
        Dim lOptions As ExportOptions
        Dim lDiskOpts As DiskFileDestinationOptions
        Dim li_Index As Integer
        Dim ls_Filename As String

        Try
            Dim ldstr_TableNames As New ArrayList
            Dim ls_Extension As String = "PDF"
            ' A format other than the three known ones leaves the extension as "PDF", with no
            ' leading dot.
            Select Case f_EmailFormat
                Case "PDF"
                    ls_Extension = ".pdf"
                Case "EXCEL"
                    ls_Extension = ".xls"
                Case "WORD"
                    ls_Extension = ".doc"
            End Select

            ' One destination object and one options object serve every report; the disk file name
            ' is overwritten on each pass.
            lDiskOpts = ExportOptions.CreateDiskFileDestinationOptions
            lOptions = New ExportOptions()

            ls_ExportPath = ""

            Dim ls_TempFolderName As String = ""
            ' The folder is created when missing. If creation fails, an error page is written and
            ' Response.End stops the request before any export starts.
            ls_TempFolderName = gf_GetReportExportsPhysicalFolderPath(True)
            Try
                If (Not System.IO.Directory.Exists(ls_TempFolderName)) Then
                    System.IO.Directory.CreateDirectory(ls_TempFolderName)
                End If
            Catch ex As Exception
                Dim lstrError As String = ""
                lstrError = "Report export request was denied by your server.<BR>"
                lstrError &= "It seems ReportExports folder is not given proper permissions on your web server.<BR>"
                lstrError += "Please contact " + Session("gs_MyProductName") + " administrator and refer to installation guide section - ReportExports Folder Permission.<BR>"
                Response.Write(gf_BuildHTMLErrMsg(lstrError, "", ""))
                Response.End()
            End Try

            ' Only the file name part of the attachment text is used. In single mode any earlier
            ' export with that name is deleted so the name can be reused. Deletion errors are
            ' ignored, and the loop below then chooses a new name.
            ls_Filename = Path.GetFileName(txtAttachment.Text.Replace("\", "/"))
            Try
                If gbAttachInvtoSingleEmail = False Then
                    If System.IO.File.Exists(ls_TempFolderName & "\" & ls_Filename) Then
                        System.IO.File.Delete(ls_TempFolderName & "\" & ls_Filename)
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Single mode queues its one report so the same loop exports both modes.
            If gbAttachInvtoSingleEmail = False Then
                g_ReportObject.Add(f_ReportObj)
            End If
            Dim lnFilecnt As Integer = 0
            ' The loop counts down over the queue length but always takes element 0. Each
            ' successful export removes that report from g_ReportObject, so every pass gets the
            ' next report in the original order. That order matches f_AttachmentName, which is
            ' read through lnFilecnt.
            For li_Index = g_ReportObject.Count - 1 To 0 Step -1
                lobjReport = g_ReportObject(0)

                If gbAttachInvtoSingleEmail Then
                    Dim lsInvNumber As String = ""
                    Dim pReportObj As ReportDocument = Nothing
                    pReportObj = lobjReport

                    If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                        If pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=").Length > 1 Then
                            lsInvNumber = pReportObj.RecordSelectionFormula.ToUpper.Split(New String() {"AND"}, StringSplitOptions.RemoveEmptyEntries)(0).Split("=")(1)
                        End If
                    End If

                    ' In batch mode the file name is the next collected attachment name plus the
                    ' format extension.
                    If f_AttachmentName.Count <> 0 Then
                        ls_Filename = f_AttachmentName(lnFilecnt).ToString() & ls_Extension
                        lnFilecnt = lnFilecnt + 1
                    End If
                End If

                'Below code will first check for existence of file before exporting report.
                Dim ls_NoExtnFileName As String
                ' ff_AppendNextIncrementToString is applied to the base name repeatedly until the
                ' name is free in the export folder.
                Do While System.IO.File.Exists(ls_TempFolderName & "\" & ls_Filename)
                    ls_NoExtnFileName = System.IO.Path.GetFileNameWithoutExtension(ls_TempFolderName & "\" & ls_Filename)
                    ls_Filename = ff_AppendNextIncrementToString(ls_NoExtnFileName) & ls_Extension
                Loop
                Try
                    ' Any format other than PDF or EXCEL, including an unset one, takes the Word
                    ' branch.
                    If f_EmailFormat = "PDF" Then
                        ls_ExportPath = ls_TempFolderName & "\" & ls_Filename
                        ExportOptions.CreatePdfFormatOptions()
                        lDiskOpts.DiskFileName = ls_ExportPath
                        lOptions.ExportDestinationOptions = lDiskOpts
                        lOptions.ExportDestinationType = ExportDestinationType.DiskFile
                        lOptions.ExportFormatType = ExportFormatType.PortableDocFormat
                    ElseIf f_EmailFormat = "EXCEL" Then
                        ls_ExportPath = ls_TempFolderName & "\" & ls_Filename
                        ExportOptions.CreateExcelFormatOptions()
                        lDiskOpts.DiskFileName = ls_ExportPath
                        lOptions.ExportDestinationOptions = lDiskOpts
                        lOptions.ExportDestinationType = ExportDestinationType.DiskFile
                        lOptions.ExportFormatType = ExportFormatType.Excel
                    Else
                        ls_ExportPath = ls_TempFolderName & "\" & ls_Filename
                        ExportOptions.CreatePdfRtfWordFormatOptions()
                        lDiskOpts.DiskFileName = ls_ExportPath
                        lOptions.ExportDestinationOptions = lDiskOpts
                        lOptions.ExportDestinationType = ExportDestinationType.DiskFile
                        lOptions.ExportFormatType = ExportFormatType.WordForWindows
                    End If

                    ' A queued entry that is Nothing falls back to the report held under
                    ' "RptInEmail".
                    If lobjReport Is Nothing Then
                        If Not Session("RptInEmail") Is Nothing Then
                            lobjReport = Session.Item("RptInEmail")
                        End If
                    End If

                    ' Closing, disposing and removing the report right after export is what
                    ' advances the loop to the next report.
                    lobjReport.Export(lOptions)

                    lobjReport.Close()
                    lobjReport.Dispose()
                    g_ReportObject.Remove(lobjReport)

                    ' The link targets this page's ExportFile branch. The path and name are
                    ' URL-encoded for the query string and then HTML-encoded for the attribute,
                    ' and each export appends its own link.
                    Dim AttachmentDownloadPath As String = gf_CurrentAppURL() + "/ReportCenter/frmGlobalEmail.aspx?ExportFile=" + HttpUtility.UrlEncode(ls_ExportPath) + "&ExportType=" + ls_Extension + "&FileName=" + HttpUtility.UrlEncode(ls_Filename)

                    lblAttachmentHyperLinked.Text &= "<a download href='" & HttpUtility.HtmlEncode(AttachmentDownloadPath) & "'  target='_self'>&nbsp; " & HttpUtility.HtmlEncode(ls_Filename) & "&nbsp; </a>"

                Catch ex As Exception
                    Response.Write(gf_BuildHTMLErrMsg(ex.Message, "", ""))
                    Response.End()
                End Try
                ' The Attachment is added to the list before its path. fp_SendMail's cleanup walks
                ' the list in order, so each attachment's stream is disposed before its file is
                ' deleted.
                lObjAttachment = New Attachment(ls_ExportPath)
                ldstr_TableNames.Add(lObjAttachment)
                ldstr_TableNames.Add(ls_ExportPath)

                ' Statement windows store their list under a key suffixed with ReportDoc so
                ' several open statement windows keep separate lists. Other windows share
                ' "ReportAttachment". The same list object is stored again on every pass.
                If Request.QueryString("isFromStatements") <> Nothing AndAlso Request.QueryString("isFromStatements") = "true" Then
                    If Request.QueryString("ReportDoc") <> Nothing Then
                        Session("ReportAttachment" & Request.QueryString("ReportDoc").ToString()) = ldstr_TableNames
                    End If
                Else
                    Session("ReportAttachment") = ldstr_TableNames
                End If
            Next li_Index
        Catch ls_Exp As Exception
            ' Any failure closes and drops the current report, writes an error page and ends the
            ' request.
            lobjReport.Close()
            lobjReport.Dispose()
            g_ReportObject.Remove(lobjReport)
            Response.Write(gf_BuildHTMLErrMsg(ls_Exp.Message, "", ""))
            Response.End()
        End Try
    End Sub

    ''' <summary>
    ''' Streams an exported file as a download. The content type is chosen by extension, and unknown
    ''' types keep the default. The file is written only when its resolved path lies inside the
    ''' ReportExports folder and it exists; otherwise only the headers are sent. Failures are
    ''' logged.
    ''' </summary>
    Private Sub fp_DownloadReportExport(ByVal pFilepath As String, ByVal pExportType As String, ByVal pFileName As String)
        Try
            Dim ls_Attach_Path As String = ""
            Dim ls_Extension As String = ""

            ls_Attach_Path = pFilepath
            Select Case pExportType.ToUpper
                Case ".PDF"
                    HttpContext.Current.Response.ContentType = "application/pdf"
                    ls_Extension = ".pdf"
                Case ".XLS"
                    HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
                    ls_Extension = ".xls"
                Case ".RTF"
                    HttpContext.Current.Response.ContentType = "application/rtf"
                    ls_Extension = ".rtf"
                Case ".XML"
                    HttpContext.Current.Response.ContentType = "application/xml"
                    ls_Extension = ".xml"
                Case ".DOC"
                    HttpContext.Current.Response.ContentType = "application/vnd.ms-word"
                    ls_Extension = ".doc"
                Case ".CSV"
                    HttpContext.Current.Response.ContentType = "text/csv"
                    ls_Extension = ".csv"
            End Select
            ' The file name goes into Content-Disposition unquoted, where a comma would split the
            ' header value. For example, "Smith, J.pdf" becomes "Smith  J.pdf".
            pFileName = pFileName.Replace(",", " ")
            HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment;" & "Filename=" & pFileName)
            ' Clear drops any content already buffered by this page but keeps the header just
            ' added.
            HttpContext.Current.Response.Clear()

            ' The path is URL-decoded and then resolved to a full path, so ".." parts are
            ' collapsed before the folder prefix check.
            Dim ls_FullAttachPath As String = Path.GetFullPath(HttpUtility.UrlDecode(ls_Attach_Path))
            If fp_IsInReportExportsFolder(ls_FullAttachPath) AndAlso File.Exists(ls_Attach_Path) Then
                HttpContext.Current.Response.WriteFile(ls_FullAttachPath)
            End If

            HttpContext.Current.Response.Flush()

            HttpContext.Current.Response.End()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The base path always ends with a separator, so a sibling folder sharing the prefix does not
    ''' match. For example, with base "D:\App\ReportExports\", the path
    ''' "D:\App\ReportExports2\a.pdf" returns False. The comparison ignores case.
    ''' </summary>
    Private Function fp_IsInReportExportsFolder(ByVal pFullPath As String) As Boolean
        Dim ls_Base As String = Path.GetFullPath(gf_GetReportExportsPhysicalFolderPath(True) & "\")
        If Not ls_Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            ls_Base &= Path.DirectorySeparatorChar
        End If
        Return pFullPath.StartsWith(ls_Base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only when the zip box is checked, any existing file at zipPath is deleted and a new archive
    ''' is opened in Create mode. Otherwise, or when opening fails (which is logged), the function
    ''' returns Nothing.
    ''' </summary>
    Private Function PrepareArchive(zipPath As String) As ZipArchive
        Dim archive As ZipArchive = Nothing

        Try
            Dim chked As Boolean = chkSendInvAttachmentAsZip.Checked
            If chked = True Then
                If File.Exists(zipPath) = True Then
                    File.Delete(zipPath)
                End If
                archive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try

        Return archive
    End Function


    Protected Function fp_FormatEmailString(ByVal emailString As String) As String
        If emailString = "" Then
            Return ""
        End If
        Dim toList() As String
        Dim lsTrimmedEmail As String = emailString.Trim()
        toList = lsTrimmedEmail.Split(";")
        Dim lsEmail As String = ""
        Dim ctr As Integer

        For ctr = 0 To toList.Length - 1
            If toList(ctr).Trim <> "" Then
                lsEmail &= toList(ctr) & ","
            End If
        Next

        If lsEmail <> "" AndAlso (CType(lsEmail.Last, String) = ";" OrElse CType(lsEmail.Last, String) = ",") Then
            lsEmail = lsEmail.Substring(0, lsEmail.Length - 1)
        End If

        Return lsEmail
    End Function

#Region "Function to upload file."
    ''' <summary>
    ''' Validates To and the mail server, then builds the message from the form. It attaches the
    ''' exported reports stored in session and the checked user files, zipped when the box is
    ''' checked. It sets the sender and SMTP client from user or global settings and sends. On
    ''' success it stamps the transactions and writes a journal note. Finally always disposes
    ''' objects, deletes exported files and removes the export folder.
    ''' </summary>
    Public Sub fp_SendMail()
        Dim Attachments() As String
        Dim mailServer As String
        Dim lSmtpClient As SmtpClient
        Dim lsSMTPServer As String
        Dim lsEmailAdd As String
        Dim msg As MailMessage

        Dim lsFromAddress As String = ""
        Dim lsPortNo As String = ""
        Dim tmptxt As String
        Dim tmpMessage As String
        Dim lsAttachmentPath As String
        Dim lsAttachmentFolderPath As String = ""
        Dim attachmentArraylist As ArrayList
        Dim attachmentObj As Object

        Dim lbOverrideEmailSettingForGS As Boolean = gf_GetSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), CStr("GENERAL_UP_OVERRIDE_GS_EMAIL_SETTINGS"), "0", False, "", False)

        If txtTo.Text.Trim = "" Then
            Alert.Show("Please specify Email Address in To field.", "alert", False, "MID", "Alert Panel")
            Exit Sub
        End If

        ' The array serves only as a holder: To, CC, Subject, Body and BCC sit at indexes 0 to 4.
        ' Newlines in the body become "<br />" because the message is sent as HTML.
        ReDim Attachments(5)

        Attachments(0) = fp_FormatEmailString(txtTo.Text)
        Attachments(1) = fp_FormatEmailString(txtCC.Text)
        Attachments(2) = txtSubject.Text.Trim
        Attachments(3) = txtMessage.Text.Replace(Environment.NewLine, "<br />")
        Attachments(4) = fp_FormatEmailString(txtBCC.Text)

        If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
            mailServer = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(Session("gs_UserID")), True)
        Else
            mailServer = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
        End If

        ' A missing server stops the send before any session state is touched, so the exported
        ' files stay for another try.
        If mailServer = "" Then
            Dim strMsg As String = ""
            If lbOverrideEmailSettingForGS Then
                strMsg = "Please configure SMTP Server information under User Preferences."
            Else
                strMsg = "Please configure SMTP Server information under Global Settings."
            End If
            Alert.Show(strMsg, "alert", False, "MID", "Alert Panel")
            Exit Sub
        End If

        If mailServer <> "" Then

            lSmtpClient = New SmtpClient()
            msg = New MailMessage()
            lsSMTPServer = ""
            lsPortNo = ""
            tmptxt = ""
            lsEmailAdd = ""
            lsAttachmentPath = ""
            attachmentArraylist = New ArrayList
            ' The session list is chosen by the same key rule as in fp_CreateReportAttachment.
            ' When it is missing, the For Each below fails, the inner Try swallows the error, and
            ' the mail goes out without report files.
            If Request.QueryString("isFromStatements") <> Nothing AndAlso Request.QueryString("isFromStatements") = "true" Then
                If Request.QueryString("ReportDoc") <> Nothing Then
                    attachmentArraylist = Session("ReportAttachment" & Request.QueryString("ReportDoc").ToString())
                End If
            Else
                attachmentArraylist = Session("ReportAttachment")
            End If
            Try
                Try
                    For Each attachmentObj In attachmentArraylist
                        If TypeOf attachmentObj Is Attachment Then
                            msg.Attachments.Add(CType(attachmentObj, Attachment))
                        End If
                    Next
                Catch ex As Exception
                End Try
                ' Each address field is a comma-joined list, which MailAddressCollection.Add
                ' parses. A malformed address throws and reaches the outer Catch.
                msg.[To].Add(Attachments(0))

                If Attachments(1) <> "" Then
                    msg.CC.Add(Attachments(1))
                End If
                If Attachments(2) <> "" Then
                    msg.Subject = Attachments(2)
                End If

                If Attachments(3) <> "" Then
                    msg.Body = Attachments(3)
                End If
                If Attachments(4) <> "" Then
                    msg.Bcc.Add(Attachments(4))
                End If
                lsAttachmentFolderPath = gf_GetReportExportsPhysicalFolderPath(True)
                ' The zip file is created inside the export folder, so the folder delete in
                ' Finally removes it too.
                Dim zipPath As String = String.Concat(lsAttachmentFolderPath, "\\Attachments.zip")

                Dim chked As Boolean = chkSendInvAttachmentAsZip.Checked
                Dim archive As ZipArchive = Nothing
                If chked = True Then
                    archive = gf_PrepareArchive(zipPath)
                End If

                Dim bZipOccupied As Boolean = False
                ' DynamicCheckBoxState holds checkbox IDs separated by "*". Each listed ID is
                ' unchecked before the files are collected; for example, "chk0*chk2" unchecks chk0
                ' and chk2. Each checkbox tooltip holds the full path of its file.
                If Not Me.Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) Is Nothing Then
                    If DynamicCheckBoxState.Value <> "" Then
                        Dim cntrlList As String() = Nothing
                        cntrlList = DynamicCheckBoxState.Value.Split("*")
                        For i As Integer = 0 To cntrlList.Length - 1
                            For Each cbCtrl As System.Web.UI.WebControls.CheckBox In Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice"))
                                If cbCtrl.ID = cntrlList(i) Then
                                    cbCtrl.Checked = False
                                End If
                            Next
                        Next
                    End If

                    For Each cbCtrl As System.Web.UI.WebControls.CheckBox In Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice"))

                        If cbCtrl.Checked = True Then

                            ' Dims the file
                            Dim fattach As New Attachment(cbCtrl.ToolTip)
                            ' With zipping on, each checked file is added as an archive entry
                            ' under its own file name. bZipOccupied records whether any entry was
                            ' written.
                            If chked = False Then
                                msg.Attachments.Add(fattach)
                            Else
                                bZipOccupied = True
                                archive.CreateEntryFromFile(cbCtrl.ToolTip, fattach.Name)
                            End If
                        End If
                    Next
                End If

                If chked = True Then
                    ' The archive must be disposed before it is attached, so its contents are
                    ' written out and the file is closed. A zip with no entries is never attached.
                    archive.Dispose()

                    If bZipOccupied Then
                        Dim fattach As New Attachment(zipPath)
                        msg.Attachments.Add(fattach)
                    End If
                End If

                Dim lnCount As Integer = 0
                Dim strEmail As String = ""

                Dim lsQuery As String
                ' The sender address is first taken from the user's employee record, with "First
                ' Last" as the display name.
                lsQuery = "SELECT EmpEmail FROM Employee WHERE EmployeeID ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "';"
                tmptxt = gf_ExecuteQueryScalar(lsQuery, CType(Session("cnGlobal"), OleDbConnection))
                If tmptxt <> "" Then
                    lsEmailAdd = tmptxt
                    strEmail = gf_ExecuteQueryScalar("SELECT EmpFName + ' ' + EmpLName As DisplayName FROM Employee WHERE EmployeeID ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                Else
' The SmtpException handler jumps back here once, when the server refuses to send as the employee
' address. The retry uses the configured From setting but keeps any display name already found, so
' the new address is paired with the employee's name.
STARTEMAIL:
                    If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                        lsEmailAdd = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("EMAIL_ADDRESS"), "", True, UCase(Session("gs_UserID")), True)
                    Else
                        lsEmailAdd = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("SMTP_EMAIL_FROM"), "", False, "", False)
                    End If
                    ' This Exit Sub still runs the Finally block, so the exported files and
                    ' session lists are cleaned up here too.
                    If lsEmailAdd.Trim = "" Then
                        Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "Warning!", "<script language=Javascript> alert('Please specify an Email From Address in Mail Settings.'); </script>")
                        Exit Sub
                    End If
                End If

                If strEmail = "" Then
                    strEmail = lsEmailAdd
                End If
                msg.From = New MailAddress(lsEmailAdd, strEmail)
                msg.Sender = New MailAddress(lsEmailAdd, strEmail)
                msg.IsBodyHtml = True

                ' lsFromAddress is used as a scratch variable below. It holds, in turn, the SMTP
                ' server, port, delivery method, authentication type and SSL flag.
                If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                    lsSMTPServer = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_SMTPSERVERADDRESS", "", True, UCase(Session("gs_UserID")), True)
                Else
                    lsSMTPServer = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)
                End If

                If lsSMTPServer.Trim <> "" Then
                    lSmtpClient.Host = lsSMTPServer
                    lsFromAddress = lsSMTPServer
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "Warning!", "<script language=Javascript> alert('Please specify SMTP Address in Mail Settings.'); </script>")
                    Exit Try
                End If
                lSmtpClient.UseDefaultCredentials = False

                If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                    ' The user-level port defaults to "25". An empty global port leaves the
                    ' SmtpClient default. A non-numeric value makes CInt throw, which reaches the
                    ' outer Catch.
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_PORT", "25", True, UCase(Session("gs_UserID")), True)
                Else
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPPORTNO", "", False, "", False)
                End If

                If lsFromAddress <> "" Then

                    lSmtpClient.Port = CInt(lsFromAddress)
                    lsPortNo = lsFromAddress
                End If

                If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_DELIVERY", "", True, UCase(Session("gs_UserID")), True)
                Else
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPDELIVERYMETHOD", "", False, "", False)
                End If

                If lsFromAddress <> "" Then
                    ' A numeric code or its text name is accepted. Any other non-empty value uses
                    ' the IIS pickup directory. An empty value leaves SmtpClient's default
                    ' delivery method.
                    Select Case UCase(lsFromAddress)
                        Case "1", "NETWORK"
                            lSmtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
                        Case "2", "SPECIFIED PICKUP DIRECTORY"
                            lSmtpClient.PickupDirectoryLocation = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPPICKUPDIRNAME", "", False, "", False)
                            lSmtpClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        Case "3", "PICK FROM IIS"
                            lSmtpClient.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                        Case Else
                            lSmtpClient.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                    End Select
                End If

                If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_AUTHENTICATION", "", True, UCase(Session("gs_UserID")), True)
                Else
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)
                End If

                ' For "1" or ANONYMOUS no credentials are sent. For "3" or NTLM the default
                ' credentials are used unless a login is configured, in which case assigning
                ' Credentials replaces them. Any other value always assigns the explicit
                ' credential, even when it is empty. The login and password are always read from
                ' global settings, even when the user override is on.
                If lsFromAddress <> "" Then
                    Dim objNWCred As New System.Net.NetworkCredential
                    Select Case UCase(lsFromAddress)
                        Case "1", "ANONYMOUS"
                            lSmtpClient.UseDefaultCredentials = False
                        Case "3", "NTLM"
                            Dim lspassword As String = ""
                            Dim lsUserName As String = ""
                            lSmtpClient.UseDefaultCredentials = True
                            lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)
                            If lsFromAddress <> "" Then
                                objNWCred.UserName = (lsFromAddress)
                            End If
                            lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)
                            If lsFromAddress <> "" Then
                                objNWCred.Password = DoDecrypt(lsFromAddress)
                            End If
                            If objNWCred.UserName <> "" Then lSmtpClient.Credentials = objNWCred
                        Case Else
                            lSmtpClient.UseDefaultCredentials = False

                            lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpLoginID", "", False, "", False)
                            If lsFromAddress <> "" Then
                                objNWCred.UserName = (lsFromAddress)
                            End If
                            lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "smtpPassword", "", False, "", False)
                            If lsFromAddress <> "" Then
                                objNWCred.Password = DoDecrypt(lsFromAddress)
                            End If
                            lSmtpClient.Credentials = objNWCred
                    End Select
                End If

                If lbOverrideEmailSettingForGS Then 'Override record will be fetched from User Preferance
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMAIL_USESSL", "1", True, UCase(Session("gs_UserID")), True)
                Else
                    lsFromAddress = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "SMTPUSESSL", "", False, "", False)
                End If

                ' CBool accepts "1" or "0" and "True" or "False"; the user-level value defaults to
                ' "1".
                If lsFromAddress <> "" Then lSmtpClient.EnableSsl = CBool(lsFromAddress)

                Try
                    ' After a successful send, an event log entry is written and the client is
                    ' told to run CheckAfterSend with the JavaScript-encoded recipients.
                    ' InitiateBatchEmailWindows runs after it.
                    lSmtpClient.Send(msg)
                    WriteToEventLogFile(HttpContext.Current.Session("gs_UserID").ToString(), "Email", "Email Send To", Attachments(0))
                    Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "Info!", "<script language=Javascript> CheckAfterSend(window,'" & HttpUtility.JavaScriptStringEncode(fp_FormatEmailString(txtTo.Text)) & "');InitiateBatchEmailWindows();</script>")

                    ' IR_TransNum in session marks the invoices this email belongs to, and their
                    ' LastEmailedOn is set to the current UTC time. In batch mode the value is
                    ' pipe-separated, and each part is quoted with its quotes doubled. For
                    ' example, "A1|A2|" gives "IN ('A1','A2')".
                    If Not Session("IR_TransNum") Is Nothing Then
                        tmpMessage = "UPDATE TransactionTable "
                        tmpMessage = tmpMessage & " SET TransactionTable.LastEmailedOn = " & gf_AppendSQLInsertString(MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), False), "DATE", CStr(Session("gs_DataProvider")))
                        If Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True Then
                            Dim IR_InvNum_Values As String() = Session("IR_TransNum").ToString().Split("|")
                            Dim tmpStr As String = ""
                            For i As Integer = 0 To IR_InvNum_Values.Length - 1
                                If IR_InvNum_Values(i) <> "" Then
                                    IR_InvNum_Values(i) = "'" & IR_InvNum_Values(i).Replace("'", "''") & "'"
                                    tmpStr = tmpStr + IR_InvNum_Values(i) + ","
                                End If
                            Next
                            tmpStr = tmpStr.Substring(0, tmpStr.LastIndexOf(","))
                            tmpMessage = tmpMessage & " WHERE TransactionTable.TransactionInvNum IN (" & tmpStr & ");"
                        Else
                            tmpMessage = tmpMessage & " WHERE TransactionTable.TransactionInvNum = " & gf_AppendSQLInsertString(Session("IR_TransNum").ToString(), "String", CStr(Session("gs_DataProvider"))) & ";"
                        End If

                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), tmpMessage)

                        ' The journal note records the time and the raw To text against the
                        ' transaction's project.
                        fp_MakeJournalEntry("Email Sent on " & Now() & " To " & txtTo.Text, Session("IR_TransNum").ToString())
                    End If
                    ' Exit Try leaves only this inner Try; the outer block then ends normally and
                    ' its Finally runs.
                    Exit Try
                Catch ex As System.Net.Mail.SmtpException
                    Dim stmp As String
                    ' lnCount limits the jump back to the sender lookup to one retry. Any other
                    ' SMTP failure, or a second refusal, is shown to the user.
                    If ex.Message.Contains("Client does not have permissions to send as this sender") AndAlso lnCount < 1 Then
                        lnCount += 1
                        GoTo STARTEMAIL
                    End If
                    stmp = "Failed to send email. Please ensure your internet connection is up and credentials are correct."
                    stmp = (stmp + "\n\nError Message:\n" + ex.Message)
                    Alert.Show(stmp, "Info", False, "MID", "Alert Panel")
                    Exit Try
                End Try
            Catch ex As Exception
                ' Any failure not caught above, including bad addresses, a bad port or a missing
                ' archive, is reported with its message.
                Dim sMessageBox As String
                sMessageBox = "Failed to send email. Please ensure your internet connection is up and credentials are correct."
                sMessageBox = sMessageBox & "\n\nError Message:\n" & ex.Message
                Alert.Show(sMessageBox, "Info", False, "MID", "Alert Panel")
                For Each attachmentObj In attachmentArraylist
                    If TypeOf attachmentObj Is Attachment Then
                        msg.Attachments.Add(CType(attachmentObj, Attachment))
                    End If
                Next
            Finally 'Dispose objects

                ' Cleanup runs after success, failure and the early Exit Sub alike. It disposes
                ' the message, resets batch state, closes the queued reports, deletes each
                ' exported file path in the session list and disposes each Attachment in it. It
                ' then clears the session keys and deletes the whole export folder. Any error is
                ' logged.
                Try
                    msg.Dispose()
                    f_AttachmentName.Clear()
                    gbAttachInvtoSingleEmail = False
                    gs_EmailstrOption = ""

                    If Not g_ReportObject Is Nothing Then
                        For Each lObjReportDoc In g_ReportObject
                            lObjReportDoc.Close()
                            lObjReportDoc.Dispose()
                            lObjReportDoc = Nothing
                        Next
                    End If
                    If Not attachmentArraylist Is Nothing Then
                        For Each lObjAttachment As Object In attachmentArraylist
                            'Kill file.
                            If TypeOf lObjAttachment Is String Then
                                Kill(CType(lObjAttachment, String))
                                'Dispose attachments and report objects.
                            ElseIf TypeOf lObjAttachment Is Attachment AndAlso Not lObjAttachment Is Nothing Then
                                CType(lObjAttachment, Attachment).Dispose()
                            ElseIf TypeOf lObjAttachment Is ReportDocument AndAlso Not lObjAttachment Is Nothing Then
                                lObjAttachment.Close()
                                lObjAttachment.Dispose()
                                lObjAttachment = Nothing
                            End If
                        Next
                    End If

                    If Request.QueryString("isFromStatements") <> Nothing AndAlso Request.QueryString("isFromStatements") = "true" Then
                        ' The statements key suffix mirrors the one used when the list was stored.
                        If Request.QueryString("ReportDoc") <> Nothing Then
                            Session("ReportAttachment" & Request.QueryString("ReportDoc").ToString()) = Nothing
                        End If
                    Else
                        Session("ReportAttachment") = Nothing
                    End If
                    Session("DynamicControls") = Nothing
                    Session("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) = Nothing
                    ''Deletes folder.
                    System.IO.Directory.Delete(lsAttachmentFolderPath, True)

                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False)
                End Try
            End Try

        End If
        ' Runs after the whole send attempt, but is skipped by the earlier Exit Sub paths. It
        ' drops the caller's report session entry and this invoice's dynamic attachment list.
        If Request.QueryString("ReportDoc") IsNot Nothing Then
            Session.Remove(Request.QueryString("ReportDoc"))
            Session.Remove("DynamicControls" & Me.ViewState("UniqueKeyInvoice"))
        End If
    End Sub

    ''' <summary>
    ''' The cancel path clears this window's session state and batch flags and empties the report
    ''' queue without disposing its entries. It deletes the exported files only from the shared
    ''' "ReportAttachment" list. A missing list makes the loop throw, and the error is swallowed.
    ''' </summary>
    Public Sub fp_CloseScreen()
        Session("DynamicControls") = Nothing
        Session("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) = Nothing

        If Request.QueryString("ReportDoc") IsNot Nothing Then
            Session.Remove(Request.QueryString("ReportDoc"))
        End If

        Try
            f_AttachmentName.Clear()
            gbAttachInvtoSingleEmail = False
            gs_EmailstrOption = ""
            g_ReportObject.Clear()
            Dim lArrTNames As New ArrayList

            lArrTNames = Session("ReportAttachment")
            For Each lObjAttachment As Object In lArrTNames
                'Kill file.
                If TypeOf lObjAttachment Is String Then
                    Kill(CType(lObjAttachment, String))
                    'Dispose attachments and report objects.
                ElseIf TypeOf lObjAttachment Is Attachment AndAlso Not lObjAttachment Is Nothing Then
                    CType(lObjAttachment, Attachment).Dispose()
                End If
            Next
            Session("ReportAttachment") = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The cancel button does all its work in fp_CloseScreen.
    ''' </summary>
    Protected Sub lnkCancel_Click(sender As Object, e As EventArgs) Handles lnkCancel.Click
        fp_CloseScreen()
    End Sub

    ''' <summary>
    ''' Adds one file as a checked checkbox in the user attachments panel and records it in this
    ''' invoice's session list. The label is the text after the last "%2F", and the tooltip is the
    ''' path with every "%2F" turned into "\". fp_SendMail reads that tooltip as the file to attach.
    ''' </summary>
    Private Sub fp_AddAttachments(ByVal pFilePath As String)
        Dim lcbxDynamic As New System.Web.UI.WebControls.CheckBox
        lcbxDynamic.Text = pFilePath.Substring(pFilePath.LastIndexOf("%2F") + 3)
        pFilePath = pFilePath.Replace("%2F", "\")
        lcbxDynamic.ToolTip = pFilePath
        lcbxDynamic.Checked = True
        lcbxDynamic.BackColor = System.Drawing.Color.AliceBlue

        Dim larrlist As ArrayList
        If Not Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) Is Nothing Then
            ' IDs follow the list length, so the third file gets "chk2". This keeps IDs unique
            ' within the list that DynamicCheckBoxState refers to.
            lcbxDynamic.ID = "chk" & CStr(CType(Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")), ArrayList).Count)
        Else
            lcbxDynamic.ID = "chk0"
        End If

        ' Stored checkboxes are put back on the panel first, so the new one appears after them.
        fp_RecreateDynamicControls()

        lcbxDynamic.Attributes.Add("onclick", "JavaScript:StoreState('" & lcbxDynamic.ID & "');")
        Me.pnlUserAttachments.Controls.Add(lcbxDynamic)
        larrlist = New System.Collections.ArrayList
        If Not Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) Is Nothing Then
            larrlist = Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice"))
            larrlist.Add(lcbxDynamic)
        Else
            larrlist.Add(lcbxDynamic)
        End If
        Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) = larrlist
        ' Clearing the field stops the same upload from being added again on the next postback.
        AttachmentTempName.Value = ""

    End Sub

    ''' <summary>
    ''' Re-adds every stored checkbox to the panel, wiring each click to StoreState with its ID.
    ''' </summary>
    Private Sub fp_RecreateDynamicControls()
        Dim larrlist As New ArrayList
        larrlist = Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice"))
        If Not Session.Item("DynamicControls" & Me.ViewState("UniqueKeyInvoice")) Is Nothing Then
            For Each lcbx As Object In larrlist
                lcbx.Attributes.Add("onclick", "JavaScript:StoreState('" & lcbx.ID() & "');")
                Me.pnlUserAttachments.Controls.Add(lcbx)
            Next
        End If
    End Sub

    Private Sub fp_Build_Automatic_BatchAttachments(MulitpleInvNums As String)
        ' The value is expected to end with a pipe, so the last split piece is skipped. For
        ' example, "A1|A2|" yields two formatted IDs joined by commas, while a value with no pipe
        ' yields none.
        Dim u_InvoiceNum_Split() As String = MulitpleInvNums.Split("|")

        Dim lsInvNumList As String = ""
        For ctr As Integer = 0 To u_InvoiceNum_Split.Length - 2
            lsInvNumList &= gf_GetFileLinkedRecordIDFormat(FileAttachmentEntryType.None, u_InvoiceNum_Split(ctr)) & ","
        Next
        If CType(lsInvNumList.Last, String) = "," Then
            lsInvNumList = lsInvNumList.Substring(0, lsInvNumList.Length - 1)
        End If

        Dim lsQuery As String = ""

        lsQuery = "SELECT COUNT(*) FROM LinkedFiles WHERE LinkedRecordID IN ( " & lsInvNumList & " );"

        ' The formatted list is kept for fp_Build_Automatic_Attachments with an empty invoice
        ' number, and for the batch contact lookup in Page_Load.
        ViewState("CurrentBatchInvoice") = lsInvNumList

        ' The confirm is raised only when at least one linked file exists; the answer comes back
        ' through hid_f.
        If gf_ExecuteQueryScalar(lsQuery, CType(Me.Session("cnGlobal"), OleDbConnection), "Integer") > 0 Then

            BQJavaScriptGlobalLib.Confirm("Would you like to automatically attach all file(s) linked to these Invoices to the Email message?", "hid_f")
        End If

    End Sub

    ''' <summary>
    ''' Works in two requests. The first request, with no hid_f posted, only checks for any linked
    ''' file and raises a confirm. The confirmation postback with hid_f = "1" reads every file: web
    ''' links are appended to the message text, and other paths become attachment checkboxes when a
    ''' text box is passed. Errors are logged.
    ''' </summary>
    Private Sub fp_Build_Automatic_Attachments(ByVal pInvoiceNumber As String, Optional ByRef pTxtAttachment As System.Web.UI.WebControls.TextBox = Nothing)
        Dim lsQuery As String = ""
        Dim lRDR As IDataReader = Nothing
        Dim larr_FileUrl As ArrayList = Nothing
        Dim lsFilePath As String

        ' The batch query applies only when no invoice number is given, batch mode is on and the
        ' invoice list exists in ViewState; otherwise one invoice's files are queried.
        If pInvoiceNumber = "" AndAlso Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True AndAlso Not ViewState("CurrentBatchInvoice") Is Nothing Then
            lsQuery = "SELECT FileUrl FROM LinkedFiles WHERE LinkedRecordID IN ( " & ViewState("CurrentBatchInvoice") & " );"
        Else
            lsQuery = "SELECT FileUrl FROM LinkedFiles WHERE LinkedRecordID=" & gf_GetFileLinkedRecordIDFormat(FileAttachmentEntryType.None, pInvoiceNumber) & ";"
        End If

        Try
            lRDR = gf_ExecuteReader(lsQuery, CType(Me.Session("cnGlobal"), OleDbConnection))
            If lRDR.Read Then
                ' The first reader only proves that a row exists and is closed before a second
                ' reader walks all rows.
                gp_CloseReader(lRDR)
                If Request.Form("hid_f") Is Nothing Then
                    BQJavaScriptGlobalLib.Confirm("Would you like to automatically attach all file(s) linked to this Invoice record to the Email message?", "hid_f")
                Else
                    If Request.Form("hid_f") = "1" Then
                        lRDR = gf_ExecuteReader(lsQuery, CType(Me.Session("cnGlobal"), OleDbConnection))
                        While lRDR.Read
                            If lRDR.Item("FileUrl") IsNot DBNull.Value Then
                                lsFilePath = CType(lRDR.Item("FileUrl"), String)

                                If gf_IsWebLink(lsFilePath) Then
                                    txtMessage.Text &= ControlChars.CrLf & ControlChars.CrLf & "Attached URL:" & ControlChars.CrLf & lsFilePath

                                Else
                                    If larr_FileUrl Is Nothing Then
                                        larr_FileUrl = New ArrayList
                                    End If
                                    larr_FileUrl.Add(lsFilePath)
                                    If Not pTxtAttachment Is Nothing Then
                                        ' Backslashes become "%2F" to fit fp_AddAttachments. For
                                        ' example, "D:\Files\a.pdf" becomes "D:%2FFiles%2Fa.pdf",
                                        ' labelled "a.pdf", with the tooltip restored to
                                        ' "D:\Files\a.pdf".
                                        fp_AddAttachments(lsFilePath.Replace("\", "%2F"))
                                    End If
                                End If
                            End If
                        End While
                        gp_CloseReader(lRDR)
                    End If
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        Finally
            gp_CloseReader(lRDR)
        End Try
    End Sub

    ''' <summary>
    ''' On every request, the To, CC and BCC boxes get the client autocomplete over the
    ''' "EmailSuggestions" data, and the suggestion list hides when a box loses focus.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        txtTo.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmailSuggestions',false)")
        txtTo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtTo');")

        txtCC.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmailSuggestions',false)")
        txtCC.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCC')")
        txtBCC.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmailSuggestions',false)")
        txtBCC.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtBCC')")
    End Sub

    ''' <summary>
    ''' Inserts a ProjectJournal row for the invoice's project, using a new GUID, today's date, the
    ''' current user, the memo, fixed status and type values, the invoice as LinkID and the current
    ''' UTC time. Failures are logged rather than raised.
    ''' </summary>
    Private Sub fp_MakeJournalEntry(ByVal pMemo As String, ByVal ls_inv As String)
        Dim lsGuid As String
        Dim ls_projectid As String
        Dim ls_SQL As String
        Dim cnnDataEntryInfo As OleDbConnection

        Try
            cnnDataEntryInfo = CType(Session("cnGlobal"), OleDbConnection)

            ls_projectid = gf_ExecuteQueryScalar("SELECT ProjectID FROM TransactionTable Where TransactionInvNum ='" & Replace(ls_inv, "'", "''") & "'", cnnDataEntryInfo)

            Dim lguidThisGuid As System.Guid
            lguidThisGuid = System.Guid.NewGuid()
            lsGuid = lguidThisGuid.ToString()

            ls_SQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
            ls_SQL = ls_SQL & "LinkID,LastUpdated) VALUES("

            ' JET takes a "{guid {...}}" literal; other providers take the GUID as a quoted string
            ' in braces.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_SQL = ls_SQL & " {guid {" & lsGuid & "}},'"
            Else
                ls_SQL = ls_SQL & " '{" & lsGuid & "}','"
            End If

            ls_SQL = ls_SQL & ls_projectid & "',"

            ' SQL dates are quoted; other providers use "#" delimiters.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_SQL = ls_SQL & "'" & MakeUSDATE(Today(), False) & "','"
            Else
                ls_SQL = ls_SQL & "#" & MakeUSDATE(Today(), False) & "#,'"
            End If

            ls_SQL += Replace(CStr(Session("gs_UserID")), "'", "''") & "','"
            ls_SQL = ls_SQL & Replace(pMemo, "'", "''") & "',-1,2,'"
            ls_SQL = ls_SQL & Replace(ls_inv, "'", "''") & "',"
            ls_SQL = ls_SQL & gf_AppendSQLInsertString(MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), False), "DATE", CStr(Session("gs_DataProvider")))
            ls_SQL = ls_SQL & ");"

            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQL)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string unless the user's IREmailTo setting is "Client" and the invoice's
    ''' project has SendInvToContact set. Then, with bringEmailCliCon False, it returns the project
    ''' client's email; with True, it returns the project contact's email.
    ''' </summary>
    Private Function fp_EmailSendToCliContact(ByVal invoiceNum As String, Optional ByVal bringEmailCliCon As Boolean = False) As String
        If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("IREmailTo"), "", True, Session("gs_UserID").ToString(), False) <> "Client" Then
            Return ""
        End If

        Dim lsEmail As String = ""
        Dim lsProjectID As String = gf_ExecuteQueryScalar("SELECT ProjectID FROM TransactionTable WHERE TransactionInvNum='" & Replace(invoiceNum, "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
        Dim lbSendToCliContact As Boolean = CBool(gf_ExecuteQueryScalar("SELECT SendInvToContact FROM Project WHERE ProjectID = '" & lsProjectID & "';", CType(Session("cnGlobal"), OleDbConnection)))
        Dim lsClientID As String
        Dim lsCliConID As String

        If lbSendToCliContact = True Then
            If bringEmailCliCon = False Then
                lsClientID = gf_ExecuteQueryScalar("SELECT ClientID FROM Project WHERE ProjectID = '" & lsProjectID & "';", CType(Session("cnGlobal"), OleDbConnection))
                If lsClientID <> "" Then
                    lsEmail = gf_ExecuteQueryScalar("SELECT ClientEmail FROM Client WHERE ClientID = '" & lsClientID & "';", CType(Session("cnGlobal"), OleDbConnection))
                End If
            Else
                lsCliConID = gf_ExecuteQueryScalar("SELECT CliConID FROM Project WHERE ProjectID = '" & lsProjectID & "';", CType(Session("cnGlobal"), OleDbConnection))
                If lsCliConID <> "" Then
                    lsEmail = gf_ExecuteQueryScalar("SELECT CliConEmail FROM ClientContact WHERE CliConID = '" & lsCliConID & "';", CType(Session("cnGlobal"), OleDbConnection))
                End If
            End If
        End If

        Return lsEmail
    End Function

    ''' <summary>
    ''' Returns "" unless the user's IREmailTo setting is "Client". In multiple mode invoiceNum is
    ''' an already formatted comma list placed inside IN, and the first project in reader order with
    ''' SendInvToContact and a contact gives the returned address. In single mode it goes from
    ''' invoice to project, then contact, then that contact's email.
    ''' </summary>
    Private Function fp_GetCliContactEmailID(ByVal invoiceNum As String, Optional ByVal bringEmailCliCon As Boolean = False, Optional ByVal MultipleMode As Boolean = False) As String
        Dim lsEmail As String = ""
        Dim lbSendToCliContact As Boolean
        Dim lsProjectID As String
        Dim lsRecSet As IDataReader
        Dim lsCliContactID As String
        Dim lsCliContactID_ER As String
        Dim lsCliContactEmail As String
        Dim retrunTempLsCliContID As String

        If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), CStr("IREmailTo"), "", True, Session("gs_UserID").ToString(), False) <> "Client" Then
            Return ""
        End If

        lsCliContactID = ""
        'If Multiple attachments then get related Clientcononctact id
        If MultipleMode = True Then

            lsRecSet = Nothing
            Try
                lsRecSet = gf_ExecuteReader("SELECT ProjectID FROM TransactionTable WHERE TransactionInvNum IN ( " & invoiceNum & " );", CType(Session("cnGlobal"), OleDbConnection))
                While lsRecSet.Read
                    If IsSendToClienContact(lsRecSet.Item("ProjectID")) = True Then
                        lsCliContactID_ER = gf_ExecuteQueryScalar("SELECT CliConID FROM Project WHERE ProjectID = '" & lsRecSet.Item("ProjectID") & "';", CType(Session("cnGlobal"), OleDbConnection))
                        If lsCliContactID_ER <> "" Then
                            lsCliContactEmail = gf_ExecuteQueryScalar("SELECT CliConEmail FROM ClientContact WHERE CliConID = '" & lsCliContactID_ER & "';", CType(Session("cnGlobal"), OleDbConnection))
                            retrunTempLsCliContID = lsCliContactEmail
                            Return retrunTempLsCliContID

                        End If
                    End If
                End While
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            End Try

            Return ""
        End If

        lsProjectID = gf_ExecuteQueryScalar("SELECT ProjectID FROM TransactionTable WHERE TransactionInvNum='" & Replace(invoiceNum, "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

        'see if there is the associated project got to "SendInvToContact" when opeted it,
        'and Proposal/Invoice
        'if not get back the appropiate email address from clientContact listing

        lbSendToCliContact = CBool(IsSendToClienContact(lsProjectID))

        If lbSendToCliContact = True Then
            lsCliContactID = gf_ExecuteQueryScalar("SELECT CliConID FROM Project WHERE ProjectID = '" & lsProjectID & "';", CType(Session("cnGlobal"), OleDbConnection))
            If lsCliContactID <> "" Then
                lsCliContactEmail = gf_ExecuteQueryScalar("SELECT CliConEmail FROM ClientContact WHERE CliConID = '" & lsCliContactID & "';", CType(Session("cnGlobal"), OleDbConnection))
                lsEmail = lsCliContactEmail

                Return lsCliContactEmail
            Else
                Return ""
            End If
        Else
            Return lsEmail
        End If
    End Function


    ''' <summary>
    ''' Follows the invoice to its project, then to the client, and returns the client's email. The
    ''' result is empty when no client ID is found.
    ''' </summary>
    Private Function fp_GetClientEMailID(ByVal invoiceNum As String)
        Dim lsProjectID As String = ""
        Dim lsClientid As String
        Dim lsEmail As String = ""


        lsProjectID = gf_ExecuteQueryScalar("SELECT ProjectID FROM TransactionTable WHERE TransactionInvNum='" & Replace(invoiceNum, "'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
        lsClientid = gf_ExecuteQueryScalar("SELECT ClientID FROM Project WHERE ProjectID = '" & lsProjectID & "';", CType(Session("cnGlobal"), OleDbConnection))
        If lsClientid <> "" Then
            lsEmail = gf_ExecuteQueryScalar("SELECT ClientEmail FROM Client WHERE ClientID = '" & lsClientid & "';", CType(Session("cnGlobal"), OleDbConnection))
        End If
        Return lsEmail
    End Function

    ''' <summary>
    ''' Reads the project's SendInvToContact value and converts it with CBool.
    ''' </summary>
    Private Function IsSendToClienContact(ByVal ls_AssociatedProjectID As String)
        Dim lbSendToCliContact As Boolean = CBool(gf_ExecuteQueryScalar("SELECT SendInvToContact FROM Project WHERE ProjectID = '" & ls_AssociatedProjectID & "';", CType(Session("cnGlobal"), OleDbConnection)))
        Return lbSendToCliContact
    End Function
#End Region

End Class
