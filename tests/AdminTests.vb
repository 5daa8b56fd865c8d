Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports Xunit

' The admin site (003): the company file chosen on its page is what the web suite (005) connects to.
Public Class AdminTests
    Implements IDisposable

    ' The folder of a test's settings (its Setting\BQWEBIS2017.ini), removed after the test.
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    ' frmNewdatabase with the controls its markup declares, clicked as the user does.
    Private Class NewDatabasePage
        Inherits WebSuiteAdmin.frmNewdatabase
        Public Sub New()
            DeclareControls(Me, GetType(WebSuiteAdmin.frmNewdatabase))
        End Sub
        Public Function Choose(ByVal pDB As String, ByVal pServer As String, ByVal pUser As String, ByVal pPwd As String, ByVal pFolder As String) As String
            txtDatabaseName.Text = pDB
            chkSQLDB.Checked = pServer <> ""
            txtSQLServerName.Text = pServer
            txtSQLUserID.Text = pUser
            txtSQLPassword.Text = pPwd
            txtFileAttachment.Text = pFolder
            txtLogPath.Text = pFolder
            Try
                cmdOK_Click(Nothing, EventArgs.Empty)
            Catch ex As NotImplementedException ' Mono's OleDb: the suite's connection to the data host ends here
            End Try
            Return txtMessage.Text
        End Function
    End Class

    ' frmStartupOptions with the controls its markup declares, opened at a link.
    Private Class StartupPage
        Inherits WebSuiteAdmin.frmStartupOptions
        Public Sub New()
            DeclareControls(Me, GetType(WebSuiteAdmin.frmStartupOptions))
            radCompanyFileOptions.Items.Add("0") : radCompanyFileOptions.Items.Add("1") : radCompanyFileOptions.Items.Add("2")
        End Sub
        Public Sub Open()
            Record.Exception(Sub() ProcessRequest(HttpContext.Current)) ' it hands on to frmNewdatabase, which needs the host
        End Sub
    End Class

    <Fact>
    Public Sub AdminLinkOfTheLogInOpensTheSuitesSettings()
        Dim login = NewContext("http://127.0.0.1/Web/default.aspx")
        Try
            WebSuite.mdlGProc.gf_DoPostLoginWork("u", "p", "h")
            Dim admin = NewContext("http://127.0.0.1" & login.Session("strAdminPage"))
            Call New StartupPage().Open()
            Assert.Equal(login.Session("gs_SettingPath").Replace("\", "/").Replace("//", "/"), admin.Session("gs_SettingPath").Replace("\", "/").Replace("//", "/"))
            Assert.Equal("http://127.0.0.1/Web/default.aspx", admin.Session("strRequestReturnURL"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' A return path that names a folder holding no web suite (no Setting\BQWEBIS2017.ini) leaves the
    ' admin on its own settings: nothing is read or written there.
    <Fact>
    Public Sub ReturnPathWithoutAWebSuiteKeepsTheAdminsOwnSettings()
        Directory.CreateDirectory(Path.Combine(Root, "Setting"))
        Dim admin = NewContext("http://127.0.0.1/Admin/frmStartupOptions.aspx?ReturnURL=" & HttpUtility.UrlEncode("http://127.0.0.1/default.aspx") & "&ReturnPath=" & HttpUtility.UrlEncode(Root))
        Try
            Call New StartupPage().Open()
            Assert.Equal((admin.Server.MapPath(".") & "/Setting/BQWEBIS2017.ini").Replace("//", "/"), admin.Session("gs_SettingPath").Replace("\", "/").Replace("//", "/"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' Runs the choice in a session of the admin site; returns the session, as 005's connection code left it.
    Private Function Choose(ByVal pMode As String, ByRef pMessage As String, ByVal ParamArray pArgs() As String) As HttpSessionState
        Directory.CreateDirectory(Path.Combine(Root, "Setting"))
        Dim context = NewContext("http://127.0.0.1/Admin/frmNewdatabase.aspx")
        context.Session("DBMode") = pMode
        context.Session("gs_SettingPath") = Root & "\Setting\BQWEBIS2017.ini"
        Try
            pMessage = New NewDatabasePage().Choose(pArgs(0), pArgs(1), pArgs(2), pArgs(3), Root)
        Finally
            HttpContext.Current = Nothing
        End Try
        Return context.Session
    End Function

    <Fact>
    Public Sub CompanyFileChosenHereIsTheOneTheWebSuiteConnectsTo()
        Dim msg As String = ""
        Dim s = Choose("NEW", msg, "Acme", "srv1", "bq", "p'w;rd-2017")
        Assert.Equal("Provider=SQLOLEDB;Data Source=srv1;Initial Catalog=Acme;User ID=bq;Password=p'w;rd-2017", s("gs_ConnectString"))
        Assert.Equal("WS2017E", s("ProdCode"))
        s = Choose("OPEN", msg, "/data/Acme.mdb", "", "", "")
        Assert.Equal("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=/data/Acme.mdb;Jet OLEDB:Database Password=admin", s("gs_ConnectString"))
        Assert.Equal("WS2017E", s("ProdCode"))
    End Sub

    <Fact>
    Public Sub OpeningAServerDatabaseWithoutLoginChangesNoSetting()
        Dim msg As String = ""
        Dim s = Choose("OPEN", msg, "Acme", "srv1", "bq", "")
        Assert.Equal("You need to provide SQL Server name, database name, User ID and Password.", msg)
        Assert.Equal("", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DataProvider", s("gs_SettingPath")))
    End Sub

    ' Opened from the log-in's admin link, a company file whose reports and invoices folders don't
    ' exist gets the Reports and Invoices folders of the main site (ReturnPath), whose settings the
    ' admin writes, and the rest of the settings.
    <Fact>
    Public Sub MissingReportsAndInvoicesFoldersAreTheSuitesOwn()
        Directory.CreateDirectory(Path.Combine(Root, "Setting"))
        File.WriteAllText(Path.Combine(Root, "Setting", "BQWEBIS2017.ini"), "")
        InSite("003_WebSuiteAdmin", AddressOf New OpenFromTheSuite With {.Suite = Root}.Run)
        Dim ini = Root & "\Setting\BQWEBIS2017.ini"
        Assert.Equal(Root & "/Reports", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ReportsPath", ini).Replace("\", "/"))
        Assert.Equal(Root & "/Invoices", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "InvoicesPath", ini).Replace("\", "/"))
        Assert.Equal(Root, WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "FileAttachmentPath", ini))
        Assert.Equal(Root, WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", ini))
    End Sub
    <Serializable>
    Private Class OpenFromTheSuite
        Public Suite As String
        Public Sub Run()
            PageHost.Session.Clear()
            Open("frmStartupOptions.aspx?ReturnURL=" & HttpUtility.UrlEncode("http://127.0.0.1/default.aspx") & "&ReturnPath=" & HttpUtility.UrlEncode(Suite))
            Dim r = Open("frmNewdatabase.aspx?Mode=Open&DataProviderType=JET")
            ' The suite's connection to the chosen file ends at Mono's OleDb (the data host).
            Record.Exception(Function() PostBack(r, "", New NameValueCollection From {{"txtDatabaseName", "/data/Acme.mdb"}, {"txtReportsLocation", Suite & "/None"},
                {"txtInvoicesLocation", Suite & "/None"}, {"txtFileAttachment", Suite}, {"txtLogPath", Suite}, {"cmdOK", "OK"}}))
        End Sub
    End Class

End Class
