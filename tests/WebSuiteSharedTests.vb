Imports System.Globalization
Imports System.Threading
Imports Xunit

' Rules of 005's shared modules that need no database.
Public Class WebSuiteSharedTests

    <Fact>
    Public Sub SettingsValueWrittenByAdminSiteIsReadByWebSuite()
        ' The admin site and the service class seal INI values with the legacy cipher; the web suite opens them.
        Dim sealed = BQWCFAPIClass.clsBRINOMEXEncryption.DoLegacyEncrypt("Pa55word")
        Assert.Equal("Pa55word", WebSuite.mdlEncryption.DoDecrypt(sealed))
    End Sub

End Class
