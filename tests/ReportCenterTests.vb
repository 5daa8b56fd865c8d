Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.SessionState
Imports CrystalDecisions.CrystalReports.Engine
Imports Xunit

' The report centre (006) takes its session from the link 005 builds, and exports and mails
' reports through the report runtime.
Public Class ReportCenterTests

    <Fact>
    Public Sub ConnectorTakesDatabaseAndUserFromTheLinkOf005()
        ' A user with no password, and one whose password has "+" and "%20" in it: the link hands on neither password.
        For Each ls_Password In {"", "p+w%201"}
            Dim lo_Session = SessionAfterTheLinkOf005("Data Source=127.0.0.1;Initial Catalog=Demo;User ID=sa;Password=p&w+1%20", "SUPER+VISOR", ls_Password)
            Assert.Equal("SUPER+VISOR", lo_Session("gs_UserID"))
            Assert.Equal("", lo_Session("gs_UserPassword"))
            Assert.Equal("en-US", lo_Session("gs_currentCulture"))
            Assert.Equal("/tmp/files", lo_Session("LinkedFilePath"))
            Assert.Equal("127.0.0.1", lo_Session("gs_ServerName"))
            Assert.Equal("Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=Demo;User ID=sa;Password=p&w+1%20", lo_Session("gs_ConnectString"))
        Next
    End Sub

    ' A user of 005 on Windows log-in (no SQL user or password) reaches the report centre's database
    ' with the same log-in.
    <Fact>
    Public Sub ConnectorKeepsTheWindowsLogInOfTheLinkOf005()
        Dim lo_Session = SessionAfterTheLinkOf005("Data Source=127.0.0.1;Initial Catalog=Demo;Integrated Security = SSPI;", "ADMIN", "")
        Assert.Equal("Demo", lo_Session("gs_InitialCatalog"))
        Assert.Contains("Integrated Security=SSPI", lo_Session("gs_ConnectString"))
    End Sub

    ' The session of the report centre after its connector took the report link that 005 builds for
    ' a user signed in with that connection.
    Private Shared Function SessionAfterTheLinkOf005(ByVal pConnect As String, ByVal pUser As String, ByVal pPassword As String) As SessionState.HttpSessionState
        Dim lo_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim ls_Url As String
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            With NewContext("http://127.0.0.1/Home.aspx").Session
                .Item("gs_DataProvider") = "SQL"
                .Item("gs_ConnectStringSQLNative") = pConnect
                .Item("gb_SecurityOn") = False
                .Item("gs_UserID") = pUser
                .Item("gs_UserPassword") = pPassword
                .Item("LinkedFilePath") = "/tmp/files"
            End With
            ls_Url = WebSuite.mdlReports.gf_BuildReportCenterLandingPageURL(WebSuite.mdlReports.LandingModule.ContextReport)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lo_Culture
        End Try
        Assert.Contains("/ReportCenter/Default.aspx?LoadApp=ContextReport&", ls_Url)

        Dim lo_Session = NewContext("http://127.0.0.1/ReportCenter/Default.aspx" & ls_Url.Substring(ls_Url.IndexOf("?"))).Session
        Try
            GetType(ValreLio.wbFrmLogin).Assembly.GetType("ValreLio.mdlReportCenterConnector").GetMethod("gp_ConnectToReportCenter").Invoke(Nothing, Nothing)
        Catch ex As Exception
            ' The database connection and the settings file need the server: the session is set before them.
        Finally
            HttpContext.Current = Nothing
        End Try
        Return lo_Session
    End Function

    ' A link saved without its text is refused with the reason, and the window stays open to enter it.
    <Fact>
    Public Sub LinkWithoutTextIsRefusedAndItsWindowStaysOpen()
        InSite("006_ValreLio", AddressOf SaveEmptyLink)
    End Sub
    Private Shared Sub SaveEmptyLink()
        PageHost.Session.Clear()
        PageHost.Session("MainSecurity_FileAttach") = True
        Dim r = PageHost.Open("FileAttach/UploadFile.aspx?AddLink=true&Type=1&ID=x")
        r = PageHost.PostBack(r, "", New Specialized.NameValueCollection From {{"btnSaveLink", "Save"}, {"txtAddLink", ""}})
        Assert.Contains("Please enter link data", r.Output)
        Assert.DoesNotContain("window.close()", r.Output)
    End Sub

    ' The filter "not synced" on a report whose two tables carry the link ID keeps records unsynced in
    ' both: each table's test is whole ("A OR B" in brackets), so the AND between them does not split it.
    <Fact>
    Public Sub NotSyncedFilterTakesEachTablesTestWhole()
        Dim lo_Report As New ReportDocument
        For Each ls_Table In {"Invoice", "Payment"}
            Dim lo_Table As New Table With {.Name = ls_Table}
            lo_Table.Fields.Add("QBLinkID", New Named With {.Name = "QBLinkID"})
            lo_Report.Database.Tables.Add(lo_Table)
        Next
        Dim lo_Args As Object() = {"({.QUICKBOOKS_SYNCED} >= 'No' AND {.QUICKBOOKS_SYNCED} <= 'No')", lo_Report, "QuickBooks"}
        GetType(ValreLio.mdlReports).GetMethod("fp_ApplySyncFilters_ReportTemplates", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, lo_Args)
        Assert.Equal("( (ISNULL({Invoice.QBLinkID}) OR (CSTR({Invoice.QBLinkID}) = '' )) AND  (ISNULL({Payment.QBLinkID}) OR (CSTR({Payment.QBLinkID}) = '' )))", lo_Args(0))
    End Sub

    ' The report centre refuses its file upload, before anyone has come through the connector, with
    ' the program's permission message.
    <Fact>
    Public Sub UploadRefusalSaysWhy()
        InSite("006_ValreLio", AddressOf OpenUpload)
    End Sub
    Private Shared Sub OpenUpload()
        PageHost.Session.Clear()
        Assert.Contains("You do not have permission to use this screen.", PageHost.Open("FileAttach/UploadFile.aspx").Output)
    End Sub

    ' A report link that 005 builds reaches the report centre's landing page with every value and name
    ' as it was sent ("+", "%20", "&" too): they go encrypted (base64, whose "+" a query string parser
    ' takes for a space), and the page mails the report with them.
    <Fact>
    Public Sub ReportLinkOf005ArrivesAsItWasSent()
        Dim lo_Link As New LandingLink
        ' A report opened from the dashboard: 005 keeps its link in the session.
        NewContext("http://127.0.0.1/Home.aspx").Session("FromHome") = True
        Try
            WebSuite.mdlReports.gp_PrintReportNET("EMAIL", "C:\Reports\Made Up Report & Co.rpt", "{Project.ProjectID} = 'P+1'", 1, {"Fees & Costs"}, {"5%20off"}, "ann+x@example.com", True, pEmailNoPreview:=True, InvNum:="INV+7")
            lo_Link.Url = HttpContext.Current.Session("redirectURL")
        Finally
            HttpContext.Current = Nothing
        End Try
        Dim ls_Sent = BQWCFAPIClass.mdlEncryption.DoDecryptSafeMode(Uri.UnescapeDataString(Regex.Match(lo_Link.Url, "ReportCenterReportInfo=([^&]*)").Groups(1).Value))
        Assert.Matches("SelectionFormula=[^&]*\+.*FormulaValue=[^&]*\+.*EmailString=[^&]*\+", ls_Sent)
        InSite("006_ValreLio", AddressOf lo_Link.Open)
    End Sub
    <Serializable>
    Private Class LandingLink
        Public Url As String
        Public Sub Open()
            Dim ls_Reports = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(ls_Reports, "Clients"))
            File.WriteAllText(Path.Combine(ls_Reports, "Clients", "Made Up Report & Co.rpt"), "")
            Dim ls_Mail = Path.Combine(Path.GetTempPath(), "Made Up Report & Co.mail.txt") ' what the report runtime mails
            PageHost.Session.Clear()
            PageHost.Session("ReportsPath") = ls_Reports
            PageHost.Session("gs_DataProvider") = "JET"
            PageHost.Session("gs_UserID") = "SUPERVISOR"
            PageHost.Session("gb_SecurityOn") = False
            Try
                PageHost.Open("ContextReportLanding.aspx" & Url.Substring(Url.IndexOf("?")))
                Dim ls_Text = File.ReadAllText(ls_Mail)
                Assert.Contains("To: ann+x@example.com", ls_Text)
                Assert.Contains("Record selection: {Project.ProjectID} = 'P+1'", ls_Text)
                Assert.Contains("Formula Fees & Costs = 5%20off", ls_Text)
                Assert.Equal("INV+7", PageHost.Session("IR_TransNum"))
            Finally
                Directory.Delete(ls_Reports, True)
                File.Delete(ls_Mail)
            End Try
        End Sub
    End Class

    <Fact>
    Public Sub ReportExportsToAFileNamedInTheSession()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Made Up Report.rpt")
        lo_Report.RecordSelectionFormula = "{Client.ClientID} = 'ACME'"
        Dim lo_Context = NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx")
        Dim ls_AppPath = lo_Context.Request.PhysicalApplicationPath
        Dim lo_Session = lo_Context.Session
        Try
            ValreLio.mdlReports.gf_ConvertToExportFormat(lo_Report, "EXCEL")
        Finally
            HttpContext.Current = Nothing
        End Try
        Dim ls_File = Path.Combine(ls_AppPath, "ReportExports", lo_Session("FilenameWithoutExtension") & ".xls")
        Assert.StartsWith("Made Up Report_", lo_Session("FilenameWithoutExtension"))
        Dim ls_Text = File.ReadAllText(ls_File)
        File.Delete(ls_File)
        If Directory.GetFileSystemEntries(Path.GetDirectoryName(ls_File)).Length = 0 Then Directory.Delete(Path.GetDirectoryName(ls_File))
        Assert.Contains("Format: Excel", ls_Text)
        Assert.Contains("Record selection: {Client.ClientID} = 'ACME'", ls_Text)
    End Sub

    ' An export that can't be written (its name is longer than the file system takes) fails to its
    ' caller, and the batch's file list does not take the file that is not there.
    <Fact>
    Public Sub ExportThatFailsIsReportedAndNotListedInTheBatch()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\" & New String("R"c, 250) & ".rpt")
        Dim lo_Context = NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx")
        lo_Context.Session("BatchOnInvoiceTemplates") = True
        lo_Context.Session("BatchPDF_Files") = ""
        Dim ls_Exports = Path.Combine(lo_Context.Request.PhysicalApplicationPath, "ReportExports")
        Try
            Assert.ThrowsAny(Of IOException)(Function() ValreLio.mdlReports.gf_ConvertToExportFormat(lo_Report, "PDF"))
            Assert.Equal("", lo_Context.Session("BatchPDF_Files"))
        Finally
            HttpContext.Current = Nothing
            If Directory.GetFileSystemEntries(ls_Exports).Length = 0 Then Directory.Delete(ls_Exports)
        End Try
    End Sub

    <Fact>
    Public Sub ReportIsMailedByTheRuntimeWhenNoServerIsSet()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Invoice.rpt")
        NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx")
        Try
            Assert.True(ValreLio.mdlReports.gf_SendReportMail_NO_UI(New ArrayList From {lo_Report}, "PDF", {"a@example.com", "", "Invoice 12", "Please find it attached."}))
        Finally
            HttpContext.Current = Nothing
        End Try
        ' What the runtime sends: the report's text file headed by the mail.
        Dim ls_Mail = Path.Combine(Path.GetTempPath(), "Invoice.mail.txt")
        Dim ls_Text = File.ReadAllText(ls_Mail)
        File.Delete(ls_Mail)
        Assert.Contains("To: a@example.com", ls_Text)
        Assert.Contains("Subject: Invoice 12", ls_Text)
        Assert.Contains("Report: C:\Reports\Invoice.rpt", ls_Text)
        Assert.Contains("Format: PortableDocFormat", ls_Text)
    End Sub

    ' The e-mail form for report "Made Up Report", opened under name pName as the report centre opens it.
    Private Shared Function OpenEmailForm(ByVal pName As String) As PageHost.Response
        PageHost.Session.Clear()
        PageHost.Session("gs_UserID") = "SUPERVISOR"
        PageHost.Session("gs_DataProvider") = "SQL"
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Made Up Report.rpt")
        PageHost.Session("TempSession1") = lo_Report
        Return PageHost.Open("ReportCenter/frmGlobalEmail.aspx?EmailType=0&EasyName=&FileName=" & HttpUtility.UrlEncode(pName) & "&ReportDoc=TempSession1&EmailTo=&pSubject=&pInvNumber=&pReportType=INVOICE&FullFileName=Made+Up+Report.rpt")
    End Function

    ' A file attached in the e-mail form is the one the upload page saved in the attachments folder
    ' (LinkedFilePath), whatever folder the form's field names: the field only carries its name.
    <Fact>
    Public Sub EmailAttachmentIsTakenFromTheAttachmentsFolder()
        InSite("006_ValreLio", AddressOf AttachUploadedFile)
    End Sub
    Private Shared Sub AttachUploadedFile()
        Dim ls_Files = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ls_Files)
        File.WriteAllText(Path.Combine(ls_Files, "notes.txt"), "notes")
        Try
            Dim r = OpenEmailForm("Made Up Report")
            PageHost.Session("LinkedFilePath") = ls_Files
            ' As the upload page leaves the field (its "\" as "%2F"), and a file of another folder.
            For Each ls_Field In {ls_Files & "%2Fnotes.txt", Path.GetTempPath().TrimEnd("/"c) & "%2Fnotes.txt"}
                PageHost.Session.Remove("DynamicControls")
                Dim lo_Box = CType(PostBack(r, "", New Specialized.NameValueCollection From {{"AttachmentTempName", ls_Field}}).Control(Of Web.UI.WebControls.Panel)("pnlUserAttachments").Controls(0), Web.UI.WebControls.CheckBox)
                Assert.Equal("notes.txt", lo_Box.Text)
                Assert.Equal(ls_Files & "\notes.txt", lo_Box.ToolTip)
                Using lo_Attachment As New Net.Mail.Attachment(lo_Box.ToolTip) ' what the send attaches
                    Assert.Equal("notes.txt", lo_Attachment.Name)
                End Using
            Next
        Finally
            Directory.Delete(ls_Files, True)
            RemoveExports()
        End Try
    End Sub

    ' The e-mail form exports the report under the name it was given into the session's own export
    ' folder, whatever folder the name points to, and links it under that name ("'" too).
    <Fact>
    Public Sub EmailedReportIsExportedIntoTheSessionsFolderUnderItsName()
        InSite("006_ValreLio", AddressOf EmailReport)
    End Sub
    Private Shared Sub EmailReport()
        Dim ls_Exports = Path.Combine(HttpRuntime.AppDomainAppPath, "ReportExports")
        Directory.CreateDirectory(ls_Exports)
        File.WriteAllText(Path.Combine(ls_Exports, "Notes.pdf"), "kept")
        Try
            For Each ls_Name In {"..\Notes", "Client's Notes"}
                Dim ls_Link = OpenEmailForm(ls_Name).Control(Of Web.UI.WebControls.Label)("lblAttachmentHyperLinked").Text
                Dim ls_File = Path.GetFileName(ls_Name.Replace("\", "/")) & ".pdf"
                Assert.Contains("Report: C:\Reports\Made Up Report.rpt", File.ReadAllText(Path.Combine(ls_Exports, "s", ls_File)))
                Assert.Equal(ls_File, HttpUtility.ParseQueryString(New Uri(HttpUtility.HtmlDecode(Regex.Match(ls_Link, "href='([^']*)'").Groups(1).Value)).Query)("FileName"))
                Assert.Contains(HttpUtility.HtmlEncode(ls_File), ls_Link)
            Next
            Assert.Equal("kept", File.ReadAllText(Path.Combine(ls_Exports, "Notes.pdf")))
        Finally
            File.Delete(Path.Combine(ls_Exports, "Notes.pdf"))
            RemoveExports()
        End Try
    End Sub
    Private Shared Sub RemoveExports()
        Dim ls_Exports = Path.Combine(HttpRuntime.AppDomainAppPath, "ReportExports")
        If Directory.Exists(Path.Combine(ls_Exports, "s")) Then Directory.Delete(Path.Combine(ls_Exports, "s"), True)
        If Directory.Exists(ls_Exports) AndAlso Directory.GetFileSystemEntries(ls_Exports).Length = 0 Then Directory.Delete(ls_Exports)
    End Sub

    ' The e-mail form opened for a report gets the recipient, subject and invoice number as they are
    ' ("&" and "'" too).
    <Fact>
    Public Sub EmailFormOpensWithTheRecipientSubjectAndInvoiceNumberAsTheyAre()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Made Up Report.rpt")
        Dim lo_Output As New StringWriter
        Dim lo_Context = NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx", lo_Output)
        lo_Context.Session("gs_DataProvider") = "SQL"
        Try
            GetType(ValreLio.mdlReports).GetMethod("gp_SendReportMail", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing,
                {lo_Report, "EXCEL", "ann+x@example.com", "Fees & Costs for O'Brien", "INV&7", "INVOICE", True, False})
            lo_Context.Response.Flush()
        Finally
            HttpContext.Current = Nothing
        End Try
        Dim ls_Url = Regex.Match(lo_Output.ToString(), "window\.open\('([^']*)'").Groups(1).Value
        Dim lo_Query = HttpUtility.ParseQueryString(ls_Url.Substring(ls_Url.IndexOf("?"c)))
        Assert.Equal("ann+x@example.com", lo_Query("EmailTo"))
        Assert.Equal("Fees & Costs for O'Brien", lo_Query("pSubject"))
        Assert.Equal("INV&7", lo_Query("pInvNumber"))
        Assert.Equal("Made Up Report", lo_Query("FileName"))
    End Sub

    ' A report exported by a user under employee control keeps the control when the check of the
    ' user's rights fails (the company file can't be read).
    <Fact>
    Public Sub ExportKeepsTheEmployeeControlWhenTheRightsCantBeRead()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Projects.rpt")
        Dim lo_Table As New CrystalDecisions.ReportAppServer.DataDefModel.Table With {.Name = "Project", .[Alias] = "Project"}
        lo_Table.DataFields.Add(New CrystalDecisions.ReportAppServer.DataDefModel.Field With {.Name = "ProjectID"})
        lo_Report.ReportClientDocument.DataDefController.Database.Tables.Add(lo_Table)
        lo_Report.ReportClientDocument.DatabaseController.Database.Tables.Add(lo_Table)
        With NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx").Session
            .Item("gb_SecurityOn") = True
            .Item("gs_UserID") = "E01"
            .Item("gs_DataProvider") = "JET"
        End With
        Try
            ValreLio.mdlReports.gp_CheckEmployeeControl(lo_Report)
        Finally
            HttpContext.Current = Nothing
        End Try
        Assert.Contains("{BRINOMEX_EmployeeControl_1.EmployeeID}='E01'", lo_Report.RecordSelectionFormula)
    End Sub

    ' A report's own filter "(A) or (B)" is kept whole under the employee control added to it.
    <Fact>
    Public Sub EmployeeControlIsAddedToTheWholeFilter()
        Dim lo_Report As New ReportDocument
        lo_Report.Load("C:\Reports\Projects.rpt")
        lo_Report.RecordSelectionFormula = "({Project.Status}='A') or ({Project.Status}='B')"
        Dim lo_Table As New CrystalDecisions.ReportAppServer.DataDefModel.Table With {.Name = "Project", .[Alias] = "Project"}
        lo_Table.DataFields.Add(New CrystalDecisions.ReportAppServer.DataDefModel.Field With {.Name = "ProjectID"})
        lo_Report.ReportClientDocument.DataDefController.Database.Tables.Add(lo_Table)
        lo_Report.ReportClientDocument.DatabaseController.Database.Tables.Add(lo_Table)
        NewContext("http://127.0.0.1/ReportCenter/ContextReportLanding.aspx").Session("gs_UserID") = "E01"
        Try
            ValreLio.mdlReports.gf_EmployeeControl_Reports(lo_Report)
        Finally
            HttpContext.Current = Nothing
        End Try
        Assert.StartsWith("(({Project.Status}='A') or ({Project.Status}='B')) And ({BRINOMEX_EmployeeControl_1.", lo_Report.RecordSelectionFormula)
    End Sub

End Class
