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

    ' A split transaction whose amount is cleared is not synced into its splits as it stood: the
    ' save is told the amount is missing.
    <Fact>
    Public Sub AccountJournalSplitRowWithItsAmountClearedIsAnAmountMissing()
        InSite("005_WebSuite", AddressOf SplitAmountCleared)
    End Sub
    Private Shared Sub SplitAmountCleared()
        PageHost.LogIn()
        Dim lo_Page = PageHost.Built("AccountsPayable/Registers/AccountJournal.aspx")
        Dim lo_Grid = CType(lo_Page.FindControl("gridAcctJournal"), DataGrid)
        lo_Grid.DataSource = Table("Type,Transaction Memo,TransactionAmount,APTransactionID,CheckID,IS_CONSOLIDATED_ENTRY,IsSavedTransaction,IsVoid,ParentAccountID,PartTransaction",
                                   {"0", "", "100", "T1", "", "", "", "", "", ""})
        lo_Grid.DataBind()
        CType(lo_Grid.Items(0).FindControl("hdnAccountID"), HiddenField).Value = "-split-"
        Dim lo_Splits = CType(lo_Grid.Items(0).FindControl("gridSplitAccount"), DataGrid)
        lo_Splits.DataSource = Table("APTransDetailID,TransactionType,HasTE", {"D1", "0", ""}, {"D2", "0", ""})
        lo_Splits.DataBind()
        Run(lo_Page, "fp_AcceptChangesIntoChildGrid", lo_Grid.Items(0), lo_Splits)
        Assert.Equal(True, CType(Run(lo_Page, "get_ViewState"), StateBag)("AmountMissing"))
    End Sub

End Class
