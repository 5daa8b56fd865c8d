Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.SessionState
Imports System.Web.UI

' Pages built from their own .aspx by System.Web's page parser, as the server builds them. Each site gets
' an application domain whose application is the site's folder (InSite runs a test's Shared method there);
' Open requests a page with the session of the test, PostBack posts its form back as a browser does.
Public Module PageHost

    Private ReadOnly Sites As New Dictionary(Of String, AppDomain)
    ' The compiled pages of this run, beside the test's assemblies (earlier runs' are removed).
    Private ReadOnly CompiledPages As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "aspnet", Process.GetCurrentProcess().Id.ToString())

    <Serializable>
    Private Class Runner
        Public Test As CrossAppDomainDelegate
        Public Sub Run()
            Try
                Test()
            Catch ex As Exception
                AppDomain.CurrentDomain.SetData("failure", ex.ToString())
            End Try
        End Sub
    End Class

    ' Runs pTest (a Shared method) in the application of site pSite (e.g. "005_WebSuite"); its failure fails the caller.
    Public Sub InSite(ByVal pSite As String, ByVal pTest As CrossAppDomainDelegate)
        Dim lo_Domain As AppDomain = Nothing
        If Not Sites.TryGetValue(pSite, lo_Domain) Then
            If Sites.Count = 0 AndAlso Directory.Exists(Path.GetDirectoryName(CompiledPages)) Then
                For Each ls_Run In Directory.GetDirectories(Path.GetDirectoryName(CompiledPages))
                    If Not Process.GetProcesses().Any(Function(p) p.Id.ToString() = Path.GetFileName(ls_Run)) Then Directory.Delete(ls_Run, True)
                Next
            End If
            Dim ls_Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", pSite, "src")) & "/"
            ' As Mono's ApplicationHost sets up a site's domain; the test's assemblies are its base, the pages compile under bin/.
            lo_Domain = AppDomain.CreateDomain(pSite, Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = ls_Root & "web.config",
                .ApplicationName = pSite, .DynamicBase = CompiledPages})
            lo_Domain.SetData(".appDomain", "*")
            lo_Domain.SetData(".domainId", pSite)
            lo_Domain.SetData(".appPath", ls_Root)
            lo_Domain.SetData(".appVPath", "/")
            lo_Domain.SetData(".hostingVirtualPath", "/")
            lo_Domain.SetData(".hostingInstallDir", Path.GetDirectoryName(GetType(Object).Assembly.Location))
            lo_Domain.SetData(".appId", pSite)
            lo_Domain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
            lo_Domain.DoCallBack(AddressOf Hosted)
            Sites(pSite) = lo_Domain
        End If
        lo_Domain.SetData("failure", Nothing)
        lo_Domain.DoCallBack(AddressOf New Runner With {.Test = pTest}.Run)
        Dim ls_Failure = CStr(lo_Domain.GetData("failure"))
        If ls_Failure IsNot Nothing Then Throw New Exception(ls_Failure)
    End Sub

    Private Sub Hosted()
        GetType(Hosting.HostingEnvironment).GetProperty("IsHosted").SetValue(Nothing, True)
        Directory.CreateDirectory(HttpRuntime.CodegenDir)
        GetType(HttpApplication).GetField("binDirectory", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, HttpRuntime.AppDomainAppPath & "bin")
    End Sub

    ' A posted form carried by the request.
    Private Class WorkerRequest
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly Body As Byte()
        Public Sub New(ByVal pPage As String, ByVal pQuery As String, ByVal pOutput As TextWriter, ByVal pForm As NameValueCollection)
            MyBase.New(pPage, pQuery, pOutput)
            If pForm IsNot Nothing Then Body = System.Text.Encoding.UTF8.GetBytes(String.Join("&", pForm.AllKeys.Select(Function(k) HttpUtility.UrlEncode(k) & "=" & HttpUtility.UrlEncode(pForm(k)))))
        End Sub
        Public Overrides Function GetHttpVerbName() As String
            Return If(Body Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If Body IsNot Nothing AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If Body IsNot Nothing AndAlso index = HeaderContentLength Then Return Body.Length.ToString()
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class

    ' The session the test's requests share, as the log-in leaves it.
    Public Session As New SessionStateItemCollection

    ' The session as the log-in (gf_DoPostLoginWork) leaves it for a user with security off (its own
    ' gp_SetSecuritySessionVariables and gp_InitializeGlobilization), joined to data host pHost (none answers without it).
    Public Sub LogIn(Optional ByVal pHost As DataHost = Nothing)
        Session.Clear()
        Serve("default.aspx")
        WebSuite.mdlGProc.gp_SetSecuritySessionVariables()
        WebSuite.mdlGProc.gp_InitializeGlobilization()
        Session("ID") = "s"
        Session("gs_UserID") = "ADMIN"
        Session("gs_DataProvider") = "SQL"
        Session("gs_ConnectStringSQLNative") = If(pHost Is Nothing, "Data Source=127.0.0.1,1;Initial Catalog=x;User ID=u;Password=p;Connect Timeout=1", pHost.ConnectString)
        Session("cnGlobalSQLNative") = New SqlClient.SqlConnection(Session("gs_ConnectStringSQLNative"))
    End Sub

    Public Class Response
        Public Page As Page
        Public Output As String
        Public RedirectLocation As String
        Public Context As HttpContext
        Public Function Control(Of T As System.Web.UI.Control)(ByVal pID As String) As T
            Return CType(FindIn(Page, pID), T)
        End Function
    End Class

    Private Function FindIn(ByVal pParent As System.Web.UI.Control, ByVal pID As String) As System.Web.UI.Control
        If pParent.ID = pID Then Return pParent
        For Each c As System.Web.UI.Control In pParent.Controls
            Dim f = FindIn(c, pID)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    ' The current request for page pUrl with the test's session and form pForm, served as the server serves a
    ' page: Response.End ends it, and the culture is web.config's.
    Public Function Serve(ByVal pUrl As String, Optional ByVal pForm As NameValueCollection = Nothing, Optional ByVal pOutput As TextWriter = Nothing) As HttpContext
        Dim ls_Path = pUrl.Split("?"c)(0), ls_Query = If(pUrl.Contains("?"), pUrl.Substring(pUrl.IndexOf("?"c) + 1), "")
        Dim lo_Context As New HttpContext(New WorkerRequest(ls_Path, ls_Query, If(pOutput, New StringWriter), pForm))
        SessionStateUtility.AddHttpSessionStateToContext(lo_Context, New HttpSessionStateContainer("s", Session, New HttpStaticObjectsCollection, 20, False, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        lo_Context.ApplicationInstance = New HttpApplication
        HttpContext.Current = lo_Context
        GetType(HttpContext).GetMethod("BeginTimeoutPossible", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lo_Context, Nothing)
        Dim ls_Culture = CType(Configuration.WebConfigurationManager.GetSection("system.web/globalization"), Configuration.GlobalizationSection).Culture
        If ls_Culture <> "" AndAlso Not ls_Culture.StartsWith("auto") Then Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(ls_Culture)
        Return lo_Context
    End Function

    ' The current request for page pUrl (Serve), and the page built from its .aspx as the request's handler.
    Private Function Request(ByVal pUrl As String, ByVal pForm As NameValueCollection, ByVal pOutput As TextWriter) As Page
        Dim lo_Context = Serve(pUrl, pForm, pOutput)
        lo_Context.Handler = CType(BuildManager.CreateInstanceFromVirtualPath("/" & pUrl.Split("?"c)(0), GetType(Page)), Page)
        Return lo_Context.Handler
    End Function

    ' Page pUrl built from its .aspx, its controls made and initialised as the markup declares them, serving
    ' a request with the test's session; its Load (which fills its lists from the data host) is not run.
    Public Function Built(ByVal pUrl As String) As Page
        Dim lo_Page = Request(pUrl, Nothing, New StringWriter)
        Run(lo_Page, "SetContext", HttpContext.Current)
        lo_Page.GetType().GetMethod("FrameworkInitialize", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lo_Page, Nothing)
        GetType(Control).GetMethod("InitRecursive", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lo_Page, {Nothing})
        Return lo_Page
    End Function

    ' A click on link or button pID of a built page, raised as its post-back raises it.
    Public Sub Click(ByVal pPage As Page, ByVal pID As String)
        Run(pPage.FindControl(pID), "OnClick", EventArgs.Empty)
    End Sub

    ' The PreRender of a built page, which runs before every render.
    Public Sub PreRender(ByVal pPage As Page)
        Run(pPage, "OnPreRender", EventArgs.Empty)
    End Sub

    ' Requests page pUrl ("Billing/br.aspx?x=1") of the site, built from its .aspx, with the test's session and form pForm.
    Public Function Open(ByVal pUrl As String, Optional ByVal pForm As NameValueCollection = Nothing) As Response
        Dim lo_Output As New StringWriter
        Dim lo_Page = Request(pUrl, pForm, lo_Output)
        Dim lo_Context = HttpContext.Current
        Try
            lo_Page.ProcessRequest(lo_Context)
        Catch ex As ThreadAbortException ' Response.Redirect / End
            Thread.ResetAbort()
        End Try
        lo_Context.Response.Flush()
        Return New Response With {.Page = lo_Page, .Output = lo_Output.ToString(), .RedirectLocation = lo_Context.Response.RedirectLocation, .Context = lo_Context}
    End Function

    ' Response r's page (or a built page) drawn again, its view state saved, after the test set its controls: the form a post-back then posts.
    Public Function Redrawn(ByVal r As Response) As Response
        Run(r.Page, "SavePageViewState")
        Run(r.Page.ClientScript, "ResetEventValidationState")
        Dim lo_Html As New StringWriter
        r.Page.RenderControl(New HtmlTextWriter(lo_Html))
        r.Output = lo_Html.ToString()
        Return r
    End Function

    ' Posts pPrevious's form back as a browser does (its enabled inputs, ticked boxes and chosen options), with
    ' pEventTarget (a control's UniqueID, "" for none) and pValues changed; a button is posted by its name.
    Public Function PostBack(ByVal pPrevious As Response, ByVal pEventTarget As String, Optional ByVal pValues As NameValueCollection = Nothing) As Response
        Dim lo_Form As New NameValueCollection
        Dim html = pPrevious.Output
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim ls_Type = Attr(m.Value, "type").ToLower(), ls_Name = Attr(m.Value, "name")
            If ls_Name = "" OrElse Disabled(m.Value) OrElse ls_Type = "submit" OrElse ls_Type = "image" OrElse ls_Type = "button" Then Continue For
            If (ls_Type = "checkbox" OrElse ls_Type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            lo_Form(ls_Name) = HttpUtility.HtmlDecode(Attr(m.Value, "value", If(ls_Type = "checkbox", "on", "")))
        Next
        For Each m As Match In Regex.Matches(html, "<select\b[^>]*>.*?</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Disabled(m.Value) Then Continue For
            Dim lo_Chosen = Regex.Match(m.Value, "<option\b[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not lo_Chosen.Success Then lo_Chosen = Regex.Match(m.Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If lo_Chosen.Success Then lo_Form(Attr(m.Value, "name")) = HttpUtility.HtmlDecode(Attr(lo_Chosen.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not Disabled(m.Value) Then lo_Form(Attr(m.Value, "name")) = HttpUtility.HtmlDecode(m.Groups(1).Value)
        Next
        lo_Form("__EVENTTARGET") = pEventTarget
        lo_Form("__EVENTARGUMENT") = ""
        If pValues IsNot Nothing Then
            For Each k In pValues.AllKeys : lo_Form(k) = pValues(k) : Next
        End If
        Dim ls_Url = pPrevious.Context.Request.Path.TrimStart("/"c) & If(pPrevious.Context.Request.Url.Query, "")
        Return Open(ls_Url, lo_Form)
    End Function

    ' A table of the named columns (pColumns, comma-separated) and rows pRows, as the data host answers it or a page binds it.
    Public Function Table(ByVal pColumns As String, ByVal ParamArray pRows()() As Object) As DataTable
        Dim dt As New DataTable
        For Each ls_Name In pColumns.Split(","c)
            dt.Columns.Add(ls_Name)
        Next
        For Each lr In pRows
            dt.Rows.Add(lr)
        Next
        Return dt
    End Function

    Private Function Disabled(ByVal pTag As String) As Boolean
        Return Regex.IsMatch(pTag.Substring(0, pTag.IndexOf(">"c)), "\sdisabled\b", RegexOptions.IgnoreCase)
    End Function

    Private Function Attr(ByVal pTag As String, ByVal pName As String, Optional ByVal pDefault As String = "") As String
        Dim m = Regex.Match(pTag, "\s" & pName & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, pDefault)
    End Function

End Module
