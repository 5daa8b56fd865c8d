Imports System.IO
Imports Xunit
Imports BQWCFAPI
Imports Enc = BQWCFAPIClass.clsBRINOMEXEncryption

' The REST service's own checks, called through its contract as the WCF host calls it (no database here).
Public Class ApiServiceTests

    ''' <summary>
    ''' A non-public constructor is allowed. One instance, reached through the contract interface,
    ''' serves every test of this class.
    ''' </summary>
    Private Shared ReadOnly Service As IBQOService = CType(Activator.CreateInstance(GetType(BQOService), True), IBQOService)
    ''' <summary>
    ''' This is the answer whenever a required parameter is blank.
    ''' </summary>
    Private Const cEmpty As String = "Authentication Failed - One or more required parameters are empty"

    <Fact>
    Public Sub GetVersionAnswersTheAssemblyFileVersion()
        ' GetVersion answers with a stream, which is read whole and must be four dot-separated
        ' numbers.
        Dim sVersion = New StreamReader(Service.GetVersion()).ReadToEnd()
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", sVersion)
    End Sub

    <Fact>
    Public Sub ValidateUserWithoutPasswordAsksForParameters()
        ' A password of one space counts as empty, and no token is issued.
        Dim v = Service.ValidateUser("jdoe", " ")
        Assert.Equal(cEmpty, v.StatusMessage)
        Assert.Equal("", v.TokenString)
    End Sub

    <Fact>
    Public Sub ListCallsWithoutTokenAnswerOneMessageRow()
        ' Without a token, a list call answers with a single row carrying the message, not an
        ' empty list. GetConversionStatus answers with its own wording.
        Dim lst = Service.GetProjectList("", "JD", "")
        Assert.Equal(cEmpty, Assert.Single(lst).Message)
        Assert.Equal("Not a valid Token", Service.GetConversionStatus(""))
    End Sub

    <Fact>
    Public Sub ValidateUserWithADatafileTakesThePasswordFirst()
        ' A sign-in host that refuses the password and opens any datafile it is asked for.
        Dim sUrl As String = "http://127.0.0.1:" & SiteServer.FreePort() & "/"
        Dim lo_Host As New Net.HttpListener, lo_Calls As New List(Of String)
        lo_Host.Prefixes.Add(sUrl)
        lo_Host.Start()
        Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        ' The reply elements use the namespace declared on the proxy's BQConnection type, so the
        ' client can read Message and HasMultipleDB back.
        Dim ns As XNamespace = CType(GetType(BQOHostWebServices.BQConnection).GetCustomAttributes(GetType(Xml.Serialization.XmlTypeAttribute), False)(0), Xml.Serialization.XmlTypeAttribute).Namespace
        ' Each request is answered on a background thread. The thread records the operation's name
        ' and replies with <name>Response/<name>Result, whose Message is empty for GetConnection
        ' and "Password is incorrect" for anything else. Stop later makes GetContext throw, which
        ' ends the loop.
        Dim lo_Thread As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim c = lo_Host.GetContext()
                        ' The first element of the SOAP Body is the operation; its name and
                        ' namespace shape the reply.
                        Dim x = XDocument.Load(c.Request.InputStream).Root.Element(soap + "Body").Elements().First()
                        lo_Calls.Add(x.Name.LocalName)
                        Dim sReply = New XDocument(New XElement(soap + "Envelope", New XElement(soap + "Body", New XElement(x.Name.Namespace + (x.Name.LocalName & "Response"),
                            New XElement(x.Name.Namespace + (x.Name.LocalName & "Result"), New XElement(ns + "Message", If(x.Name.LocalName = "GetConnection", "", "Password is incorrect")),
                                         New XElement(ns + "HasMultipleDB", "false")))))).ToString()
                        c.Response.ContentType = "text/xml; charset=utf-8"
                        Dim b = Text.Encoding.UTF8.GetBytes(sReply)
                        c.Response.OutputStream.Write(b, 0, b.Length)
                        c.Response.Close()
                    Loop
                Catch ex As Exception ' stopped
                End Try
            End Sub) With {.IsBackground = True}
        lo_Thread.Start()
        ' The settings class is reached by reflection. Its private backing field for the sign-in
        ' host's URL is swapped on the Default instance and restored in Finally, so later tests
        ' see the configured URL.
        Dim lo_Settings = GetType(BQOService).Assembly.GetType("BQWCFAPI.My.MySettings")
        Dim lo_Url = lo_Settings.GetField("_BQOHostWebServices", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim lo_Default = lo_Settings.GetProperty("Default").GetValue(Nothing), sSaved = lo_Url.GetValue(lo_Default)
        lo_Url.SetValue(lo_Default, sUrl)
        Try
            ' A datafile is named, but the password check fails first. Its message is passed
            ' through, no token is issued, and GetConnection is never called.
            Dim v = Service.ValidateUser("jdoe", "wrong", "", "DF1")
            Assert.Equal("Password is incorrect", v.StatusMessage)
            Assert.True(String.IsNullOrEmpty(v.TokenString))
            Assert.DoesNotContain("GetConnection", lo_Calls)
        Finally
            lo_Url.SetValue(lo_Default, sSaved)
            lo_Host.Stop()
        End Try
    End Sub

    ' A token of encrypted parts (each ending in "=") naming a data host that is absent here.
    Friend Shared ReadOnly Token As String = String.Join("|]", {Enc.EncryptData("127.0.0.1,1"), Enc.EncryptData("BQWEBIS;Connect Timeout=2"), Enc.EncryptData("sa"), Enc.EncryptData("pw"), ""})

    <Fact>
    Public Sub TokenIsDecodedIntoTheDataHostConnection()
        ' A made-up token yields no connection string; a token reaches the data host, and the setting falls back to its default.
        Assert.Contains("initialization string", Assert.Single(Service.GetGlobalSettings("abc", "MISC_DECIMAL_PLACES", "2")).Message)
        ' A real token yields a connection string. The host named in it is absent, so the
        ' setting's default "2" comes back as the Message.
        Assert.Equal("2", Assert.Single(Service.GetGlobalSettings(Token, "MISC_DECIMAL_PLACES", "2")).Message)
    End Sub

    <Fact>
    Public Sub WebSuiteVersionIsReadFromTheTokensDatabase()
        Dim v As BRINOMEXStringData = Nothing
        ' The host named in the token cannot be reached, so the library logs the version query.
        ' The answer is still "17".
        Assert.Contains("SELECT VersionNum FROM Miscellaneous;", ApiClassWorkFlowTests.SqlSent(Sub() v = Service.GetWebSuiteVersion(Token)))
        Assert.Equal("17", v.StringDataValue)
    End Sub

    <Fact>
    Public Sub UnknownEmployeeHasNoAttributes()
        ' The data host has no row for the employee.
        Using host As New DataHost
            ' A host with no answers registered yields "Success" with an empty value, not an
            ' error.
            Dim v = Service.GetEmployeeAttributes(HostToken(host), "NOONE")
            Assert.Equal("Success", v.Message)
            Assert.Equal("", v.StringDataValue)
        End Using
    End Sub

    ' A token naming the data host, with its pool of pSize connections.
    Private Shared Function HostToken(ByVal host As DataHost, Optional ByVal pSize As Integer = 100) As String
        Dim sServer = host.ConnectString.Split(";"c)(0).Substring("Data Source=".Length)
        ' The layout matches Token: server, database with timeout and pool size, user, password,
        ' and an empty last part, joined by "|]".
        Return String.Join("|]", {Enc.EncryptData(sServer), Enc.EncryptData("BQWEBIS;Connect Timeout=2;Max Pool Size=" & pSize), Enc.EncryptData("u"), Enc.EncryptData("p"), ""})
    End Function

    <Fact>
    Public Sub SecurityOffGivesTheDefaultsAndEachCallReleasesItsConnection()
        ' The supervisor's main security starts with 0: security is off. One pooled connection serves every call.
        Using host As New DataHost
            ' Any query containing "@p1=SUPERVISOR" is answered with one Settings value, "0|x|".
            host.Answer("@p1=SUPERVISOR", "Settings", "0|x|")
            ' The pool holds one connection. If a call kept its connection, the next open would
            ' wait for the pool and fail after the timeout, so the second pass proves each call
            ' released it.
            Dim sToken = HostToken(host, 1)
            For i As Integer = 1 To 2
                Assert.Equal("False", Service.GetIsSecurityOn(sToken).StringDataValue)
                Dim v = Service.GetEmployeeSecurity(sToken, "E1", "8")
                Assert.Equal("Success", v.Message)
                ' The expected string comes from the library's own default for 8, the same value
                ' passed as the third argument.
                Assert.Equal(BQWCFAPIClass.clsGlobalProc.getDefaultSecuritySettings(8), v.StringDataValue)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExpenseWithoutMarkupReachesTheSaveWhenItsItemHasNone()
        ' The project refuses expenses (PreventEL): the entry gets the save's answer, not an empty list.
        Using host As New DataHost
            host.Answer("@p1=SUPERVISOR", "Settings", "0|x|")
            host.Answer("SELECT Count(*) FROM ExpenseLog", "n", "0")
            host.Answer("FROM Employee WHERE", "EmployeeID", "E1")
            Dim dtProject As New DataTable, dtExpense As New DataTable
            dtProject.Columns.Add("ProjectID") : dtProject.Columns.Add("IncomeAccountID") : dtProject.Columns.Add("ExpenseAccountID") : dtProject.Columns.Add("PreventEL")
            ' PreventEL "-1" makes the project refuse expenses, and its account ids are null.
            dtProject.Rows.Add("P1", DBNull.Value, DBNull.Value, "-1")
            host.Answer("FROM Project WHERE", dtProject)
            dtExpense.Columns.Add("ExpID") : dtExpense.Columns.Add("IncomeAccountID") : dtExpense.Columns.Add("ExpenseAccountID") : dtExpense.Columns.Add("ExpMarkup")
            ' The expense item has empty account ids and a null markup, the case where no markup
            ' is taken from the item.
            dtExpense.Rows.Add("X1", "", "", DBNull.Value)
            host.Answer("FROM Expense WHERE", dtExpense)
            Dim e As New SaveExpenseEntry With {.ELID = Guid.NewGuid(), .ELDate = #3/7/2017#, .EmployeeID = "E1", .ProjectID = "P1", .ExpID = "X1", .ELUnits = 1, .ELCostAmt = 10, .ELDescription = "Taxi"}
            Dim lst = Service.SaveExpenseEntryData(HostToken(host), "E1", New List(Of SaveExpenseEntry) From {e})
            ' A single row bearing the entry's ELID shows the save's answer came back.
            Assert.Equal(e.ELID, Assert.Single(lst).ID)
        End Using
    End Sub

End Class

' The service as the running program serves it at /API.
<Collection("Site")>
Public Class ApiSiteTests

    ''' <summary>
    ''' This is the shared SiteServer of the "Site" collection, handed in by xUnit through the
    ''' constructor.
    ''' </summary>
    Private ReadOnly Site As SiteServer

    Public Sub New(ByVal pSite As SiteServer)
        Site = pSite
    End Sub

    <Fact>
    Public Sub WebHostHandsTheTokenOnWhole()
        ' As the service calls itself: TokenID, ParamID and DefaultValue where the template says tokenid, paramID, defaultValue.
        Dim sJson = Site.Open("API/BQwcfAPI.svc/GetGlobalSettings?TokenID=" & Uri.EscapeDataString(ApiServiceTests.Token) & "&ParamID=MISC_DECIMAL_PLACES&DefaultValue=2")
        ' The JSON carries the setting's default as Message, showing the whole token reached the
        ' service.
        Assert.Contains("""Message"":""2""", sJson)
    End Sub

    <Fact>
    Public Sub UploadLandsInTheFolderTheSettingsName()
        ' Without a base URL the sender's host is taken, and the folder is FileAttachmentPath of the service's settings.
        Dim sName As String = "u" & Guid.NewGuid().ToString("N") & ".jpg"
        ' The uploads folder lies under the site's root, below the service's source folder.
        Dim sFolder As String = Path.Combine(Site.Root, "001_BQWCFAPI", "src", "Uploads")
        Try
            Site.Open("API/BQwcfAPI.svc/UploadFile?tokenid=" & Uri.EscapeDataString(ApiServiceTests.Token) & "&empid=JD&fileName=" & sName &
                      "&linkedRecordID=" & Guid.NewGuid().ToString() & "&entryType=2&baseurl=", "jpg")
            Assert.True(File.Exists(Path.Combine(sFolder, sName)))
        Finally
            ' The file is removed, then the folder only if nothing else is left in it.
            File.Delete(Path.Combine(sFolder, sName))
            If Directory.Exists(sFolder) AndAlso Not Directory.EnumerateFileSystemEntries(sFolder).Any() Then Directory.Delete(sFolder)
        End Try
    End Sub

End Class
