Imports System.IO
Imports Xunit
Imports BQWCFAPI
Imports Enc = BQWCFAPIClass.clsBRINOMEXEncryption

' The REST service's own checks, called through its contract as the WCF host calls it (no database here).
Public Class ApiServiceTests

    Private Shared ReadOnly Service As IBQOService = CType(Activator.CreateInstance(GetType(BQOService), True), IBQOService)
    Private Const cEmpty As String = "Authentication Failed - One or more required parameters are empty"

    <Fact>
    Public Sub GetVersionAnswersTheAssemblyFileVersion()
        Dim sVersion = New StreamReader(Service.GetVersion()).ReadToEnd()
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", sVersion)
    End Sub

    <Fact>
    Public Sub ValidateUserWithoutPasswordAsksForParameters()
        Dim v = Service.ValidateUser("jdoe", " ")
        Assert.Equal(cEmpty, v.StatusMessage)
        Assert.Equal("", v.TokenString)
    End Sub

    <Fact>
    Public Sub ListCallsWithoutTokenAnswerOneMessageRow()
        Dim lst = Service.GetProjectList("", "JD", "")
        Assert.Equal(cEmpty, Assert.Single(lst).Message)
        Assert.Equal("Not a valid Token", Service.GetConversionStatus(""))
    End Sub

    <Fact>
    Public Sub TokenIsDecodedIntoTheDataHostConnection()
        ' A made-up token yields no connection string; a token of encrypted parts reaches the data host,
        ' which is absent here, so the setting falls back to its default.
        Assert.Contains("initialization string", Assert.Single(Service.GetGlobalSettings("abc", "MISC_DECIMAL_PLACES", "2")).Message)
        Dim sToken = String.Join("|]", {Enc.EncryptData("127.0.0.1,1"), Enc.EncryptData("BQWEBIS;Connect Timeout=2"), Enc.EncryptData("sa"), Enc.EncryptData("pw"), ""})
        Assert.Equal("2", Assert.Single(Service.GetGlobalSettings(sToken, "MISC_DECIMAL_PLACES", "2")).Message)
    End Sub

End Class
