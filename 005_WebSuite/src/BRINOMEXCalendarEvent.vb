Imports System.Net

''' <summary>
''' The calendar server (Exchange Web Services) that calendar events go to: the company's
''' (EXCHANGE_ settings) or the user's own (CALENDAR_SERVER_ settings, the company's where blank).
''' </summary>
Public Class BRINOMEXCalendarEvent

    ''' <summary>
    ''' Signs in to the calendar server's URL with the stored login, password and domain; "" when
    ''' it answers, else why not.
    ''' </summary>
    Public Shared Function TestConnection(ByVal pCompanySettings As Boolean) As String
        Dim sURL As String = lf_Setting("EXCHANGE_WEB_SERVICE_URL", "CALENDAR_SERVER_URL", pCompanySettings)
        If sURL = "" Then Return "No calendar server URL is set."
        Dim sPassword As String = lf_Setting("EXCHANGE_EMAIL_PASSWORD", "CALENDAR_SERVER_PASSWORD", pCompanySettings)
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            req.Credentials = New NetworkCredential(lf_Setting("EXCHANGE_LOGIN_ID", "CALENDAR_SERVER_LOGIN_ID", pCompanySettings),
                                                    If(sPassword = "", "", DoDecrypt(sPassword)),
                                                    lf_Setting("EXCHANGE_DOMAIN_NAME", "CALENDAR_SERVER_DOMAIN", pCompanySettings))
            req.Timeout = 30000
            req.GetResponse().Close()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Shared Function lf_Setting(ByVal pCompanyKey As String, ByVal pUserKey As String, ByVal pCompanySettings As Boolean) As String
        Dim cn As Object = HttpContext.Current.Session("cnGlobal")
        Dim sValue As String = ""
        If Not pCompanySettings Then sValue = gf_GetSettings(cn, pUserKey, "", True, UCase(HttpContext.Current.Session("gs_UserID") & ""), False) & ""
        If sValue = "" Then sValue = gf_GetSettings(cn, pCompanyKey, "", False, "", False) & ""
        Return sValue.Trim()
    End Function

End Class
