Imports System.Web.Hosting
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.SqlClient

Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Module mdlReports
#Region "Procedures"

#End Region

    '' ''Exports the report to disk in the requested format
    Public Function gf_ConvertToExportFormat(ByVal pRpt As ReportDocument, ByVal pFormat As String) As Boolean
        Dim lsRptExpFolderPath As String
        Dim loDiskOption As DiskFileDestinationOptions = ExportOptions.CreateDiskFileDestinationOptions
        Dim loExportOpt As New ExportOptions
        Dim lsFileName As String
        Dim lsReportExp As String
        Dim lsEasyName As String
        ' Starts empty and receives a full path only when pFormat matches a Case below. The batch
        ' list appends whatever value it holds.
        lsFileName = ""

        gp_EnsureReportExportFolder()
        ' An empty format is read as PDF. A value named by no Case below leaves the file name
        ' empty, and the export options get no destination or format.
        If pFormat = "" Then pFormat = "PDF"
        Try
            lsRptExpFolderPath = gf_GetReportExportsPhysicalFolderPath(False)
            lsReportExp = System.IO.Path.GetFileName(pRpt.FileName)
            ' For a report loaded from C:\Rpt\Invoice.rpt, the previous line keeps Invoice.rpt and
            ' this one strips it to Invoice.
            lsEasyName = IO.Path.GetFileNameWithoutExtension(lsReportExp)
            ' A fresh GUID gives Invoice_ followed by the 36-character GUID text. Two exports of
            ' one report therefore do not share a path unless the custom name below replaces it.
            lsEasyName = lsEasyName & "_" & Guid.NewGuid.ToString()
            Dim sInvoiceNum As String = ""
            Dim seperator() As String = New String() {"AND"}
            ' The invoice number is read only when the upper-cased formula splits on AND into at
            ' least two non-empty pieces. A formula with a single condition leaves sInvoiceNum
            ' empty.
            If pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then
                If pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries)(0).Split("=").Length > 1 Then
                    ' Example: {TransactionTable.TransactionInvNum} = '1001' and {Client.ClientID}
                    ' = 7 gives a first piece whose text after = is  '1001' . Its spaces and
                    ' quotes are kept, and that raw text goes to the setting lookup.
                    sInvoiceNum = pRpt.RecordSelectionFormula.ToUpper().Split(seperator, StringSplitOptions.RemoveEmptyEntries)(0).Split("=")(1)
                End If
            End If
            Dim sCustomPdfName As String
            ' A non-empty setting for that invoice number replaces the GUID name after special
            ' characters are removed. The path then depends only on that setting. An empty result
            ' keeps the GUID name.
            sCustomPdfName = fp_GetPDFInvoiceAttachmentSetting(sInvoiceNum)
            If sCustomPdfName <> "" Then
                lsEasyName = fp_RemoveSpecialCharactersFileName(sCustomPdfName)
            End If
            ' Each branch builds folder\name plus its own extension and points the shared disk
            ' options at it. PDF and PDFEXPORT give .pdf, EXCEL .xls, DOC .doc, RTF .rtf, CSV .csv
            ' and XML .xml.
            Select Case pFormat
                Case "PDF", "PDFEXPORT"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".pdf"

                    Dim loPDFOption As PdfRtfWordFormatOptions = ExportOptions.CreatePdfFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.PortableDocFormat
                Case "EXCEL"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".xls"
                    Dim loXLSOption As ExcelFormatOptions = ExportOptions.CreateExcelFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.Excel
                Case "DOC"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".doc"
                    Dim loDOCOption As PdfRtfWordFormatOptions = ExportOptions.CreatePdfRtfWordFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.WordForWindows
                Case "RTF"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".rtf"
                    Dim loRTFOption As EditableRTFExportFormatOptions = ExportOptions.CreateEditableRTFExportFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.RichText
                Case "CSV"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".csv"
                    Dim loCSVOption As CharacterSeparatedValuesFormatOptions = ExportOptions.CreateCharacterSeparatedValuesFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.CharacterSeparatedValues
                Case "XML"
                    lsFileName = lsRptExpFolderPath & "\" & lsEasyName & ".xml"
                    Dim loXMLOption As XmlExportFormatOptions = ExportOptions.CreateXmlExportFormatOptions
                    loDiskOption.DiskFileName = lsFileName
                    loExportOpt.ExportDestinationOptions = loDiskOption
                    loExportOpt.ExportDestinationType = ExportDestinationType.DiskFile
                    loExportOpt.ExportFormatType = ExportFormatType.Xml
            End Select
            ' Export writes to the path chosen above. If it fails, the session updates below are
            ' skipped and control goes to the Catch.
            pRpt.Export(loExportOpt)
            ' The Nothing test comes first, so the comparison with True runs only on a stored
            ' value. In batch mode each path is appended followed by Chr(254). Two exports leave
            ' A.pdf, Chr(254), B.pdf, Chr(254), with a trailing separator.
            If Not HttpContext.Current.Session("BatchOnInvoiceTemplates") Is Nothing AndAlso HttpContext.Current.Session("BatchOnInvoiceTemplates") = True Then
                HttpContext.Current.Session("BatchPDF_Files") += lsFileName & Chr(254)
            End If
            ' Holds the base name without folder or extension. Each call overwrites it, so only
            ' the most recent export's name remains.
            HttpContext.Current.Session("FilenameWithoutExtension") = lsEasyName
        Catch loEx As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Counts TransactionTable rows whose TransactionInvNum equals the argument, on the session's
    ''' CnGlobal connection. Single quotes are removed, not doubled, so 10'01 is searched as 1001.
    ''' </summary>
    Private Function gp_IsInvoiceNumExists(ByVal pInvNum As String) As Boolean

        Dim ls_sql As String

        ls_sql = "SELECT COUNT(*) FROM " _
        & "TransactionTable " _
        & "WHERE TransactionInvNum='" & pInvNum.Replace("'", "") & "';"

        ' The scalar is compared as text. Only the string 0 gives False, and any other result
        ' gives True.
        If gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("CnGlobal")) = "0" Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' The format name becomes a numeric code for the email form. The report is then either queued
    ''' for one combined email, or stored in session and passed to frmGlobalEmail.aspx by popup
    ''' script or server transfer.
    ''' </summary>
    Private Sub gp_SendReportMail(ByVal pReportDoc As ReportDocument, ByVal pFormat As String, ByVal pTo As String, ByVal pSubject As String, Optional ByVal InvoiceNum As String = "", Optional ByVal ReportType As String = "REPORT", Optional ByVal OpenGlobalEmailForm As Boolean = False, Optional ByVal pFromStatements As Boolean = False)
        Dim lsReportExp As String
        Dim lsRptEasyName As String
        Dim lsEasyName As String
        Dim lsSQL As String
        Dim sDefaultFileName As String
        Try
            lsEasyName = ""
            lsReportExp = ""
            lsSQL = ""
            ' Holds only an extension. It stays .pdf for PDF and for any unlisted format, and an
            ' unlisted pFormat is also passed through unchanged as EmailType.
            sDefaultFileName = ".pdf"

            Select Case pFormat
                Case "PDF"
                    pFormat = "0"
                Case "EXCEL"
                    pFormat = "1"
                    sDefaultFileName = ".xls"
                Case "WORD"
                    pFormat = "2"
                    sDefaultFileName = ".doc"
            End Select
            ' With the module flag set, the report is only added to g_ReportObject and the
            ' recipient saved in session. No name lookup, session key or email form happens on
            ' this path.
            If gbAttachInvtoSingleEmail = True Then
                g_ReportObject.Add(pReportDoc)
                HttpContext.Current.Session("EmailTo") = pTo
            Else
                lsReportExp = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1)
                ' Takes the text between the last backslash and the last dot, then adds the
                ' extension. For C:\Rpt\Invoice.rpt the start is 7 and the length is 14 - 1 - 6 =
                ' 7, giving Invoice. With EXCEL the result is Invoice.xls.
                lsEasyName = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1, pReportDoc.FileName.LastIndexOf(".") - 1 - pReportDoc.FileName.LastIndexOf("\")) & sDefaultFileName
                lsRptEasyName = ""
                ' Finds the report's display name by its file name, with quotes doubled for the
                ' SQL literal, so O'Brien.rpt is matched as 'O''Brien.rpt'. The result is sent as
                ' EasyName.
                lsSQL = "SELECT ReportName FROM ReportList " & _
                "WHERE ReportFileName = '" & lsReportExp.Replace("'", "''") & "';"

                lsRptEasyName = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("CnGlobal"))
                Dim lsExportType As String = ""

                'Use unique key for each invoice report added to an attachment
                HttpContext.Current.Session("UniqueKeyInvoice") += 1 'for each report increment
                ' The counter is raised before the key is built, so a session's first report gets
                ' TempSession1 and its third gets TempSession3. This key is sent as ReportDoc in
                ' the form URL.
                Dim lsUniqueKey As String = "TempSession" & HttpContext.Current.Session("UniqueKeyInvoice")
                Dim lsReportFullFileName As String = ""

                ' RptInEmail is overwritten by every call, while each numbered key keeps its own
                ' report.
                If pReportDoc.FileName <> "" Then
                    lsReportFullFileName = pReportDoc.FileName.Substring(pReportDoc.FileName.LastIndexOf("\") + 1)
                    HttpContext.Current.Session("RptInEmail") = pReportDoc
                    HttpContext.Current.Session(lsUniqueKey) = pReportDoc
                Else
                    ' Without a file name, both values come from the ReportDocument in Session
                    ' currentReport, and no numbered key is stored. A missing or
                    ' non-ReportDocument value throws and lands in the Catch.
                    lsReportFullFileName = CType(HttpContext.Current.Session("currentReport"), ReportDocument).FileName.Substring(CType(HttpContext.Current.Session("currentReport"), ReportDocument).FileName.LastIndexOf("\") + 1)
                    HttpContext.Current.Session("RptInEmail") = CType(HttpContext.Current.Session("currentReport"), ReportDocument)
                End If
                If OpenGlobalEmailForm = True Then
                    If pFromStatements Then
                        ' FileName drops .pdf and .xls but not .doc, so a Word export sends
                        ' Invoice.doc. Free-text values are URL-encoded so spaces or ampersands do
                        ' not split the query string. Only isFromStatements=true differs from the
                        ' next branch.
                        HttpContext.Current.Response.Write("<script language=Javascript>var nwnd=window.open('frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & HttpUtility.UrlEncode(lsRptEasyName) & "&FileName=" _
                        & HttpUtility.UrlEncode(lsEasyName.Replace(".pdf", "").Replace(".xls", "")) & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & HttpUtility.UrlEncode(pTo) & "&pSubject=" & HttpUtility.UrlEncode(pSubject) & "&pInvNumber=" _
                          & HttpUtility.UrlEncode(InvoiceNum) & "&pReportType=INVOICE&FullFileName=" _
                         & HttpUtility.UrlEncode(lsReportFullFileName) & "&isFromStatements=true" _
                          & "','', 'status=0,top=300,left=250,toolbar=0,height=500,scrollbars=0,resizable=0, width=600,scrollbars=0,resizable=0');</script>")
                    Else
                        HttpContext.Current.Response.Write("<script language=Javascript>var nwnd=window.open('frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & HttpUtility.UrlEncode(lsRptEasyName) & "&FileName=" _
            & HttpUtility.UrlEncode(lsEasyName.Replace(".pdf", "").Replace(".xls", "")) & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & HttpUtility.UrlEncode(pTo) & "&pSubject=" & HttpUtility.UrlEncode(pSubject) & "&pInvNumber=" _
              & HttpUtility.UrlEncode(InvoiceNum) & "&pReportType=INVOICE&FullFileName=" _
             & HttpUtility.UrlEncode(lsReportFullFileName) _
                              & "','', 'status=0,top=300,left=250,toolbar=0,height=500,scrollbars=0,resizable=0, width=600,scrollbars=0,resizable=0');</script>")
                    End If
                Else
                    ' Server.Transfer ends the request by raising ThreadAbortException. The Catch
                    ' below receives it, but the runtime raises it again after the handler, so the
                    ' transfer still completes.
                    HttpContext.Current.Server.Transfer("ReportCenter/frmGlobalEmail.aspx?EmailType=" & pFormat & "&EasyName=" & HttpUtility.UrlEncode(lsRptEasyName) & "&FileName=" _
                          & HttpUtility.UrlEncode(lsEasyName.Replace(".pdf", "").Replace(".xls", "")) & "&ReportDoc=" & lsUniqueKey & "&EmailTo=" & HttpUtility.UrlEncode(pTo) & "&pSubject=" & HttpUtility.UrlEncode(pSubject) & "&pInvNumber=" _
                                            & HttpUtility.UrlEncode(InvoiceNum) & "&pReportType=INVOICE&FullFileName=" _
                                           & HttpUtility.UrlEncode(lsReportFullFileName))
                End If

            End If
        Catch Ex As Exception
            Dim lsMsg As String = Ex.Message
        End Try
    End Sub

#Region " Dataset Related "

#End Region 'Dataset Related

End Module
