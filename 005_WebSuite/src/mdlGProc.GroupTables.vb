' Adds the record identified by pID to every group flagged as including all members, and loads
' per-session web settings. gp_UpdateGroupTables picks the group table from pGroupTable, reads the
' IDs of groups with IncludesAll = -1, and inserts one detail row per group with a fresh GUID key
' and the current UTC time. gp_GetWebiSettings reads settings and the user's role through the
' OleDbConnection kept in Session("cnGlobal"), so that connection and Session("gs_UserID") must be
' set before it runs.
Imports System.Data.OleDb
Imports System.Web
Imports System.Math

Partial Public Module mdlGProc

    '================================================================================================================================
    Public Sub gp_UpdateGroupTables(ByRef pcnGlobal As OleDbConnection, ByVal pID As String, ByVal pGroupTable As String, ByVal pDataProvider As String, Optional ByVal pType As String = "")
        Dim strSQL As String
        Dim rsTemp As DataTable
        Dim i As Integer

        ' A blank or whitespace-only ID or table name jumps straight to the exit label, outside
        ' the Try, so nothing is inserted or logged.
        If pID.Trim = "" Then GoTo gp_UpdateGroupTables_Exit
        If pGroupTable.Trim = "" Then GoTo gp_UpdateGroupTables_Exit

        Try
            ' A "DELETE" call does nothing here. Every other pType, including the empty default,
            ' goes on to the inserts.
            Select Case pType
                Case "DELETE"
                    GoTo gp_UpdateGroupTables_Exit
            End Select
            ' The match is case-sensitive. A table name with no Case falls through and inserts
            ' nothing.
            Select Case pGroupTable
                Case "Activity"

                    ' -1 is the Boolean True value stored by Access and VB, so only groups marked
                    ' as including all members are returned.
                    strSQL = "SELECT AGID FROM ActivityGroup WHERE IncludesAll =-1;"
                    rsTemp = gf_GetDataTable(pcnGlobal, strSQL, 0, 0, 0, True)
                    ' A Nothing result or an empty table means there are no groups to join, and no
                    ' insert runs.
                    If Not rsTemp Is Nothing Then
                        If rsTemp.Rows.Count > 0 Then
                            For i = 0 To rsTemp.Rows.Count - 1
                                strSQL = "INSERT INTO ActivityGroupDetail(AGDetailID, ActivityID,AGID,LastUpdated)"
                                ' The provider check ignores case. Any value other than "SQL" is
                                ' treated as Access, which needs the date wrapped in # instead of
                                ' quotes.
                                If pDataProvider.ToUpper = "SQL" Then
                                    ' The key is a new GUID wrapped in braces. Quotes in pID are
                                    ' doubled so the literal stays valid; for example O'Neil
                                    ' becomes 'O''Neil'. The timestamp is local Now converted to
                                    ' UTC.
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("AGID") & "','" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
                                Else
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("AGID") & "',#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
                                End If
                                ' Each group gets its own statement. If one fails, the rows
                                ' already inserted stay, control moves to the Catch, and the
                                ' remaining groups are skipped.
                                gf_ExecuteQuery(pcnGlobal, strSQL)
                            Next
                        End If
                    End If

                Case "Expense"

                    ' Same pattern as Activity, but it writes ExpID into ExpenseGroupDetail.
                    strSQL = "SELECT XGID FROM ExpenseGroup WHERE IncludesAll =-1;"
                    rsTemp = gf_GetDataTable(pcnGlobal, strSQL, 0, 0, 0, True)
                    If Not rsTemp Is Nothing Then
                        If rsTemp.Rows.Count > 0 Then
                            For i = 0 To rsTemp.Rows.Count - 1
                                strSQL = "INSERT INTO ExpenseGroupDetail(XGDetailID, ExpID, XGID, LastUpdated)"
                                If pDataProvider.ToUpper = "SQL" Then
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("XGID") & "','" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
                                Else
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("XGID") & "',#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
                                End If
                                gf_ExecuteQuery(pcnGlobal, strSQL)
                            Next
                        End If
                    End If

                ' Employees and vendors share EmployeeGroup and EmployeeGroupDetail. Only the
                ' IsVendorGroup filter tells the two apart.
                Case "Employee", "Vendor"

                    If pGroupTable = "Employee" Then
                        ' Under SQL comparison rules a NULL IsVendorGroup fails both "<> -1" and
                        ' "= -1". A group whose flag is NULL is therefore never auto-joined by
                        ' employees or by vendors.
                        strSQL = "SELECT EGID FROM EmployeeGroup WHERE IncludesAll =-1 AND IsVendorGroup <> -1;"
                    Else
                        strSQL = "SELECT EGID FROM EmployeeGroup WHERE IncludesAll =-1 AND IsVendorGroup = -1;"
                    End If

                    rsTemp = gf_GetDataTable(pcnGlobal, strSQL, 0, 0, 0, True)
                    If Not rsTemp Is Nothing Then
                        If rsTemp.Rows.Count > 0 Then
                            For i = 0 To rsTemp.Rows.Count - 1
                                strSQL = "INSERT INTO EmployeeGroupDetail(EGDetailID, EmployeeID, EGID, LastUpdated)"
                                If pDataProvider.ToUpper = "SQL" Then
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("EGID") & "','" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
                                Else
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("EGID") & "',#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
                                End If
                                gf_ExecuteQuery(pcnGlobal, strSQL)
                            Next
                        End If
                    End If

                Case "Client"

                    ' Same insert pattern, writing ClientID against ClientGroup.
                    strSQL = "SELECT CGID FROM ClientGroup WHERE IncludesAll =-1;"
                    rsTemp = gf_GetDataTable(pcnGlobal, strSQL, 0, 0, 0, True)
                    If Not rsTemp Is Nothing Then
                        If rsTemp.Rows.Count > 0 Then
                            For i = 0 To rsTemp.Rows.Count - 1
                                strSQL = "INSERT INTO ClientGroupDetail(CGDetailID, ClientID, CGID, LastUpdated)"
                                If pDataProvider.ToUpper = "SQL" Then
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("CGID") & "','" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
                                Else
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("CGID") & "',#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
                                End If
                                gf_ExecuteQuery(pcnGlobal, strSQL)
                            Next
                        End If
                    End If

                Case "Project"

                    ' Same insert pattern, writing ProjectID against ProjectGroup.
                    strSQL = "SELECT PGID FROM ProjectGroup WHERE IncludesAll =-1;"
                    rsTemp = gf_GetDataTable(pcnGlobal, strSQL, 0, 0, 0, True)
                    If Not rsTemp Is Nothing Then
                        If rsTemp.Rows.Count > 0 Then
                            For i = 0 To rsTemp.Rows.Count - 1
                                strSQL = "INSERT INTO ProjectGroupDetail(PGDetailID, ProjectID, PGID, LastUpdated)"
                                If pDataProvider.ToUpper = "SQL" Then
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("PGID") & "','" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "');"
                                Else
                                    strSQL += " VALUES ('{" & System.Guid.NewGuid.ToString & "}','" & pID.Replace("'", "''") & "','" & rsTemp.Rows(i).Item("PGID") & "',#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#);"
                                End If
                                gf_ExecuteQuery(pcnGlobal, strSQL)
                            Next
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller gets no sign that some or
            ' all inserts failed.
            gp_LogExceptionHandler(ex, False, "")
        End Try
' Both early validation exits and the "DELETE" case land here.
gp_UpdateGroupTables_Exit:
    End Sub

    '======================================================================================
    Sub gp_GetWebiSettings()

        'Get the current max limit from settings
        gp_GetLastInvNum(HttpContext.Current.Session, -1)
        ' Each setting is read over the session connection and cached in Session for later pages.
        ' If Session("cnGlobal") holds an object that is not an OleDbConnection, DirectCast
        ' throws.
        HttpContext.Current.Session("MaximumRecords") = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "MAX_RECORDS", "3000", False, "", False)

        'Defaults for Time Sheets
        HttpContext.Current.Session("gs_DefaultGENVAC") = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_VAC", "GEN:VAC", False, "", False)
        HttpContext.Current.Session("gs_DefaultGENSICK") = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_SICK", "GEN:SICK", False, "", False)
        HttpContext.Current.Session("gs_DefaultGENHOL") = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_HOL", "GEN:HOL", False, "", False)
        HttpContext.Current.Session("gs_DefaultGENCOMP") = gf_GetSettings(DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ACTIVITY_COMP", "GEN:COMP", False, "", False)

        ' The role is reset to "0" first, so an exception during the lookup leaves the session
        ' with "0" and not a role from an earlier user.
        HttpContext.Current.Session("EmployeeRole") = "0"
        ' Quotes in the user ID are doubled before it is placed into the literal.
        Dim strSQL As String = "SELECT EmpRole FROM Employee WHERE EmployeeID = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "';"
        Dim strTemp As String = gf_ExecuteQueryScalar(strSQL, DirectCast(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
        ' A blank result, from an empty role column for example, keeps the role at "0".
        If Not strTemp.Trim = "" Then
            HttpContext.Current.Session("EmployeeRole") = strTemp
        Else
            HttpContext.Current.Session("EmployeeRole") = "0"
        End If

        ' The vendor flag is cached alongside the role so later pages can read it without another
        ' lookup.
        HttpContext.Current.Session("gs_IsLoggedInUserVendor") = gf_IsLoggedInUserVendor()

    End Sub

End Module
