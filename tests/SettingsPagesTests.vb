Imports System.Collections.Specialized
Imports Xunit

' The settings pages: jobs of theirs that write the data host.
Public Class SettingsPagesTests

    ' An interest rate applied to the projects with a rate (not the blank ones) reaches those whose
    ' grace days are zero or unset too. The page is drawn from a post-back (its first load ends at
    ' Mono's OleDb).
    <Fact>
    Public Sub InterestRateReachesProjectsWithoutGraceDays()
        InSite("005_WebSuite", AddressOf InterestRateToRatedProjects)
    End Sub
    Private Shared Sub InterestRateToRatedProjects()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_SYS_SETTINGS") = True
            PageHost.Session("AllowUpdate_Setting") = True
            PageHost.Session("MaximumRecords") = "10000"
            Dim r = Open("ApplicationSettings/GlobalSettings.aspx", New NameValueCollection From {{"__EVENTTARGET", ""}})
            host.Received()
            PostBack(r, "", New NameValueCollection From {{"ApplyRates", "rdbApplyNonBlankRates"}, {"txtYearFirstDay", "1/1/2026"}, {"txtYearLastDay", "12/31/2026"},
                {"txtInterestRate", "1.5"}, {"txtIntrestDays", ""}, {"cmdApplyRates.x", "1"}, {"cmdApplyRates.y", "1"}})
            Assert.Contains("UPDATE Project SET Project.ProjectIRate = 1.5 WHERE (Project.ProjectIRate<>0);", host.Received())
        End Using
    End Sub

    ' The controls' first binding in a session shows the last invoice number stored, not a blank box.
    <Fact>
    Public Sub LastInvoiceNumberIsReadOnTheFirstLoad()
        InSite("005_WebSuite", AddressOf LastInvoiceNumber)
    End Sub
    Private Shared Sub LastInvoiceNumber()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("FROM Miscellaneous", "LastInvNum", "INV-{1234}")
            Dim lo_Page = Built("ApplicationSettings/GlobalSettings.aspx")
            Run(lo_Page, "fp_BindControlsToPage")
            Assert.Equal("INV-{1234}", CType(lo_Page.FindControl("itxtLastPrintInvoice"), System.Web.UI.WebControls.TextBox).Text)
        End Using
    End Sub

End Class
