' Manages per-user security and logged-in-user bookkeeping for the web app, working through the
' connection and flags held in the ASP.NET session. The security routines read pipe-delimited
' permission strings by group number and clear session flags, or copy one employee's ReportControl
' rows to another. gf_UserLog keeps the BQUsers table of logged-in users per product code, checks
' it against the paid licence count on logon, and trims it on logoff or reset. Most routines
' expect the session to already hold cnGlobal, gs_DataProvider and the other keys they read. They
' also pick their SQL syntax by whether gs_DataProvider is "SQL".
Imports System.Web
Imports System.Web.UI
Imports System.Random


Imports System.Text.RegularExpressions

Imports System.Security.Cryptography

Imports System.Security.Cryptography.X509Certificates

Imports System.Security.Permissions

Imports BQTimeLock2017


Partial Public Module mdlGProc

#Region "Security"

    ''' <summary>
    ''' Replaces the target employee's ReportControl rows with copies of the source employee's, each
    ''' copy getting a new ReportControlID. Returns True without touching the database when the
    ''' source is exactly empty, the target is blank, or both IDs match ignoring case. Returns False
    ''' when any step throws.
    ''' </summary>
    Public Function gf_CopyReportSecurity(pEmpFrom As String, pEmpTo As String) As Boolean
        Try
            If pEmpFrom = "" Or pEmpTo.Trim = "" Or pEmpFrom.ToUpper = pEmpTo.ToUpper Then Return True
            Dim strSQLstring As String
            Dim dtrTempData As OleDb.OleDbDataReader
            Dim cmdTemp As OleDb.OleDbCommand
            ' The SQL provider copies in one server-side INSERT…SELECT, keeping each row's
            ' LastUpdated and generating IDs with NewID().
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                ' The delete runs first, so copying onto an employee who already has rows replaces
                ' them rather than duplicating them.
                strSQLstring$ = "DELETE FROM ReportControl WHERE ReportControl.EmployeeiD = '" & pEmpTo.Replace("'", "''") & "';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLstring$)

                strSQLstring$ = "INSERT INTO ReportControl ( ReportID, EmployeeID, LastUpdated, ReportControlID,SettingName ) "
                strSQLstring$ = strSQLstring & "SELECT ReportControl.ReportID, '" & pEmpTo.Replace("'", "''") & "' AS EmpID, ReportControl.LastUpdated, NewID() AS myGUid,SettingName "
                strSQLstring$ = strSQLstring & "FROM ReportControl "
                strSQLstring$ = strSQLstring & "WHERE EmployeeID = '" & pEmpFrom.Replace("'", "''") & "';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLstring$)
                Return True
            End If

            ' This branch copies row by row through a reader. It writes GUIDs in {guid {...}}
            ' literal form and stamps LastUpdated with the current UTC time instead of the source
            ' value.
            Try
                strSQLstring$ = "DELETE FROM ReportControl WHERE ReportControl.EmployeeiD = '" & pEmpTo.Replace("'", "''") & "';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLstring$)

                strSQLstring$ = "SELECT * FROM ReportControl WHERE EmployeeID = '" & pEmpFrom.Replace("'", "''") & "';"
                cmdTemp = New OleDb.OleDbCommand(strSQLstring, HttpContext.Current.Session("cnGlobal"))
                dtrTempData = cmdTemp.ExecuteReader
                cmdTemp.Dispose()

                While dtrTempData.Read
                    strSQLstring$ = "INSERT INTO ReportControl ( ReportID, EmployeeID,SettingName, LastUpdated, ReportControlID ) VALUES("
                    strSQLstring$ = strSQLstring$ & "{guid {" & dtrTempData("ReportID").ToString & "}}, "
                    strSQLstring$ = strSQLstring$ & "'" & pEmpTo.Replace("'", "''") & "', "
                    strSQLstring$ = strSQLstring$ & "'" & dtrTempData("SettingName").ToString.Replace("'", "''") & "', "
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                        strSQLstring$ = strSQLstring$ & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "', "
                    Else
                        strSQLstring$ = strSQLstring & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ", "
                    End If
                    strSQLstring$ = strSQLstring$ & "{guid {" & Guid.NewGuid.ToString & "}});"
                    ' gf_ExecuteQuery logs a failed insert and gives -1; the copy then ends as False.
                    If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQLstring$) = -1 Then Throw New Exception("ReportControl row not copied.")
                End While
                dtrTempData.Close()

                Return True
            Catch ex As Exception
                ' Closes the reader after a failed insert so the shared session connection is not
                ' left with an open reader.
                If Not dtrTempData.IsClosed Then dtrTempData.Close()
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reads four permission groups (23, 8, 13 and 10) for UID. It sets a session flag to False
    ''' when the matching field is 0. It never sets any flag to True, so callers must set the
    ''' defaults first. With no Return statement, the result is always the default False.
    ''' </summary>
    Public Function gp_getOtherUserSecurity(UID As String) As Boolean
        Dim vSec$
        Dim vSecs() As String
        vSec$ = gf_GetSecuritySettings(23, UID, HttpContext.Current.Session("cnGlobal"), True, False)
        ' Fills empty fields between pipes with 1, so a missing value counts as allowed. Replace
        ' works on non-overlapping matches, so "0|||1" becomes "0|1||1" after one pass. Three
        ' passes fill runs of up to seven adjacent empty fields.
        vSec$ = vSec$.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        vSecs$ = Split(vSec$, "|")
        ' The string field is compared with the number 0 by VB conversion. Group 23 must give at
        ' least three fields, or the index on field 2 throws.
        If vSecs$(0) = 0 Then HttpContext.Current.Session("giTimerAllowRun") = False
        If vSecs$(2) = 0 Then HttpContext.Current.Session("giAllowMutipleTimer") = False
        Erase vSecs

        'fix: -30123 
        vSec$ = gf_GetSecuritySettings(8, UID, HttpContext.Current.Session("cnGlobal"), True, False)
        vSec$ = vSec$.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        vSecs$ = Split(vSec$, "|")
        If vSecs$(0) = 0 Then HttpContext.Current.Session("giAllowToUseTC") = False
        Erase vSecs

        '-30069
        vSec$ = gf_GetSecuritySettings(13, UID, HttpContext.Current.Session("cnGlobal"), True, False)
        vSec$ = vSec$.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        vSecs$ = Split(vSec$, "|")
        If vSecs$(0) = 0 Then HttpContext.Current.Session("AllowRead_IR") = False
        Erase vSecs

        '-1073765820-
        vSec$ = gf_GetSecuritySettings(10, UID, HttpContext.Current.Session("cnGlobal"), True, False)
        vSec$ = vSec$.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        vSecs$ = Split(vSec$, "|")
        If vSecs$(0) = 0 Then HttpContext.Current.Session("giAllowToUseEL") = False


    End Function
    ''' <summary>
    ''' Reads permission group 20 and applies it only when gb_SecurityOn is True. A "0" in field 0
    ''' clears SYS_AllowRead, and a "0" in field 1 clears SYS_AllowUpdate. Flags are only ever
    ''' cleared, and the function returns the default False.
    ''' </summary>
    Public Function gf_GetSystemSettingUserSecurity(UID As String) As Boolean
        Dim vSec$
        Dim vSecs() As String

        vSec$ = gf_GetSecuritySettings(20, UID, HttpContext.Current.Session("cnGlobal"), True, False)
        vSec$ = vSec$.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        vSecs$ = Split(vSec$, "|")

        ' vSecs$(1) :view
        If HttpContext.Current.Session("gb_SecurityOn") = True Then
            ' These compare against the string "0", so a field filled in as 1 or holding any other
            ' text leaves the flag untouched.
            If vSecs$(0) = "0" Then
                HttpContext.Current.Session("SYS_AllowRead") = False
            End If
            If vSecs$(1) = "0" Then
                HttpContext.Current.Session("SYS_AllowUpdate") = False
            End If

        End If

    End Function

#End Region

#Region "GP Procs"
    ''' <summary>
    ''' Returns True only when a stored access token exists and its stored expiry is still in the
    ''' future, in UTC.
    ''' </summary>
    Public Function gf_showQBOnlineBlueDotMenu() As Boolean
        Try
            Dim accessToken As String = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "QBONLINE_ACCESSTOKEN", "", False, "", False)
            ' The default expiry is one day in the past, so a missing expiry setting gives False.
            ' An expiry that cannot convert to Date throws into the Catch, which also yields the
            ' default False.
            Dim tokenExpiry As Date = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "QBONLINE_TOKENEXPIRY", CStr(Date.UtcNow.AddDays(-1)), False, "", False)

            If accessToken <> "" AndAlso tokenExpiry > Date.UtcNow Then
                Return True
            End If

            Return False
        Catch ex As Exception
            'do nothing!
        End Try
    End Function
    ''' <summary>
    ''' Records logon, logoff or reset of empID in BQUsers, keyed by the session's ProdCode in Misc1
    ''' and the client IP in Misc2. A blank empID returns False with no database access. Any fAction
    ''' other than LOGON, LOGOFF or RESET, in any letter case, also returns False.
    ''' </summary>
    Public Function gf_UserLog(empID As String, fAction As String) As Boolean
        Dim strSQL$ = ""
        Dim vStatus As Boolean = False
        Dim vTotal As Int16 = 0
        ' Cleared first, so after the call gsMessage holds only this call's licence message, or
        ' nothing.
        HttpContext.Current.Session("gsMessage") = ""

        If empID.Trim <> "" Then
            '	trim the BQUsers table when logging off in case people do not log off properly
            Select Case fAction.ToUpper
                Case "LOGON"
                    ' When more employees are marked as web users than licences were paid for,
                    ' outside evaluation mode, only the SUPERVISOR account may log on.
                    If HttpContext.Current.Session("giBQWebUsers") > HttpContext.Current.Session("gvi_NumOfPaidWebUsers") And HttpContext.Current.Session("InEvalMode") = False Then

                        HttpContext.Current.Session("gsMessage") = " Number of purchased licenses = " & CStr(HttpContext.Current.Session("gvi_NumOfPaidWebUsers")) & "<br>"

                        HttpContext.Current.Session("gsMessage") += " Number of Employees marked as Web Users = " & CStr(HttpContext.Current.Session("giBQWebUsers")) & "<br>"
                        HttpContext.Current.Session("gsMessage") += " If you like to purchase additional licenses, please contact"
                        HttpContext.Current.Session("gsMessage") += " Contoso Sales department at 555-0100 or sales@contoso.example.<br><br>"
                        HttpContext.Current.Session("gsMessage") += " In case you like to continue with purchased licenses, please login using <b>supervisor</b> account<br>"
                        HttpContext.Current.Session("gsMessage") += " and from Settings- Manage Web Users screen remove some of the Web Users to match the number of purchased licenses."
                        If empID.Trim.ToUpper = "SUPERVISOR" Then
                            vStatus = True
                        Else
                            vStatus = False
                        End If
                    Else
                        Try
                            If HttpContext.Current.Session("gs_ClientIPAddress") <> "" Then
                                Dim vClientIPAddress As String = gf_CleanString(HttpContext.Current.Session("gs_ClientIPAddress"))
                                ' Removes this employee's earlier row from the same IP before
                                ' counting. A repeated logon from one address then does not count
                                ' twice.
                                strSQL$ = "DELETE FROM BQUsers WHERE (BQUsers.Misc1='" & HttpContext.Current.Session("ProdCode") & "') AND (BQUsers.Misc2='" & vClientIPAddress & "') AND (BQUsers.EmployeeID='" & empID.ToUpper.Replace("'", "''") & "');"
                                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL$)
                            End If

                            strSQL$ = "SELECT COUNT(*) FROM BQUsers WHERE Misc1='" & HttpContext.Current.Session("ProdCode") & "'"
                            Dim vTemp As String = gf_ExecuteQueryScalar(strSQL$, HttpContext.Current.Session("cnGlobal"))

                            If Not String.IsNullOrEmpty(vTemp) Then
                                ' CShort throws above 32767. The Catch turns that into a logged
                                ' failure and returns False.
                                vTotal = CShort(vTemp)
                            Else
                                vTotal = 0
                            End If

                            ' Refusal needs a strict excess: with 5 paid licences and 6 rows
                            ' counted, logon is refused. Exit Select leaves vStatus False and
                            ' skips the insert.
                            If vTotal > HttpContext.Current.Session("gvi_NumOfPaidWebUsers") And HttpContext.Current.Session("InEvalMode") = False Then
                                HttpContext.Current.Session("gsMessage") = " Number of purchased licenses = " & CStr(HttpContext.Current.Session("gvi_NumOfPaidWebUsers")) & "<br>"
                                HttpContext.Current.Session("gsMessage") += " Number of users currently logged = " & vTotal & "<br>"
                                HttpContext.Current.Session("gsMessage") += " If you like to purchase additional licenses, please contact <br>"
                                HttpContext.Current.Session("gsMessage") += " Contoso Sales department at 555-0100 or sales@contoso.example .  <br>"
                                Exit Select
                            End If

                            Dim vNow As String
                            vNow = gf_GetDecimalDate(Now)
                            ' LoginTime is written as an ISO date string for the SQL provider and
                            ' as a decimal date otherwise.
                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                ' 2021-09-15: fqb-17 need to log the IP address to BQUserTable
                                strSQL$ = "INSERT INTO BQUsers (Misc1,Misc2,LoginTime,EmployeeID, UserID) VALUES('" & HttpContext.Current.Session("ProdCode") & "','" & Replace(CStr(HttpContext.Current.Session("gs_ClientIPAddress")), "'", "''") & "','" & gf_ConvertDateToISOFormat(Now) & "','" & empID.ToUpper.Replace("'", "''") & "','{" & System.Guid.NewGuid.ToString & "}');"

                            Else
                                strSQL$ = "INSERT INTO BQUsers (Misc1,Misc2,LoginTime,EmployeeID, UserID) VALUES('" & HttpContext.Current.Session("ProdCode") & "','" & Replace(CStr(HttpContext.Current.Session("gs_ClientIPAddress")), "'", "''") & "'," & vNow & ",'" & empID.ToUpper.Replace("'", "''") & "','{" & System.Guid.NewGuid.ToString & "}');"
                            End If
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL$)

                            vStatus = True
                        Catch ex As Exception
                            vStatus = False
                            gp_LogExceptionHandler(ex, False, "")
                        End Try
                    End If


                Case "LOGOFF"
                    ' Logoff removes every row for this employee and product, whatever the IP.
                    strSQL$ = "DELETE FROM BQUsers WHERE (EmployeeID='" & empID.ToUpper.Replace("'", "''") & "') "
                    strSQL$ += "AND (Misc1 = '" & HttpContext.Current.Session("ProdCode") & "')"
                    Try
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL$)
                        vStatus = True
                    Catch ex As Exception
                        vStatus = False
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                    Try
                        '   remove all second deleted more than 2 days
                        Dim vDate As Date = DateAdd(DateInterval.Day, -2, Now)
                        ' This purge has no Misc1 filter, so it removes rows older than two days
                        ' for every product. Its date literal follows the provider: a decimal date
                        ' for SQL, or a #…# US-format date otherwise.
                        If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                            strSQL$ = "DELETE FROM BQUsers WHERE LoginTime < " & gf_GetDecimalDate(vDate) & ";"
                        Else
                            strSQL$ = "DELETE FROM BQUsers WHERE LoginTime < #" & MakeUSDATE(vDate, False) & "#;"
                        End If

                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL$)
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try

                Case "RESET"
                    ' Reset clears all logged-in users for the current product code only. Unlike
                    ' the other cases, a failure here is not logged.
                    strSQL$ = "DELETE FROM BQUsers WHERE Misc1 = '" & HttpContext.Current.Session("ProdCode") & "'"
                    Try
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL$)
                        vStatus = True
                    Catch ex As Exception
                        vStatus = False
                    End Try
            End Select
        End If

        Return vStatus
    End Function
#End Region
    ''' <summary>
    ''' Turns blank or whitespace-only values into DBNull for database parameters and trims
    ''' everything else into a string. pValue must not be Nothing, since ToString is called on it
    ''' directly.
    ''' </summary>
    Public Function gf_ValidateConstraints(pValue As Object, Optional pDataType As String = "String") As Object
        If pValue.ToString.Trim = "" Then Return DBNull.Value
        Return pValue.ToString.Trim
    End Function
End Module
