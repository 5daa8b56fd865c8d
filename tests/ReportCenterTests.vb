Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Xunit

' The report centre (006) takes its session from the link 005 builds, and exports and mails
' reports through the report runtime.
Public Class ReportCenterTests

    <Fact>
    Public Sub ConnectorTakesDatabaseAndUserFromTheLinkOf005()
        Dim lo_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim ls_Url As String
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            With NewContext("http://127.0.0.1/Home.aspx").Session
                .Item("gs_DataProvider") = "SQL"
                .Item("gs_ConnectStringSQLNative") = "Data Source=127.0.0.1;Initial Catalog=Demo;User ID=sa;Password=p&w=1"
                .Item("gb_SecurityOn") = False
                .Item("gs_UserID") = "SUPERVISOR"
                .Item("gs_UserPassword") = "secret"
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
        Assert.Equal("SUPERVISOR", lo_Session("gs_UserID"))
        Assert.Equal("secret", lo_Session("gs_UserPassword"))
        Assert.Equal("en-US", lo_Session("gs_currentCulture"))
        Assert.Equal("/tmp/files", lo_Session("LinkedFilePath"))
        Assert.Equal("127.0.0.1", lo_Session("gs_ServerName"))
        Assert.Equal("Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=Demo;User ID=sa;Password=p&w=1", lo_Session("gs_ConnectString"))
    End Sub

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
        Assert.Contains("Format: Excel", ls_Text)
        Assert.Contains("Record selection: {Client.ClientID} = 'ACME'", ls_Text)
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
        Dim lo_Mail = Assert.IsType(Of MicrosoftMailDestinationOptions)(lo_Report.ExportOptions.DestinationOptions)
        Assert.Equal("a@example.com", lo_Mail.MailToList)
        Assert.Equal("Invoice 12", lo_Mail.MailSubject)
        Assert.Equal(ExportFormatType.PortableDocFormat, lo_Report.ExportOptions.ExportFormatType)
    End Sub

End Class
