Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' The start of the main site as a user meets it: the log-in page and the handlers' session check.
<Collection("Site")>
Public Class WebSuiteStartTests

    Private ReadOnly Site As SiteServer

    Public Sub New(ByVal pSite As SiteServer)
        Site = pSite
    End Sub

    ' The shipped settings name the SQL server but no company file yet (its product code comes
    ' when the admin opens one), so the log-in ends at the connection's own configuration message.
    <Fact>
    Public Sub LogInBeforeACompanyFileIsOpenedShowsTheConfigurationMessage()
        Dim cookies As New CookieContainer
        Dim form = Site.Open("default.aspx", Nothing, cookies)
        Dim post = ""
        For Each m As Match In Regex.Matches(form, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            post &= m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value) & "&"
        Next
        Dim answer = Site.Open("default.aspx", post & "txtUserID=nobody&txtPassword=x&btnLogIn=Log+in", cookies)
        Assert.Contains("is not properly configured, please click on go to Company File Options Link", answer)
        Assert.DoesNotContain("Exception", answer)
    End Sub

    <Fact>
    Public Sub HandlersRefuseASessionThatNeverLoggedIn()
        Assert.Contains("Your login session has expired", Site.Open("ListHandler.ashx?ids=a"))
        Assert.Equal("", Site.Open("MultiPurposeAJAXFunctions.aspx?operation=GETMESSAGEDATA"))
    End Sub

End Class
