Imports System.Data.SqlClient
Imports Xunit
Imports BQWCFAPIClass

' The service's security strings and its log-in checks (002 mdlGlobal, security group).
Public Class ApiClassSecurityTests

    <Fact>
    Public Sub SecurityStringRightsAndEmployeeControl()
        Dim bits = Enumerable.Repeat("1", 45).ToArray()
        bits(3) = ""
        bits(5) = "0"
        bits(22) = "0"
        Dim sSecurity = String.Join("|", bits) & "|"
        Assert.False(mdlGlobal.GetSecurityElement(sSecurity, 5, 40))
        Assert.True(mdlGlobal.GetSecurityElement(sSecurity, 3, 40))
        Assert.True(mdlGlobal.GetSecurityElement(sSecurity, 6, 40))
        Assert.False(mdlGlobal.GetSecurityElement("|" & sSecurity, 5, 40))
        Assert.True(mdlGlobal.GetSecurityElement("1|0|", 30, 40))
        Assert.False(mdlGlobal.gf_SkipEmployeeControl(sSecurity, "10"))
        Assert.True(mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(sSecurity, "10"))
        bits(34) = "0"
        Assert.False(mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(String.Join("|", bits), "8"))
    End Sub

    <Fact>
    Public Sub LogInRefusedWhenDatabaseCannotBeRead()
        Dim cn As New SqlConnection("Data Source=127.0.0.1,1;Initial Catalog=none;User ID=x;Password=y;Connect Timeout=1")
        Dim sUser = "jdoe", sMsg = ""
        Assert.False(mdlGlobal.gf_IsWebUser(sUser, "WS2017E", sMsg, cn))
        Assert.Equal("jdoe", sUser)
        Assert.NotEqual("", sMsg)
        sMsg = ""
        Assert.False(mdlGlobal.gf_IsValidBQPassword("JDOE", "JDOE", sMsg, cn))
        Assert.NotEqual("", sMsg)
        Assert.False(mdlGlobal.isSecurityOn(cn))
        sMsg = ""
        Assert.False(mdlGlobal.gf_AddWebUser(cn, sMsg, "JDOE", "WS2017E", 10))
        Assert.NotEqual("", sMsg)
    End Sub

End Class
