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

    ' A token of encrypted parts (each ending in "=") naming a data host that is absent here.
    Friend Shared ReadOnly Token As String = String.Join("|]", {Enc.EncryptData("127.0.0.1,1"), Enc.EncryptData("BQWEBIS;Connect Timeout=2"), Enc.EncryptData("sa"), Enc.EncryptData("pw"), ""})

    <Fact>
    Public Sub TokenIsDecodedIntoTheDataHostConnection()
        ' A made-up token yields no connection string; a token reaches the data host, and the setting falls back to its default.
        Assert.Contains("initialization string", Assert.Single(Service.GetGlobalSettings("abc", "MISC_DECIMAL_PLACES", "2")).Message)
        Assert.Equal("2", Assert.Single(Service.GetGlobalSettings(Token, "MISC_DECIMAL_PLACES", "2")).Message)
    End Sub

    <Fact>
    Public Sub WebSuiteVersionIsReadFromTheTokensDatabase()
        Dim v As BRINOMEXStringData = Nothing
        Assert.Contains("SELECT VersionNum FROM Miscellaneous;", ApiClassWorkFlowTests.SqlSent(Sub() v = Service.GetWebSuiteVersion(Token)))
        Assert.Equal("17", v.StringDataValue)
    End Sub

    <Fact>
    Public Sub UnknownEmployeeHasNoAttributes()
        ' The data host has no row for the employee.
        Using host As New DataHost
            Dim sServer = host.ConnectString.Split(";"c)(0).Substring("Data Source=".Length)
            Dim v = Service.GetEmployeeAttributes(String.Join("|]", {Enc.EncryptData(sServer), Enc.EncryptData("BQWEBIS"), Enc.EncryptData("u"), Enc.EncryptData("p"), ""}), "NOONE")
            Assert.Equal("Success", v.Message)
            Assert.Equal("", v.StringDataValue)
        End Using
    End Sub

End Class

' The service as the running program serves it at /API.
<Collection("Site")>
Public Class ApiSiteTests

    Private ReadOnly Site As SiteServer

    Public Sub New(ByVal pSite As SiteServer)
        Site = pSite
    End Sub

    <Fact>
    Public Sub WebHostHandsTheTokenOnWhole()
        ' As the service calls itself: TokenID, ParamID and DefaultValue where the template says tokenid, paramID, defaultValue.
        Dim sJson = Site.Open("API/BQwcfAPI.svc/GetGlobalSettings?TokenID=" & Uri.EscapeDataString(ApiServiceTests.Token) & "&ParamID=MISC_DECIMAL_PLACES&DefaultValue=2")
        Assert.Contains("""Message"":""2""", sJson)
    End Sub

    <Fact>
    Public Sub UploadLandsInTheFolderTheSettingsName()
        ' Without a base URL the sender's host is taken, and the folder is FileAttachmentPath of the service's settings.
        Dim sName As String = "u" & Guid.NewGuid().ToString("N") & ".jpg"
        Dim sFolder As String = Path.Combine(Site.Root, "001_BQWCFAPI", "src", "Uploads")
        Try
            Site.Open("API/BQwcfAPI.svc/UploadFile?tokenid=" & Uri.EscapeDataString(ApiServiceTests.Token) & "&empid=JD&fileName=" & sName &
                      "&linkedRecordID=" & Guid.NewGuid().ToString() & "&entryType=2&baseurl=", "jpg")
            Assert.True(File.Exists(Path.Combine(sFolder, sName)))
        Finally
            File.Delete(Path.Combine(sFolder, sName))
            If Directory.Exists(sFolder) AndAlso Not Directory.EnumerateFileSystemEntries(sFolder).Any() Then Directory.Delete(sFolder)
        End Try
    End Sub

End Class
