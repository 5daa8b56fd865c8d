Imports Xunit

' The pick lists of ListHandler (mdlGProc.ff_Build_ddTables).
Public Class ListTests

    <Fact>
    Public Sub UnknownListGivesNothingWithoutConnectionOrSession()
        ' No request, no session and no connection: a list name with no query must not reach them.
        Assert.Null(WebSuite.mdlGProc.ff_Build_ddTables("NoSuchList", True, "E01", 0, "SQL", Nothing, "P01", "E01", False))
    End Sub

End Class
