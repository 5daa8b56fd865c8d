Imports System.Collections.Specialized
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
    ' when the admin opens one), so the log-in ends at the connection's own configuration message,
    ' and the handlers don't take the refused session for a signed-in one.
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
        Assert.Contains("Your login session has expired", Site.Open("ListHandler.ashx?ids=a", Nothing, cookies))
    End Sub

    <Fact>
    Public Sub HandlersRefuseASessionThatNeverLoggedIn()
        Assert.Contains("Your login session has expired", Site.Open("ListHandler.ashx?ids=a"))
        Assert.Equal("", Site.Open("MultiPurposeAJAXFunctions.aspx?operation=GETMESSAGEDATA"))
    End Sub

End Class

' The rights refusal that every screen writes comes with the session-wide values the log-in sets.
Public Class WebSuiteRightsTests

    ' The session that pUserID's log-in on the log-in page leaves (the licence stand-in refuses it),
    ' taken for a signed-in one.
    Friend Shared Sub SignedInThroughTheLogInPage(ByVal pUserID As String)
        PageHost.Session.Clear()
        Dim r = Open("default.aspx")
        PostBack(r, "", New NameValueCollection From {{"txtUserID", pUserID}, {"txtPassword", "x"}, {"btnLogIn", "Log in"}})
        PageHost.Session("ID") = r.Context.Session.SessionID
    End Sub

    <Fact>
    Public Sub ScreenWithoutItsRightSaysSo()
        InSite("005_WebSuite", AddressOf RightRefused)
    End Sub
    Private Shared Sub RightRefused()
        ' A signed-in user without the right to the chart of accounts.
        SignedInThroughTheLogInPage("nobody")
        PageHost.Session("MainSecurity_CHARTOFACCOUNTS") = False
        Assert.Contains("You do not have permission to use this screen.", Open("ChartofAccounts/ChartofAccounts.aspx").Output)
    End Sub

    ' A screen opened with no session sends to the log-in with its whole address to come back to.
    <Fact>
    Public Sub LogInIsToldTheWholeAddress()
        InSite("005_WebSuite", AddressOf WholeAddress)
    End Sub
    Private Shared Sub WholeAddress()
        PageHost.Session.Clear()
        Dim ls_To = Open("TimeExpense/TC1_AJAX.aspx?id=T1&DateFrom=1/1/2026&DateTo=1/7/2026").RedirectLocation
        Assert.EndsWith("/TC1_AJAX.aspx?id=T1&DateFrom=1/1/2026&DateTo=1/7/2026", Web.HttpUtility.ParseQueryString(ls_To.Substring(ls_To.IndexOf("?"c) + 1))("returnurl"))
    End Sub

End Class
