Imports System.IO
Imports System.Web
Imports System.Web.SessionState

' A request with an empty session, made the current one, in an application at the temp folder
' (the paths a web host sets up before a page runs).
Public Module WebContext

    Public Function NewContext(ByVal pUrl As String, Optional ByVal pOutput As TextWriter = Nothing) As HttpContext
        AppDomain.CurrentDomain.SetData(".appPath", Path.GetTempPath())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim u As New Uri(pUrl)
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest(u.AbsolutePath.TrimStart("/"c), u.Query.TrimStart("?"c), If(pOutput, New StringWriter)))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("s", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        Return context
    End Function

End Module
