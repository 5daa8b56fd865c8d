Imports System.Globalization
Imports System.Threading
Imports Xunit

' Rules of 005's shared modules that need no database.
Public Class WebSuiteSharedTests

    <Fact>
    Public Sub SettingsValueWrittenByAdminSiteIsReadByWebSuite()
        ' The admin site and the service class seal INI values with the legacy cipher; the web suite opens them.
        Dim sealed = BQWCFAPIClass.clsBRINOMEXEncryption.DoLegacyEncrypt("Pa55word")
        Assert.Equal("Pa55word", WebSuite.mdlEncryption.DoDecrypt(sealed))
    End Sub

    <Fact>
    Public Sub QuickSearchJoinsTheStatementsOwnWhere()
        Dim search As New WebSuite.clsSearch.WSSearch(WebSuite.clsSearch.enModule.Client)
        Dim inner = "SELECT COUNT(*) FROM Client INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType =1) EC ON Client.ClientID = EC.ControlID"
        Assert.Equal(inner & " WHERE (Client.ClientID LIKE '%O''Hara%' OR Client.ClientCompany LIKE '%O''Hara%' OR Client.ClientFName LIKE '%O''Hara%' OR Client.ClientLName LIKE '%O''Hara%') ",
                     search.AddWhereClause(inner, "O'Hara", True))
        Assert.StartsWith("SELECT COUNT(*) FROM Client WHERE Status='Active' AND (Client.ClientID LIKE", search.AddWhereClause("SELECT COUNT(*) FROM Client WHERE Status='Active' ", "x", True))
        Assert.Equal("SELECT Employee.EmployeeID, Employee.EmpLName, Employee.EmpFName FROM Employee WHERE Employee.IsSub = -1 AND (Employee.EmployeeID LIKE '%V1%' OR Employee.EmpLName LIKE '%V1%' OR Employee.EmpFName LIKE '%V1%') ORDER BY Employee.EmployeeID;",
                     New WebSuite.clsSearch.WSSearch(WebSuite.clsSearch.enModule.Vendor).GetFullSearchSQL("V1", True))
    End Sub

End Class
