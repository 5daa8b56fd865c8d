Imports System.Web
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports BQA.CLS.clsData
Imports System.Web.Security.AntiXss

Partial Public Module mdlGProc

    ''' <summary>
    ''' Returns True only when every check passes and the logon was logged or the session is in
    ''' evaluation mode; the helper checks put their reason in RtnStatusMsg.
    ''' </summary>
    Public Function gf_LoginValidateCode(ByVal pUserID As String, ByVal pPassword As String, Optional ByRef RtnEvalMsg As String = "", Optional ByRef RtnStatusMsg As String = "") As Boolean
        HttpContext.Current.Session("gs_ClientIPAddress") = gf_GetClientIPAddress()

        'MM-584 - Allow Offline user against BQP database.
        'Generate it here.
        HttpContext.Current.Session("ID") = HttpContext.Current.Session.SessionID

        gp_cnGlobal(True)
        ' The closing date and save/update message setting, as the log-in reads them.
        gp_GetCompanySessionSettings()

        'Check to see if the Enterprise version checks out with a valid licence number
        If InStr(1, HttpContext.Current.Session("gs_ConnectString").ToString(), "SQLOLEDB") <> 0 And UCase(HttpContext.Current.Session("ProdCode")) = "REG" Then
            HttpContext.Current.Response.Write("<P><P><U><Center><B><FONT Face= 'Arial' color ='darkBlue' size=4 >Invalid " + HttpContext.Current.Session("gs_MyProductName") + " Enterprise License Number" & _
                                  "</B><br><P></U><P><FONT Face= 'Arial' color ='black' size=3 >You don't have a valid License for " + HttpContext.Current.Session("gs_MyProductName") + " Enterprise version.<br>To purchase License for Enterprise version please call BRINOMEX Software Inc." & _
                                  "<BR> <P>")
            ' The connect string and cnGlobal are cleared so later requests in this session cannot
            ' reuse the connection.
            HttpContext.Current.Session("gs_ConnectString") = ""
            HttpContext.Current.Session("cnGlobal") = Nothing
            ' Response.End aborts the request thread, so the Return below normally never runs.
            HttpContext.Current.Response.End()
            Return False
        End If

        Dim sSql As String = "SELECT Miscellaneous.VersionNum FROM Miscellaneous;"
        Dim sVersion As String = gf_ExecuteQueryScalar(sSql, HttpContext.Current.Session("cnGlobal"))

        ' Only version 18.00 is accepted, but an empty result also passes, so a missing
        ' Miscellaneous row does not block sign-in.
        If (sVersion <> "18.00" AndAlso sVersion <> "") Then
            Dim sbDBVersionChangeMessage As String = ""
            sbDBVersionChangeMessage = "The system has detected that your database needs "
            sbDBVersionChangeMessage = sbDBVersionChangeMessage & "to be updated to the current version.\n"
            sbDBVersionChangeMessage = sbDBVersionChangeMessage & "System cannot open this file unless the file is updated.\n\n"
            sbDBVersionChangeMessage = sbDBVersionChangeMessage & "Please contact your system administrator."

            Alert.Show(sbDBVersionChangeMessage, "alert", False, "MID", "Information")
            Return False
        End If

        'Readcheck to see if security is on
        HttpContext.Current.Session("gb_SecurityOn") = False

        If gf_IsLicencedCopy(RtnEvalMsg, RtnStatusMsg) = False Then
            Return False
        End If

        ' The user ID and password are trimmed, so leading and trailing spaces are ignored.
        If Not gf_IsWebUser(pUserID.Trim(), RtnStatusMsg) Then
            Return False
        End If

        If Not gf_IsValidBQPassword(pUserID.Trim(), pPassword.Trim(), RtnStatusMsg) Then
            Return False
        End If

        gp_SetSecuritySessionVariables()
        If (HttpContext.Current.Session("gb_SecurityOn") = True) Then
            gp_GetMainSecurity(HttpContext.Current.Session("gs_UserID").ToString())
            gp_GetStandardReportsSecurity(HttpContext.Current.Session("gs_UserID").ToString())
            gp_getOtherUserSecurity(HttpContext.Current.Session("gs_UserID").ToString())
            gf_GetSystemSettingUserSecurity(HttpContext.Current.Session("gs_UserID").ToString())
        End If
        gp_GetWebiSettings()

        gp_SetDecFormat()

        'Custom label for activities
        gp_GetCustomLabels()
        gp_GetCustomActivities()

        Dim LogEnabled As Boolean = False
        ' If the logon log fails outside evaluation mode, the user is still rejected at the end,
        ' even though the account tables below are updated.
        LogEnabled = (gf_UserLog(HttpContext.Current.Session("gs_UserID"), "LOGON") Or HttpContext.Current.Session("InEvalMode"))
        Try
            ' A failure while closing is ignored so sign-in continues.
            HttpContext.Current.Session("cnGlobal").Close()
        Catch
        End Try

        'Chained function to update account type field introduced in 18.0
        'AccountTypeList() datagrid get populated alphabetically
        'The changes here insert the AccountTypeDisplayOrder value into the table map
        gp_DBUpdateAccountTypeDisplayOrder()

        'Enables MobileTime to assume the new AccountType ID codes and IsBillable Flag
        'so html table selections don't break and still work
        gp_DBInsertAccountMappingTable()

        'Added for BMSR 3581 - Negative Retainer
        gp_DBSetLegacyPaymentFlag()

        If LogEnabled Then
            'set here for compatibility with other products
            Try
                ' Errors while writing the event log are swallowed so they cannot fail a valid
                ' sign-in.
                WriteToEventLogFile(
                    sUserID:=HttpContext.Current.Session("gs_UserID").ToString,
                    sType:="Login",
                    sDescription:="Logged In",
                    sExtra:=Trim(CStr(HttpContext.Current.Session("gs_CoName") & "")) & " -- " & My.Request.PhysicalApplicationPath & " (" & HttpContext.Current.Session("gs_UserID").ToString & ")"
                    )
            Catch ex As Exception

            End Try

            Return True
        Else
            RtnStatusMsg = HttpContext.Current.Session("gsMessage")
            ' The stored credentials are cleared so the session is not left signed in.
            HttpContext.Current.Session("gs_UserID") = ""
            HttpContext.Current.Session("gs_UserPassword") = ""
            Return False
        End If
    End Function

    Public Function gf_ValidateViewState(ByVal pUserID As String, ByVal pPassword As String) As Boolean
        ' In Visual Basic, Nothing also equals "", so a missing user ID is rejected before any
        ' settings load.
        If pUserID = "" Then
            Return False
        End If

        gp_LoadApplicationSettings()

        If gf_LoginValidateCode(pUserID, pPassword) Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
