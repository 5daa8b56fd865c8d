Imports Xunit

' 005's joins to 002's library (RTF memos).
Public Class WebSuiteLibraryTests

    <Fact>
    Public Sub RtfMemoBecomesPlainText()
        Assert.Equal("Hello" & vbCr & "World", WebSuite.mdlGProc.CRTF2Text("{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Hello\par World}"))
        Assert.Equal("plain", WebSuite.mdlGProc.gf_RemoveRTFFormatting("plain"))
    End Sub

End Class
