' Turns an encrypted report request into a printed, previewed, exported or emailed report.
' Page_Load picks one of three paths from session flags: a per-client batch that attaches invoices
' to one email, a batch over invoice templates, or a single report. The single-report and
' per-client paths both run fp_PrintContextReport. It decodes name=value parameters, reads
' one-shot user settings and blanks them after reading, and passes everything to
' mdlReports.gp_PrintReportNET. The per-client batch steps through its client list by transferring
' back to this page with a growing batchIndex, keeping the list length and current index in
' session. Results reach the browser as injected script that opens, focuses or closes windows.
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Specialized

''' <summary>
''' Landing page for context reports. It holds no state between requests except what it keeps in
''' session, ViewState and the user settings table.
''' </summary>
Public Class ContextReportLanding
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Client IDs for the per-client batch, split from Session("BatchClients") on Chr(254).
    ''' Page_Load fills it and uses it within the same request.
    ''' </summary>
    Dim farr_BatClients() As String
    ''' <summary>
    ''' Invoice template names for the template batch, split from Session("BatchInvoiceTemplates")
    ''' on Chr(254) in fp_BatchPrintContextReport.
    ''' </summary>
    Dim farr_BatInvTemplates() As String

    ''' <summary>
    ''' Routes each request. The per-client batch is checked first, then the template batch; only
    ''' when neither session flag is True does it print a single report with no client ID.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The Nothing test comes first, so a session without the flag falls through to the next
        ' branch instead of comparing Nothing to True.
        If Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True Then
            If HttpContext.Current.Session("BatchClients") IsNot Nothing Then
                ' The client list is re-split on every request that still has BatchClients in
                ' session, including the self-transfers made for later clients. BatchInitiate is
                ' reset to False here and set back to True below only when a batchIndex is
                ' present.
                farr_BatClients = HttpContext.Current.Session("BatchClients").ToString.Split(Chr(254))
                ViewState("BatchInitiate") = False
                Session("Batch_Client_Length") = farr_BatClients.Count
                ' A freshly loaded client list starts with an empty shared report collection.
                mdlReports.g_ReportObject.Clear()
            End If

            ' batchIndex arrives only on transfers for the second and later clients. For those,
            ' BatchInitiate=True later sends the final email step through Server.Transfer instead
            ' of a popup.
            If Not (Request.QueryString("batchIndex") Is Nothing) Then
                ViewState("BatchInitiate") = True
                Session("Batch_Client_Index") = Request.QueryString("batchIndex")
            End If
            ' Session("Batch_Client_Index") must already hold a valid position in farr_BatClients.
            ' It is set from batchIndex on later clients, so the first client relies on a value
            ' put in session before this page runs.
            Call fp_PrintContextReport(farr_BatClients(Session("Batch_Client_Index")))
            Exit Sub
        ElseIf Not Session("BatchOnInvoiceTemplates") Is Nothing AndAlso Session("BatchOnInvoiceTemplates") = True Then
            If Session("BatchInvoiceTemplates") Is Nothing Then
                ' The template list is read from the user's INV_TEMPLATE_BATCHES setting and then
                ' blanked, so each stored list is consumed once.
                Session("BatchInvoiceTemplates") = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "INV_TEMPLATE_BATCHES", "", True, HttpContext.Current.Session("gs_UserID").ToString)
                mdlGProc.gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "INV_TEMPLATE_BATCHES", "", True, HttpContext.Current.Session("gs_UserID").ToString)
            End If
            Call fp_BatchPrintContextReport()
            ' Clearing the session copy after printing makes the next template batch reload from
            ' settings.
            Session("BatchInvoiceTemplates") = Nothing
            Exit Sub
        End If

        Call fp_PrintContextReport()
    End Sub

    ''' <summary>
    ''' Builds the report parameters and prints one report. In batch mode it prints one invoice per
    ''' entry for clientID. Parameters come from an encrypted ReportCenterReportInfo query value, or
    ''' in batch mode from a per-client setting. The result then decides whether to show an alert,
    ''' open a PDF, open a viewer window or continue the batch.
    ''' </summary>
    Public Sub fp_PrintContextReport(Optional clientID As String = "")

        Dim rptName As String = ""
        Dim vFormulaCount As String = ""
        Dim vFormulaName As String = ""
        Dim vFormulaValue As String = ""
        Dim vAppendFormula As String = ""
        Dim vformula As String = ""
        Dim strEmailTo As String = ""
        Dim strInvNumber As String = ""
        Dim vBQSDataSetParamKey As String = ""
        Dim vReportString As String = ""
        Dim EmailNoPreview As Boolean

        Try
            Dim pg As Page
            pg = TryCast(HttpContext.Current.Handler, Page)
            ' Parameter parsing runs only when the request has a query string. Otherwise every
            ' report value stays empty and only the settings-driven steps below run.
            If HttpContext.Current.Request.QueryString IsNot Nothing AndAlso HttpContext.Current.Request.QueryString.Count > 0 Then
                Dim strQueryString As String
                strQueryString = Request.QueryString("ReportCenterReportInfo")

                If Not Session("gbAttachInvtoSingleEmail") Is Nothing AndAlso Session("gbAttachInvtoSingleEmail") = True Then
                    gbAttachInvtoSingleEmail = True

                    ' In batch mode the per-client BATCH_CLIENT_INVOICE_PARAMS_<clientID> setting
                    ' replaces the query string. It is URL-decoded and then blanked, so it can be
                    ' read once only.
                    strQueryString = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_CLIENT_INVOICE_PARAMS_" + clientID, "", True, HttpContext.Current.Session("gs_UserID").ToString)
                    strQueryString = Server.UrlDecode(strQueryString)
                    mdlGProc.gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_CLIENT_INVOICE_PARAMS_" + clientID, "", True, HttpContext.Current.Session("gs_UserID").ToString)
                End If

                If strQueryString Is Nothing Then
                    Response.Write("Report Center Application needs calling application")
                    Response.End()
                End If

                ' Both sources are decrypted as a whole. An empty result is treated the same as a
                ' missing one.
                strQueryString = DoDecryptSafeMode(strQueryString)

                If strQueryString = "" Then
                    Response.Write("Report Center Application needs calling application")
                    Response.End()
                End If

                Dim pNameValueCollection As NameValueCollection

                ' Escaping % and + first makes ParseQueryString keep them literally. For example,
                ' "v=5%+x" yields "5%+x" instead of a decoded or space-substituted value.
                pNameValueCollection = HttpUtility.ParseQueryString(strQueryString.Replace("%", "%25").Replace("+", "%2B"))
                ' A missing pEmailNoPreview means False. Any present value must convert with
                ' CBool.
                EmailNoPreview = CBool(If(pNameValueCollection.GetValues("pEmailNoPreview") IsNot Nothing, pNameValueCollection.GetValues("pEmailNoPreview")(0), False))

                ' PRorPV selects the output mode; with no value it defaults to "PV" (preview).
                vReportString = If(pNameValueCollection.GetValues("PRorPV") IsNot Nothing, pNameValueCollection.GetValues("PRorPV")(0), "PV")

                Session("LoadingDivPresent") = False
                ' The waiting banner is written and flushed before the report work starts. This
                ' happens only on a first load and only for modes other than PDFEXPORT, EXCEL and
                ' DOC. The Finally block later hides it by its id LoadingDivC.
                If Not Page.IsPostBack AndAlso vReportString.ToUpper() <> "PDFEXPORT" AndAlso vReportString.ToUpper() <> "EXCEL" AndAlso vReportString.ToUpper() <> "DOC" Then
                    If EmailNoPreview = True Then
                        Response.Write("<center><div id='LoadingDivC'  Style='top:100px;background-color: #6E9B2B;color: White;font-size: large;border: dotted 1px White;padding: 9px;margin-left: auto;margin-right: auto;'> Sending Notifications and Emails... </div></center>")
                        Response.Flush()
                    Else
                        Response.Write("<center><div id='LoadingDivC'  Style='top:100px;background-color: #6E9B2B;color: White;font-size: large;border: dotted 1px White;padding: 9px;margin-left: auto;margin-right: auto;'> Processing Request... Please Wait! </div></center>")
                        Response.Flush()
                    End If

                    Session("LoadingDivPresent") = True
                End If

                rptName = If(pNameValueCollection.GetValues("ReportName") IsNot Nothing, pNameValueCollection.GetValues("ReportName")(0), "")
                ' Outside batch mode each field is encrypted separately and needs its own
                ' decryption. In batch mode the whole parameter string was already decrypted once.
                If gbAttachInvtoSingleEmail = False Then rptName = DoDecryptSafeMode(rptName)

                If Not Session("MemorizedDashboard") Is Nothing AndAlso Session("MemorizedDashboard") = True Then
                    ' The substring keeps the leading backslash: "C:\R\Inv.rpt" gives "\Inv.rpt".
                    ' A name with no backslash makes LastIndexOf return -1, and Substring then
                    ' raises into the outer Catch.
                    Session("MemorizedReportFile") = rptName.Substring(rptName.LastIndexOf("\"))
                    Server.Transfer("ReportCenter/MoreReports.aspx", True)
                End If

                vFormula = If(pNameValueCollection.GetValues("SelectionFormula") IsNot Nothing, pNameValueCollection.GetValues("SelectionFormula")(0), "")
                ' Outside batch mode, each field is encrypted separately inside the request.
                If gbAttachInvtoSingleEmail = False Then
                    vFormula = DoDecryptSafeMode(vFormula)
                End If

                ' A BR_SELFOR_ value is a settings key, not a formula. The real formula is read
                ' from that key. Then every BQSTable row whose name starts with the key minus its
                ' last two characters is deleted; for example, "BR_SELFOR_12_1" clears rows
                ' starting "BR_SELFOR_12".
                If vFormula.Contains("BR_SELFOR_") Then
                    Dim paramName As String
                    paramName = vFormula.Substring(0, vFormula.Length - 2)
                    vFormula = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), vFormula, String.Empty)
                    mdlGDataAccess.gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM BQSTable WHERE ParamName LIKE '" + paramName.Replace("'", "''") + "%'")
                End If

                ' Missing fields default to empty, except FormulaCount ("0") and AppendFormula
                ' ("True").
                vFormulaCount = If(pNameValueCollection.GetValues("FormulaCount") IsNot Nothing, pNameValueCollection.GetValues("FormulaCount")(0), "0")
                vFormulaName = If(pNameValueCollection.GetValues("FormulaName") IsNot Nothing, pNameValueCollection.GetValues("FormulaName")(0), "")
                vFormulaValue = If(pNameValueCollection.GetValues("FormulaValue") IsNot Nothing, pNameValueCollection.GetValues("FormulaValue")(0), "")
                strEmailTo = If(pNameValueCollection.GetValues("EmailString") IsNot Nothing, pNameValueCollection.GetValues("EmailString")(0), "")
                vAppendFormula = If(pNameValueCollection.GetValues("AppendFormula") IsNot Nothing, pNameValueCollection.GetValues("AppendFormula")(0), "True")
                strInvNumber = If(pNameValueCollection.GetValues("pInvNumber") IsNot Nothing, pNameValueCollection.GetValues("pInvNumber")(0), "")
                vBQSDataSetParamKey = If(pNameValueCollection.GetValues("pBQSDataSetParamKey") IsNot Nothing, pNameValueCollection.GetValues("pBQSDataSetParamKey")(0), "")

                If gbAttachInvtoSingleEmail = False Then
                    vFormulaName = DoDecryptSafeMode(vFormulaName)
                    vFormulaValue = DoDecryptSafeMode(vFormulaValue)
                End If

                If strEmailTo <> "" AndAlso gbAttachInvtoSingleEmail = False Then
                    strEmailTo = DoDecryptSafeMode(strEmailTo)
                End If

                If strInvNumber <> "" AndAlso gbAttachInvtoSingleEmail = False Then
                    strInvNumber = DoDecryptSafeMode(strInvNumber)
                End If

                ' Session("IR_TransNum") is updated only when an invoice number was supplied, so
                ' an earlier value survives requests without one.
                If strInvNumber <> String.Empty Then
                    Session("IR_TransNum") = strInvNumber
                End If
            End If

            Dim strRN As String
            ' RoutingNumber is a one-shot flag. It is read and then blanked so that it affects
            ' only this request.
            strRN = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "RoutingNumber", "", True, Session("gs_UserID"))
            mdlGProc.gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "RoutingNumber", "", True, Session("gs_UserID"))

            Dim farrFormulaNames() As String = Nothing
            Dim farrFormulaValues() As String = Nothing
            If vFormulaName <> "" Then
                farrFormulaNames = vFormulaName.Split("|")
            End If

            ' When the flag is "true", the formula values are kept whole instead of split. For
            ' example, "A|B" stays as the single element "A|B". The flag is also cleared on this
            ' path.
            If (vFormulaValue <> "") And (strRN <> "true") Then
                farrFormulaValues = vFormulaValue.Split("|")
            Else
                ReDim farrFormulaValues(0)
                farrFormulaValues(0) = vFormulaValue
                strRN = ""
            End If

            ' dsBQS stays an empty DataSet unless a BQS key is supplied and its stored XML parses.
            ' Parse errors are swallowed, so a bad payload prints with an empty dataset.
            Dim dsBQS As New DataSet
            If vBQSDataSetParamKey <> "" Then
                Try
                    Dim strBQSDataSet As String = ""
                    strBQSDataSet = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), vBQSDataSetParamKey, String.Empty)

                    Dim srBQSDataSet As New StringReader(strBQSDataSet)
                    Dim xrSettings As New System.Xml.XmlReaderSettings()
                    ' DTDs are refused and no external resources are resolved while reading the
                    ' stored XML.
                    xrSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                    xrSettings.XmlResolver = Nothing
                    dsBQS.ReadXml(System.Xml.XmlReader.Create(srBQSDataSet, xrSettings))
                    srBQSDataSet = Nothing

                Catch ex As Exception

                End Try
                ' The stored rows for this key are removed whether or not the XML loaded.
                mdlGDataAccess.gf_ExecuteQuery(Session("cnGlobal"), "DELETE FROM BQSTable WHERE ParamName LIKE '" + vBQSDataSetParamKey.Replace("'", "''") + "%'")
            End If

            Dim vLocationParam As String
            vLocationParam = rptName
            Dim rptDesc As String = ""
            Dim vReportName As String = ""

            ' In batch mode rptName is a pipe-joined list of paths, so a single display name is
            ' derived only outside batch mode.
            If gbAttachInvtoSingleEmail = False Then
                rptDesc = Path.GetFileNameWithoutExtension(rptName)
                vReportName = gf_CleanReportFilePathName(rptDesc)
            End If

            Dim strNewReportPrintResult As String = ""


            If gbAttachInvtoSingleEmail Then
                ' In batch mode the path, formula, email and invoice lists are parallel arrays
                ' joined by "|", and position _pz in each belongs to the same invoice.
                Dim pReportPath As String() = rptName.Split("|")
                Dim pSelectionFormula As String() = vFormula.Split("|")
                Dim pEmailTo As String() = strEmailTo.Split("|")
                Dim pInvNum As String() = strInvNumber.Split("|")
                Dim _pz As Int32
                Dim strNewEmailTo As String

                g_ReportObject_SWP.Clear()
                Session("EmailNoPreview") = False
                strNewEmailTo = mdlReports.gf_GetEmailAddress(CStr(HttpContext.Current.Session("FromBatch")), clientID)

                ' The loop stops at Length-2, so the final element after a trailing pipe is
                ' skipped. For example, "101|102|" splits into "101", "102", "" and the loop
                ' prints indexes 0 and 1.
                For _pz = 0 To pInvNum.Length - 2
                    ' The client's own address is prepended once; it is not added when that
                    ' invoice's recipients already contain it.
                    If strNewEmailTo <> "" AndAlso Not pEmailTo(_pz).Contains(strNewEmailTo) Then
                        pEmailTo(_pz) = strNewEmailTo & " " & pEmailTo(_pz)
                    End If

                    strNewReportPrintResult = mdlReports.gp_PrintReportNET(vReportString, pReportPath(_pz), pSelectionFormula(_pz), Nothing, farrFormulaNames, farrFormulaValues, pEmailTo(_pz), vAppendFormula, , , dsBQS, , EmailNoPreview, , , , pInvNum(_pz), "")
                Next

                ' After all invoices are printed, one of three follow-ups runs. The collected
                ' reports are mailed as one PDF with no UI. Otherwise, with NoPreviewOther, the
                ' batch advances to the next client. Otherwise the global email form is shown.
                If EmailNoPreview AndAlso strNewEmailTo <> "" AndAlso HttpContext.Current.Session("FromBatch") <> "Other" AndAlso g_ReportObject_SWP.Count > 0 Then
                    Session("EmailNoPreview") = True
                    gf_SendReportMail_NO_UI(g_ReportObject_SWP, "PDF", CType(Session("EmailVars"), String()))
                    g_ReportObject_SWP.Clear()
                ElseIf (HttpContext.Current.Session("NoPreviewOther") IsNot Nothing AndAlso HttpContext.Current.Session("NoPreviewOther") = True) Then
                    Dim clientIndex As Int16
                    Dim clientLength As Int16

                    clientLength = CInt(Session("Batch_Client_Length"))
                    clientIndex = CInt(Session("Batch_Client_Index"))

                    ' The batch advances by transferring to this page with the next index. For
                    ' example, with 3 clients, index 1 transfers with batchIndex=2, and index 2
                    ' falls through to close the window.
                    If clientIndex < (clientLength - 1) Then
                        clientIndex = clientIndex + 1
                        Server.Transfer("ContextReportLanding.aspx?batchIndex=" & clientIndex)
                    End If

                    Page.ClientScript.RegisterClientScriptBlock(GetType(ContextReportLanding), "MyWin", "<script language=Javascript>try{ window.close();}catch(e){};</script>")
                ElseIf gbAttachInvtoSingleEmail AndAlso ViewState("BatchInitiate") = False Then
                    pg.ClientScript.RegisterClientScriptBlock(GetType(mdlReports), "_blank", "<script language=Javascript> var RptWnd=window.open('ReportCenter/frmGlobalEmail.aspx?EmailType=0&pReportType=INVOICE&pMulInvNums=" + HttpUtility.UrlEncode(strInvNumber) & "&EmailTo=" & HttpUtility.UrlEncode(strNewEmailTo) & "&pSubject=" & HttpUtility.UrlEncode(Session("pSubject") & "") & "','Email Multiple Invoice','status=0,top=300,left=250,toolbar=0,height=450,scrollbars=0,resizable=0, width=563,scrollbars=0,resizable=0');if(RptWnd!=null){ RptWnd.focus()} </script>")
                Else
                    Server.Transfer("ReportCenter/frmGlobalEmail.aspx?EmailType=0&pReportType=INVOICE&pMulInvNums=" + HttpUtility.UrlEncode(strInvNumber) & "&EmailTo=" & HttpUtility.UrlEncode(strNewEmailTo) & "&pSubject=" & HttpUtility.UrlEncode(Session("pSubject") & ""), True)
                End If

                Exit Sub
            End If

            ' When the IS_GROUPFILTER setting is on, a group-filter dataset built by
            ' gp_InitializeGroupFilters replaces dsBQS as the report's dataset.
            If CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "IS_GROUPFILTER", False)) Then
                Dim dsOffice As DataSet = Nothing
                dsOffice = New DataSet
                Call gp_InitializeGroupFilters(dsOffice)

                strNewReportPrintResult = mdlReports.gp_PrintReportNET(vReportString, vLocationParam, vformula, vFormulaCount, farrFormulaNames, farrFormulaValues, strEmailTo, vAppendFormula, , , dsOffice, , EmailNoPreview, , , , strInvNumber)
            Else
                strNewReportPrintResult = mdlReports.gp_PrintReportNET(vReportString, vLocationParam, vformula, vFormulaCount, farrFormulaNames, farrFormulaValues, strEmailTo, vAppendFormula, , , dsBQS, , EmailNoPreview, , , , strInvNumber)
            End If

            ' An empty result means success. "False" is suppressed, and any other text is shown as
            ' an alert after JavaScript-string encoding.
            If strNewReportPrintResult <> "" Then
                 If strNewReportPrintResult <> "False" Then
                     Alert.Show(HttpUtility.JavaScriptStringEncode(strNewReportPrintResult), "alert", False, "MID", "Alert Panel")
                 End If
            Else
                 ' Export modes open the generated file through gf_OpenReportInvoiceAsPDF. Other
                 ' modes either close this window (email without preview) or open the report
                 ' viewer named after the report.
                 If vReportString = "PDF" OrElse vReportString = "PDFEXPORT" OrElse vReportString = "EXCEL" OrElse vReportString = "DOC" Then
                     mdlGProc.gf_OpenReportInvoiceAsPDF(vReportName, Me.Page, "ContextPDF")
                 Else
                     If EmailNoPreview Then
                         pg.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript>try{ window.close();}catch(e){};</script>")
                     Else
                         pg.Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "MyWin", "<script language=Javascript> var ContextRptWnd=window.open('ReportCenter/Report_View.aspx','" & vReportName & "','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1,width=1024');if(ContextRptWnd!=null){ContextRptWnd.focus()}</script>")
                     End If
                 End If
             End If

            ' The Try and Finally blocks register the same type and key, and ASP.NET treats such
            ' scripts as duplicates, so the hide script is emitted only once.
            If Not Page.IsPostBack Then
               Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "RemoveLoadingDivC", "<script language=Javascript> document.getElementById('LoadingDivC').style.visibility = 'hidden'; </script>")
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page still renders with whatever script
            ' was registered before the failure.
            gp_LogExceptionHandler(ex)
        Finally
            ' handled callback page remove loading div C
            If Not Page.IsPostBack Then
               Page.ClientScript.RegisterClientScriptBlock(GetType(GlobalEmail), "RemoveLoadingDivC", "<script language=Javascript> document.getElementById('LoadingDivC').style.visibility = 'hidden'; </script>")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Prints every invoice template in Session("BatchInvoiceTemplates") in preview mode, one copy
    ''' each. It then opens the ReportCenter PDF export in a new window.
    ''' Session("BatchInvoiceTemplates") must be set before the call; Page_Load ensures this.
    ''' </summary>
    Public Sub fp_BatchPrintContextReport()

        Dim strPVWindowCall As String

        Dim varReportParams As String
        Dim varNoOfCopies As String
        Dim varInitializeReport As String
        Dim varNameArray() As String
        Dim varValueArray() As String
        Dim varRptName As String
        Dim varRptDesc As String
        Dim varReportName As String
        Dim varAutoRefresh As String
        Dim varRptPrintResult As String
        Dim batContIndex As Int32

        Try
            farr_BatInvTemplates = Session("BatchInvoiceTemplates").ToString.Split(Chr(254))

            ' BatchPDF_Files is reset to empty before the loop starts printing.
            HttpContext.Current.Session("BatchPDF_Files") = ""
            For batContIndex = 0 To farr_BatInvTemplates.Count - 1
                ' Each template's initialization string is read from BATCH_INVTEMPLATE_<name> and
                ' blanked immediately, so it is used by one batch run only.
                varInitializeReport = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_INVTEMPLATE_" + farr_BatInvTemplates(batContIndex), "", True, HttpContext.Current.Session("gs_UserID").ToString)
                mdlGProc.gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "BATCH_INVTEMPLATE_" + farr_BatInvTemplates(batContIndex), "", True, HttpContext.Current.Session("gs_UserID").ToString)
                varRptName = farr_BatInvTemplates(batContIndex)

                ' [[CIOP]] stands for the custom invoice folder. For example, with CUSTOM_INV_PATH
                ' "D:\X" and DBID 7, "[[CIOP]]\Inv.rpt" becomes "D:\X\Custom Invoices\7\Inv.rpt".
                If varRptName.Contains("[[CIOP]]") Then
                    Dim pCustomInvPath As String = mdlGProc.gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "CUSTOM_INV_PATH", "", True, HttpContext.Current.Session("gs_UserID").ToString)
                    varRptName = varRptName.Replace("[[CIOP]]", pCustomInvPath + "\" & "Custom Invoices\" & Session("DBID"))
                End If

                ''PV Mode '  "PRorPV" Will show Preview if Preview No Print else will show Print.
                varReportParams = "PV"
                varNoOfCopies = "1"
                varRptPrintResult = ""
                varReportName = ""
                varRptDesc = Path.GetFileNameWithoutExtension(varRptName)
                varReportName = gf_CleanReportFilePathName(varRptDesc)
                varNameArray = Nothing
                varValueArray = Nothing

                ' The print result of each template is not checked. A template that fails to print
                ' does not stop the loop.
                varRptPrintResult = mdlReports.gp_PrintReportNET(varReportParams, varRptName, varInitializeReport, varNoOfCopies, varNameArray, varValueArray, "", False)
            Next batContIndex

            strPVWindowCall = ""
            varAutoRefresh = "ReportCenter/?ExportType=PDF"
            ' On a successful popup this window closes itself. If the popup is blocked, the user
            ' is told to allow popups and the window stays open.
            strPVWindowCall = "var Nwnd= window.open('" + varAutoRefresh + "',"
            strPVWindowCall = strPVWindowCall & "'_blank',"
            strPVWindowCall = strPVWindowCall & "'status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');if(Nwnd != null){Nwnd.focus();window.close();}else {alert('A Pop-Up blocker is enabled on this browser. For this application to work properly, you are required to turn off Pop-Up blocker for this web site.');}"

            Page.ClientScript.RegisterClientScriptBlock(GetType(Page), "PDFWindow", "<script language=Javascript> " & strPVWindowCall & "</script>")
        Catch ex As Exception
            ' A failure anywhere in the batch is logged, and the export window is then not opened.
            gp_LogExceptionHandler(ex)
        Finally

        End Try
    End Sub

End Class
