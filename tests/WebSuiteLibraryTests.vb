Imports Xunit

' 005's joins to 002's library (RTF memos).
Public Class WebSuiteLibraryTests

    <Fact>
    Public Sub RtfMemoBecomesPlainText()
        Assert.Equal("Hello" & vbCr & "World", WebSuite.mdlGProc.CRTF2Text("{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Hello\par World}"))
        Assert.Equal("plain", WebSuite.mdlGProc.gf_RemoveRTFFormatting("plain"))
    End Sub

    ' A check number is a duplicate only among the checks of the account it is entered for.
    <Fact>
    Public Sub CheckNumberIsCheckedForDuplicatesInItsOwnAccount()
        InSite("005_WebSuite", AddressOf DuplicateCheckNo)
    End Sub
    Private Shared Sub DuplicateCheckNo()
        Using host As New DataHost
            LogIn(host)
            WebSuite.mdlAP.gf_IsDuplicateCheckNo("101", "1010")
            Assert.Contains("WHERE C.CheckNumber='101' AND AP.ParentAccountID='1010'", host.Received())
        End Using
    End Sub

    ' The employee lists with groups asked for with a status other than Active take the employees
    ' whose status is set and is not Active.
    <Fact>
    Public Sub InactiveEmployeeListsLeaveActiveEmployeesOut()
        InSite("005_WebSuite", AddressOf InactiveEmployees)
    End Sub
    Private Shared Sub InactiveEmployees()
        Using host As New DataHost
            LogIn(host)
            Dim lo_Engine As New WebSuite.AJAXEngine.GetDataTables(Nothing, WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
            For Each lo_List In {WebSuite.BQENUMS.BQWS_TableName.EmpGroup, WebSuite.BQENUMS.BQWS_TableName.EmpVenGroup}
                lo_Engine.GetDataTable(lo_List, WebSuite.BQENUMS.BQWS_Status.InActive)
                Assert.Contains("WHERE (((Employee.Status)<>'Active' AND (Employee.Status) Is NOT Null))", host.Received(), StringComparison.OrdinalIgnoreCase)
            Next
        End Using
    End Sub

    ' The project control page's activities list, by employee control and by the project's control
    ' entries: the activity groups after the UNION take the activities' columns (ID, then the text).
    <Fact>
    Public Sub ProjectControlActivityGroupsTakeTheActivitiesColumns()
        InSite("005_WebSuite", AddressOf ProjectControlActivities)
    End Sub
    Private Shared Sub ProjectControlActivities()
        Using host As New DataHost
            LogIn(host)
            host.Answer("SELECT Count(*) FROM ProjectControl", "n", "1")
            For Each lb_SkipEmployeeControl In {False, True}
                Dim lo_Engine As New WebSuite.AJAXEngine.GetDataTables(Nothing, WebSuite.BQENUMS.BQWS_DataBaseType.SQL) With {
                    .SkipEmployeeControl = lb_SkipEmployeeControl, .ProjectControl = True, .CurrentProjectID = "P1"}
                lo_Engine.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Activities, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ProjectControl)
                Assert.Contains("UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID ", host.Received())
            Next
        End Using
    End Sub

    ' A project that takes its activities and expenses from its budget only: the budget's filter is
    ' bracketed whole, so the lists' inactive filter holds for the budget groups' items too.
    <Fact>
    Public Sub BudgetOnlyListsLeaveInactiveItemsOut()
        InSite("005_WebSuite", AddressOf BudgetOnlyLists)
    End Sub
    Private Shared Sub BudgetOnlyLists()
        Using host As New DataHost
            LogIn(host)
            host.Answer("SELECT BudgetID FROM Project", "BudgetID", "B1")
            host.Answer("SELECT Use_ACfromBudgetOnly FROM Project", "u", "-1")
            host.Answer("SELECT Use_ECfromBudgetOnly FROM Project", "u", "-1")
            For Each lo_List In {WebSuite.BQENUMS.BQWS_TableName.Activities, WebSuite.BQENUMS.BQWS_TableName.ControlActivity,
                                 WebSuite.BQENUMS.BQWS_TableName.Expenses, WebSuite.BQENUMS.BQWS_TableName.ControlExpenses}
                Dim lo_Engine As New WebSuite.AJAXEngine.GetDataTables(Nothing, WebSuite.BQENUMS.BQWS_DataBaseType.SQL) With {
                    .SkipEmployeeControl = True, .CurrentProjectID = "P1"}
                lo_Engine.GetDataTable(lo_List, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.TimeCardPage)
                Assert.Matches("AND \(\((ActivityID|ExpID) IN ?\(SELECT DISTINCT", host.Received())
            Next
        End Using
    End Sub

End Class
