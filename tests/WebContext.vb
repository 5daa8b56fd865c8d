Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI

' Pages run in the test's own domain: a request with an empty session, the controls a page declares,
' its own methods.
Public Module WebContext

    ' A request with an empty session, made the current one, in an application at the temp folder
    ' (the paths a web host sets up before a page runs).
    Public Function NewContext(ByVal pUrl As String, Optional ByVal pOutput As TextWriter = Nothing) As HttpContext
        AppDomain.CurrentDomain.SetData(".appPath", Path.GetTempPath())
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim u As New Uri(pUrl)
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest(u.AbsolutePath.TrimStart("/"c), u.Query.TrimStart("?"c), If(pOutput, New StringWriter)))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("s", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        Return context
    End Function

    ' The controls that page pPage's markup declares (of its class pType, by default its own class, and
    ' the bases in that assembly), made as the page parser makes them.
    Public Sub DeclareControls(ByVal pPage As Page, Optional ByVal pType As Type = Nothing)
        Dim lo_Type = If(pType, pPage.GetType())
        For Each p In lo_Type.GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If GetType(Control).IsAssignableFrom(p.PropertyType) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso p.DeclaringType.Assembly Is lo_Type.Assembly Then p.SetValue(pPage, Activator.CreateInstance(p.PropertyType))
        Next
    End Sub

    ' Method pName of pTarget's class or of a base, public or not, with as many parameters as pArgs, called with them.
    Public Function Run(ByVal pTarget As Object, ByVal pName As String, ByVal ParamArray pArgs() As Object) As Object
        Dim t As Type = pTarget.GetType()
        Do
            Dim m = t.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly).FirstOrDefault(Function(x) x.Name = pName AndAlso x.GetParameters().Length = pArgs.Length)
            If m IsNot Nothing Then Return m.Invoke(pTarget, pArgs)
            t = t.BaseType
        Loop
    End Function

End Module
