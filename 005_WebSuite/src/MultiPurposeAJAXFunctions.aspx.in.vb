Imports System.Math
Imports System.Data.OleDb
Imports System.Security
Imports System.Web
Imports System.Web.UI.WebControls
Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

    ''' <summary>
    '''  Turns current/navigation to the values passed when link was clicked.
    ''' </summary>
    Private Sub updateTODOSessions(currentEmployeeID As String, currentProjectID As String)
        ' Writes exactly one status word to the response: "projectid_not_found" when the project
        ' is missing from the freshly loaded project table, "success" otherwise, or "failed" if
        ' any step throws.
        Try
            Dim getDataTables As AJAXEngine.GetDataTables
            ' The connection stays the same. Only the database type changes, from MSAccess when
            ' the data provider is "JET" to SQL for every other provider.
            If Session("gs_DataProvider").ToString().ToUpper = "JET" Then
                getDataTables = New AJAXEngine.GetDataTables(CType(Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                getDataTables = New AJAXEngine.GetDataTables(CType(Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
            End If
            ' Both IDs are trimmed here. The lookup further down trims them again, so padded
            ' values from the link still match.
            getDataTables.CurrentEmployeeID = currentEmployeeID.Trim()
            getDataTables.CurrentProjectID = currentProjectID.Trim()
            getDataTables.CurrentUserLoggedIn = Session("gs_UserID")
            ' The project display expression joins ID and name with " |. ". The fallback lookup
            ' below splits on "|." to recover the ID part.
            getDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            ' The session value is used when present. Otherwise the record limit defaults to
            ' 10000.
            If Session("MaximumRecords") IsNot Nothing Then
                getDataTables.MaximumRecords = Session("MaximumRecords")
            Else
                getDataTables.MaximumRecords = 10000
            End If
            getDataTables.GetAllEmployeeData = True
            getDataTables.ProjectControl = Session("UseProjectCtrl")
            ' The BAS and LITE flavors always skip employee control. Other flavors read time-entry
            ' security setting 22 and store it in the session before passing it to the loader.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                getDataTables.SkipEmployeeControl = True
                Session("giTE_SkipEmployeeControl") = True
            Else
                Session("giTE_SkipEmployeeControl") = gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 22)
                getDataTables.SkipEmployeeControl = Session("giTE_SkipEmployeeControl")
            End If
            ' The employee, project and activity tables are all loaded as active records for the
            ' time card page and cached in the session for later AJAX requests.
            Session("TasksEmployeeTableAJAX") = getDataTables.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Session("TasksProjectTableAJAX") = getDataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Session("TasksActivityTableAJAX") = getDataTables.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "", 999, True)
            Dim blnProjectLookupFound As Boolean
            ' The project table is read back from the session entry filled just above.
            Dim dtProjects As DataTable = CType(Me.Context.Session("TasksProjectTableAJAX"), DataTable)
            blnProjectLookupFound = True
            ' A missing or empty project table skips the check, so the result stays "found".
            If dtProjects IsNot Nothing AndAlso dtProjects.Rows.Count > 0 Then
                Try
                    If dtProjects.Columns.Contains("ProjectID") Then
                        ' Exact match on ProjectID. Quotes are doubled so that, for example,
                        ' O'Neil becomes O''Neil inside the filter literal.
                        blnProjectLookupFound = dtProjects.Select("ProjectID = '" & EscapeFilterLiteral(currentProjectID.Trim) & "'").Length > 0
                    Else
                        ' Without a ProjectID column, the text before "|." is used as an ID
                        ' prefix. For example, "P100 |. Main Office" searches ID LIKE 'P100%'.
                        blnProjectLookupFound = dtProjects.Select("ID LIKE '" & EscapeLikeLiteral(Split(currentProjectID, "|.")(0).Trim) & "%'").Length > 0
                    End If
                Catch ex As Exception
                    ' A filter evaluation error is treated as found, so the request still reports
                    ' success.
                    blnProjectLookupFound = True
                Finally
                    dtProjects = Nothing
                End Try
            End If
            If Not blnProjectLookupFound Then
                Response.Write("projectid_not_found")
                Exit Sub
            End If
            Response.Write("success")
        Catch ex As Exception
            Response.Write("failed")
        End Try
    End Sub

    ''' <summary>
    ''' Makes a value usable inside a single-quoted DataTable filter literal by doubling each
    ''' apostrophe.
    ''' </summary>
    Private Shared Function EscapeFilterLiteral(value As String) As String
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Escapes a value for use in a DataTable LIKE pattern. Wildcard and bracket characters are
    ''' wrapped in brackets and apostrophes are doubled, so "A%1'" becomes "A[%]1''".
    ''' </summary>
    Private Shared Function EscapeLikeLiteral(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("["c).Append(c).Append("]"c)
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the active projects (status neither Main nor Inactive) as JSON, ordered by
    ''' ProjectID.
    ''' </summary>
    Private Sub GetProjectListBR()
        Dim sSQL As String = ""
        Dim mDataTable As DataTable = Nothing
        ' Only projects linked through EmployeeControl type 1 are returned, and only when security
        ' is on, employee control is not skipped, and the user is not SUPERVISOR.
        If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            sSQL = "SELECT SelectionFlag, ProjectID, ProjectName, ClientID FROM Project "
            sSQL += " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Project.ProjectID "
            sSQL += " WHERE EmployeeControl.ControlType=1 AND EmployeeControl.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
            sSQL += " AND ProjectStatus <> 'Main' AND ProjectStatus <> 'Inactive'"
            sSQL += " ORDER BY ProjectID;"
        Else
            sSQL = "SELECT SelectionFlag, ProjectID, ProjectName, ClientID FROM Project "
            sSQL += " WHERE ProjectStatus <> 'Main' AND ProjectStatus <> 'Inactive'"
            sSQL += " ORDER BY ProjectID;"
        End If

        ' If the query returns no rows or no table, nothing is written and the response stays
        ' empty.
        mDataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), sSQL, True)
        If mDataTable IsNot Nothing AndAlso mDataTable.Rows.Count > 0 Then
            Context.Response.ContentType = "application/json"
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim data As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(mDataTable)
            For Each val As KeyValuePair(Of String, Object) In data
                ' Each key/value pair is serialized on its own and written back to back.
                Context.Response.Write(js.Serialize(val))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the supplied SQL as-is and streams the rows as JSON in the same format as the project
    ''' list.
    ''' </summary>
    Private Sub fp_GetTypeAheadList(pSearchSQL As String)
        Dim mDataTable As DataTable = Nothing
        mDataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), pSearchSQL, True)
        ' An empty result writes nothing, so the caller receives an empty body.
        If mDataTable IsNot Nothing AndAlso mDataTable.Rows.Count > 0 Then
            Context.Response.ContentType = "application/json"
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim data As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(mDataTable)
            For Each val As KeyValuePair(Of String, Object) In data
                Context.Response.Write(js.Serialize(val))
            Next
        End If
    End Sub

End Class
