Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit
Imports BQAccounting2017.BQAccounting

' The accounting library's rules that need no database: the date and number text its SQL is built from,
' the settings and query helpers when the database can't be read, its guards and its log.
Public Class AccountingTests

    Private Shared Function NewAccounting(logPath As String) As BQAccounting
        Return New BQAccounting("SQL", Nothing, logPath)
    End Function

    <Fact>
    Public Sub DatesAreWrittenMonthFirstWithoutPadding()
        Dim acc = NewAccounting(Path.GetTempPath())
        Dim d As New DateTime(2017, 3, 5, 14, 7, 9, 250)
        Assert.Equal("3/5/2017", acc.MakeUSDATE(d))
        Assert.Equal("3/5/2017 14:07:09", acc.MakeUSDATE(d, True))
        Assert.Equal("12/31/2017 00:00:00", acc.MakeUSDATE(New DateTime(2017, 12, 31), True))
    End Sub

    <Fact>
    Public Sub NumbersKeepADecimalPointUnderAnyCulture()
        Dim acc = NewAccounting(Path.GetTempPath())
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal("1234.5", acc.gf_CleanNumber(1234.5))
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.Equal("-0.25", acc.gf_CleanNumber(-0.25))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub PaidAPCheckRejectsBlankAndBlocksBadIDs()
        Dim acc = NewAccounting(Path.GetTempPath())
        Dim bill = "B1", check = "C1"
        Assert.False(acc.IsLinkedToPaidAP("  ", bill, check))
        ' An ID that is no GUID counts as linked, so the entry is not saved.
        Assert.True(acc.IsLinkedToPaidAP("not-a-guid", bill, check))
        Assert.Equal("B1", bill)
        Assert.Equal("C1", check)
    End Sub

    <Fact>
    Public Sub PaidAPCheckBlocksWhenTheLinksCannotBeCounted()
        ' No database to count the AP links of a time entry or expense log: not "not linked".
        Dim acc = NewAccounting(Path.GetTempPath())
        Dim bill = "", check = ""
        Assert.True(acc.IsLinkedToPaidAP(Guid.NewGuid.ToString, bill, check))
        Assert.True(acc.IsTimeEntryExpenseLogLinkedToPaidAP(Guid.NewGuid.ToString, bill, check, False))
    End Sub

    ' A vendor bill, or an expense log paid by credit card, whose data can't be read (no database) is
    ' not posted, and its caller is told so: it is not left to go on as if the AP rows were written.
    <Fact>
    Public Sub PostingsThatFailArePassedOn()
        Dim acc = NewAccounting(Path.GetTempPath())
        Assert.ThrowsAny(Of Exception)(Sub() acc.InsertVBIntoAPTables(Guid.NewGuid.ToString, PayeeType.VENDOR))
        Assert.ThrowsAny(Of Exception)(Sub() acc.InsertCreditCardsIntoAP(New ArrayList From {Guid.NewGuid.ToString}, Guid.NewGuid.ToString))
    End Sub

    <Fact>
    Public Sub ErrorsGoToTheDaysLogFileUnlessIgnored()
        Dim dir = Path.Combine(Path.GetTempPath(), "acclog" & Guid.NewGuid.ToString("N"))
        Dim acc = NewAccounting(dir & "\")
        Dim logFile = Path.Combine(dir, "BQAccounting2017Log_" & Now.Day & "_" & Now.Month & "_" & Now.Year & ".txt")
        acc.gp_LogExceptionHandler(New InvalidOperationException("outer", New ArgumentException("inner")), False, "posting AR")
        acc.gp_LogExceptionHandler(New Exception("hidden"), True, "skipped")
        Dim text = File.ReadAllText(logFile)
        Assert.Contains("BQACCOUNTING2016 DLL CONSTRUCTOR CALLED", text)
        Assert.Contains("outer", text)
        Assert.Contains("inner", text)
        Assert.Contains("posting AR", text)
        Assert.DoesNotContain("hidden", text)
        Directory.Delete(dir, True)
    End Sub

End Class
