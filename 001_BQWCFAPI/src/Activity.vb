Imports System.Data.SqlClient

''' <summary>
''' The activity list of the service (GetActivityList), in the pattern of the library's Project and
''' Expense: the caller sets the shared security state before GetActivity.
''' </summary>
Public Class Activity
    Public Shared Property isSecurityOn As Boolean
    ''' <summary>The employee's time entry security string (module 8).</summary>
    Public Shared Property TESecurity As String = ""

    ''' <summary>
    ''' Active activities, at most maxNumberOfRecords, changed after pLastUpdated when given and
    ''' matching pWhereClause: under employee control the employee's own (control type 2), and with
    ''' project control on top of it also the project's; without employee control the project's when
    ''' the project controls activities, else all. Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetActivity(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pProjectID As String, ByVal pWhereClause As String) As DataTable
        Try
            Dim bSkipEmployeeControl As Boolean = Not isSecurityOn OrElse mdlGlobal.gf_SkipEmployeeControl(TESecurity, "8")
            Dim sSQL As String = "SELECT * FROM (SELECT TOP " & clsGlobalProc.maxNumberOfRecords & " ActivityID, ActivityDescription, ActivityBillable, AC_Memo FROM Activity WHERE IsInActive = 0"
            If Not bSkipEmployeeControl Then sSQL &= " AND ActivityID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 2 AND EmployeeID = @EmployeeID)"
            If If(bSkipEmployeeControl, pProjectID <> "" AndAlso mdlGlobal.gf_IsProjectControlOn(pProjectID, pEmployeeID, 2, cnGlobal),
                  mdlGlobal.gf_ProjectControlOnTopOfEmployeeControl(TESecurity, "8") AndAlso mdlGlobal.gf_GetProjectCtrlItems(2, pProjectID & "", cnGlobal) <> "") Then
                sSQL &= " AND ActivityID IN (SELECT ControlID FROM ProjectControl WHERE ControlType = 2 AND ProjectID = @ProjectID)"
            End If
            If pLastUpdated <> "" Then sSQL &= " AND (LastUpdated > @LastUpdated OR LastUpdated IS NULL)"
            If pWhereClause <> "" Then sSQL &= " AND (" & pWhereClause & ")"
            sSQL &= " ORDER BY LastUpdated DESC) ActTemp ORDER BY ActivityID ASC;"
            Using da As New SqlDataAdapter(sSQL, cnGlobal)
                da.SelectCommand.Parameters.AddWithValue("@EmployeeID", pEmployeeID & "")
                da.SelectCommand.Parameters.AddWithValue("@ProjectID", pProjectID & "")
                da.SelectCommand.Parameters.AddWithValue("@LastUpdated", pLastUpdated & "")
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        Catch ex As Exception
            mdlGlobal.gp_LogExceptionHandler(ex, False, "GetActivity " & pEmployeeID)
            Return Nothing
        End Try
    End Function
End Class
