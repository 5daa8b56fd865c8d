Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

' The stand-ins of stubs/, reached through the program's own callers: the settings file through the
' INI profile functions, the JSON writer through a lookup page.
Public Class StandInTests

    ''' <summary>
    ''' Each value is written into a fresh INI file in its own temporary folder and read back
    ''' through the program's profile functions, so the test depends on no existing settings file.
    ''' </summary>
    <Fact>
    Public Sub SettingsWrittenAreReadBackFromTheIniFile()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "Setting"))
        Dim ini = root & "\Setting\BQWEBIS2017.ini"
        ' A successful write returns nonzero; compare the write into a missing folder below, which
        ' returns 0.
        Assert.NotEqual(0, CInt(WebSuite.TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", "Old", ini)))
        WebSuite.TimeLockRegLic.ff_WriteSettings("GENERAL", "LogEvents", "-1", ini)
        ' The section and key differ in case and spacing, yet the read below gets "Co 1", so the
        ' old "Old" value must be overwritten.
        WebSuite.TimeLockRegLic.ff_WriteSettings("appsettings ", " dbname", "Co 1", ini)
        WebSuite.TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "ReportsPath", New String("r"c, 300), ini)
        Assert.Equal("Co 1", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName ", ini))
        Assert.Equal("-1", WebSuite.TimeLockRegLic.ff_GetSettings("GENERAL", "LogEvents", ini))
        ' The 300-character value comes back cut to 254 characters.
        Assert.Equal(254, WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ReportsPath", ini).Length)
        ' A key never written reads as an empty string.
        Assert.Equal("", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "UID", ini))
        Assert.Equal("", WebSuite.TimeLockRegLic.ff_GetSettings("APPSETTINGS", "DBName", root & "\None\BQWEBIS2017.ini"))
        Assert.Equal(0, CInt(WebSuite.TimeLockRegLic.ff_WriteSettings("APPSETTINGS", "DBName", "x", root & "\None\BQWEBIS2017.ini")))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub AccountLookupAnswersMatchingIdsAsJson()
        ' Bolt is the one ID without "Ac", so it must be left out of the answer; the quoted ID
        ' checks JSON escaping.
        Dim ids As New DataTable
        ids.Columns.Add("ID")
        ids.Rows.Add("Acme")
        ids.Rows.Add("Bolt")
        ids.Rows.Add("Ace ""Q""")
        Dim output As New StringWriter
        Dim page As New WebSuite.ServerEngines_ActEngine
        Dim context = NewContext("http://127.0.0.1/ActEngine.aspx?ids=Ac&SnName=Accounts", output)
        ' The table sits under the session key that the SnName parameter names.
        context.Session("Accounts") = ids
        Try
            CType(page, IHttpHandler).ProcessRequest(context)
            context.Response.Flush()
        Finally
            ' Clearing the current context keeps it from reaching later tests.
            HttpContext.Current = Nothing
        End Try
        Assert.StartsWith("[{""ID"":""Acme""},{""ID"":""Ace \""Q\""""}]", output.ToString())
    End Sub

End Class
