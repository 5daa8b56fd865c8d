Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The account journal of 005 (AccountsPayable/Registers/AccountJournal.aspx).
Public Class JournalPagesTests

    ' The journal of one day (both boxes at today, as it opens) asks for that day's transactions: from
    ' the From day on, up to the day after the To day.
    <Fact>
    Public Sub AccountJournalTakesInTheTransactionsOfItsFromAndToDays()
        InSite("005_WebSuite", AddressOf JournalDays)
    End Sub
    Private Shared Sub JournalDays()
        Using host As New DataHost
            PageHost.LogIn(host)
            Dim lo_Page = PageHost.Built("AccountsPayable/Registers/AccountJournal.aspx")
            CType(Run(lo_Page, "get_ViewState"), StateBag)("AccountID_AJ") = "1010"
            CType(lo_Page.FindControl("txtFromDate"), TextBox).Text = "1/5/2026"
            CType(lo_Page.FindControl("txtToDate"), TextBox).Text = "1/5/2026"
            Run(lo_Page, "fp_FillTransactions")
            Assert.Contains("APT.TransactionDate>='1/5/2026'  AND APT.TransactionDate<'1/6/2026'", host.Received())
        End Using
    End Sub

End Class
