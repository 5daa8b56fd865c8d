Imports Xunit
Imports BQWCFAPIClass

' The service's security strings and its log-in checks (002 mdlGlobal, security group).
Public Class ApiClassSecurityTests

    <Fact>
    Public Sub SecurityStringRightsAndEmployeeControl()
        ' There are 45 fields, all "1", except field 3 (blank) and fields 5 and 22 ("0"). They are
        ' joined with "|" and given a trailing "|".
        Dim bits = Enumerable.Repeat("1", 45).ToArray()
        bits(3) = ""
        bits(5) = "0"
        bits(22) = "0"
        Dim sSecurity = String.Join("|", bits) & "|"
        ' A "0" field reads as False, a blank field (3) reads as True, and a leading "|" does not
        ' move the positions. Position 30 of the two-field "1|0|" lies past its end and reads as
        ' True.
        Assert.False(mdlGlobal.GetSecurityElement(sSecurity, 5, 40))
        Assert.True(mdlGlobal.GetSecurityElement(sSecurity, 3, 40))
        Assert.True(mdlGlobal.GetSecurityElement(sSecurity, 6, 40))
        Assert.False(mdlGlobal.GetSecurityElement("|" & sSecurity, 5, 40))
        Assert.True(mdlGlobal.GetSecurityElement("1|0|", 30, 40))
        Assert.False(mdlGlobal.gf_SkipEmployeeControl(sSecurity, "10"))
        Assert.True(mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(sSecurity, "10"))
        ' Field 34 set to "0", with the trailing "|" dropped, turns the project-control check to
        ' False for "8".
        bits(34) = "0"
        Assert.False(mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(String.Join("|", bits), "8"))
    End Sub

    <Fact>
    Public Sub SupervisorIsAWebUserAndOthersOnlyWhenTheDatabaseListsThem()
        Dim sUser = "supervisor", sMsg = ""
        ' The supervisor is accepted even though the database cannot be reached, and the name
        ' comes back unchanged. Any other user is refused, with the message filled in.
        Assert.True(mdlGlobal.gf_IsWebUser(sUser, "WS2017E", sMsg, ApiClassWorkFlowTests.Unreachable()))
        Assert.Equal("supervisor", sUser)
        sUser = "jdoe"
        Assert.False(mdlGlobal.gf_IsWebUser(sUser, "WS2017E", sMsg, ApiClassWorkFlowTests.Unreachable()))
        Assert.StartsWith("You are not authorized to use this program.", sMsg)
    End Sub

End Class
