Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
''' <summary>
''' Droped the Project List - Main Object for BQMobileWcfAPI
''' Date- 05/26/2016
''' </summary>
''' <remarks></remarks>
Public Class Project
#Region "Public Properties"

    Private _projid As String = String.Empty
    Public Property ProjID() As String
        Get
            Return _projid
        End Get
        Set(value As String)
            Me._projid = value
        End Set
    End Property
    Private _projName As String = String.Empty
    Public Property ProjName() As String
        Get
            Return _projName
        End Get
        Set(value As String)
            Me._projName = value
        End Set
    End Property
    Private _clientID As String = String.Empty
    Public Property ClientID() As String
        Get
            Return _clientID
        End Get
        Set(value As String)
            Me._clientID = value
        End Set
    End Property
    Private _projStatus As String = String.Empty
    Public Property ProjectStatus() As String
        Get
            Return _projStatus
        End Get
        Set(value As String)
            Me._projStatus = value
        End Set
    End Property
    Private _projStreet As String = String.Empty
    Public Property ProjectStreet() As String
        Get
            Return _projStreet
        End Get
        Set(value As String)
            Me._projStreet = value
        End Set
    End Property
    Private _projZip As String = String.Empty
    Public Property ProjectZip() As String
        Get
            Return _projZip
        End Get
        Set(value As String)
            Me._projZip = value
        End Set
    End Property
    ''' <summary>
    ''' Shared across all Project instances and all calls in the process. GetProject reads this and
    ''' the two strings below, so they must be set before calling it, and a value set for one caller
    ''' stays in effect for every later call until it is changed.
    ''' </summary>
    Private Shared _isSecurityOn As Boolean
    Public Shared Property isSecurityOn() As Boolean
        Get
            Return _isSecurityOn
        End Get
        Set(value As Boolean)
            _isSecurityOn = value
        End Set
    End Property
    ''' <summary>
    ''' Passed with "8" to mdlGlobal.gf_SkipEmployeeControl; the result becomes the time-entry flag
    ''' in GetProject.
    ''' </summary>
    Private Shared _TESecurity As String = String.Empty
    Public Shared Property TESecurity() As String
        Get
            Return _TESecurity
        End Get
        Set(value As String)
            _TESecurity = value
        End Set
    End Property
    ''' <summary>
    ''' Passed with "10" to the same check; the result becomes the expense-log flag in GetProject.
    ''' </summary>
    Private Shared _ELSecurity As String = String.Empty
    Public Shared Property ELSecurity() As String
        Get
            Return _ELSecurity
        End Get
        Set(value As String)
            _ELSecurity = value
        End Set
    End Property

#End Region

#Region "Constructors"

    'default constructor
    Public Sub New()
    End Sub

    'create a class instance for the specified project id
    Public Sub New(projid As String)
        ' Only the ID is set; the other properties keep their empty-string defaults.
        _projid = projid
    End Sub

#End Region

#Region "Functions/Subroutines/Methods"

    'Get an instance of project class based on the parameters passed
    Public Shared Function GetProject(ByVal cnGlobal As SqlClient.SqlConnection, pEmployeeID As String, pLastUpdated As String, pWhereClause As String) As DataTable
        'return datatable object
        Dim dt As DataTable = Nothing

        ' Returns a table of active projects for the employee, or Nothing when an exception is
        ' thrown before the first query result is assigned; failures are logged and never
        ' rethrown.
        Try
            Dim sqlstr As String

            ' Both flags start True, so when isSecurityOn is False no check runs and the
            ' three-part union below is always used.
            Dim isTESecurityOn As Boolean = True
            Dim isELSecurityOn As Boolean = True

            If _isSecurityOn = True Then
                isTESecurityOn = mdlGlobal.gf_SkipEmployeeControl(_TESecurity, "8")
                isELSecurityOn = mdlGlobal.gf_SkipEmployeeControl(_ELSecurity, "10")
            End If

            ' With both flags True the union runs without TOP and ignores pLastUpdated and
            ' pWhereClause; any False flag takes the Else branch instead.
            If isTESecurityOn = True And isELSecurityOn = True Then
                ' Part one: active projects with ProjectControlOff = 0 that have a type-1
                ' ProjectControl row naming this employee. The IS NOT NULL test makes the LEFT
                ' JOIN act as an inner join, and doubled single quotes keep the ID one SQL
                ' literal.
                sqlstr = "SELECT Project.ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip, TEMemoRequired,ELMemoRequired,"
                ' IsTEProj is 1 only when PreventTEEL is 0, and IsELProj is 1 only when PreventEL
                ' is 0; all three parts compute them the same way so UNION can line up their
                ' columns.
                sqlstr += " IsTEProj = CASE WHEN PreventTEEL=0 THEN 1 ELSE 0 END ,  IsELProj = CASE WHEN PreventEL=0 THEN 1 ELSE 0 END,Project.FSExpID "
                sqlstr += " FROM Project LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                sqlstr += " WHERE (ProjectStatus = 'Active') AND ProjectControlOff = 0 "
                sqlstr += " AND (ProjectControl.ProjectID IS NOT NULL) AND (ProjectControl.ControlType=1) AND (ProjectControl.ControlID='" & Replace(pEmployeeID, "'", "''") & "') "

                sqlstr += " UNION "

                sqlstr += " SELECT Project.ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip, TEMemoRequired,ELMemoRequired,"
                sqlstr += " IsTEProj = CASE WHEN PreventTEEL=0 THEN 1 ELSE 0 END ,  IsELProj = CASE WHEN PreventEL=0 THEN 1 ELSE 0 END,Project.FSExpID "
                sqlstr += " FROM Project LEFT JOIN "
                ' Part two: active projects with control on that have no type-1 control row at
                ' all, so they are returned whatever pEmployeeID is.
                sqlstr += " (SELECT ProjectControl.ProjectID FROM ProjectControl WHERE ControlType=1) dProjectControl "
                sqlstr += " ON Project.ProjectID = dProjectControl.ProjectID "
                sqlstr += " WHERE (ProjectStatus = 'Active') AND  (((dProjectControl.ProjectID) Is  Null)) AND ProjectControlOff = 0 "

                sqlstr += " UNION "

                sqlstr += " SELECT Project.ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip, TEMemoRequired,ELMemoRequired, "
                sqlstr += " IsTEProj = CASE WHEN PreventTEEL=0 THEN 1 ELSE 0 END ,  IsELProj = CASE WHEN PreventEL=0 THEN 1 ELSE 0 END,Project.FSExpID "
                ' Part three: active projects with ProjectControlOff = -1, returned without
                ' looking at any control rows.
                sqlstr += " FROM Project WHERE (ProjectStatus = 'Active') AND ProjectControlOff = -1 "

                dt = clsGlobalProc.gf_GetDataTableSQL(sqlstr, cnGlobal)
            Else
                ' The inner query takes the TOP maxNumberOfRecords rows by LastUpdated descending,
                ' and the outer query re-sorts only those by ProjectID; with a limit of 100, the
                ' 100 most recently updated matches come back ordered by ID.
                sqlstr = "SELECT * FROM ("

                sqlstr += "SELECT TOP " & clsGlobalProc.maxNumberOfRecords & " ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip, TEMemoRequired,ELMemoRequired,"

                If isTESecurityOn = True And isELSecurityOn = True Then
                    sqlstr += " 1 AS IsTEProj , 1 AS IsELProj "
                ElseIf isTESecurityOn = False And isELSecurityOn = True Then
                    ' A False flag writes 0 into its column here; the blocks after the first query
                    ' raise it back to 1 for projects the employee has in EmployeeControl.
                    sqlstr += " 0 AS IsTEProj , 1 AS IsELProj "
                ElseIf isTESecurityOn = True And isELSecurityOn = False Then
                    sqlstr += " 1 AS IsTEProj , 0  AS IsELProj "
                ElseIf isTESecurityOn = False And isELSecurityOn = False Then
                    ' With both flags False both columns are 1, but the join added below limits
                    ' the rows to the employee's own type-1 EmployeeControl entries.
                    sqlstr += " 1 AS IsTEProj , 1 AS IsELProj "
                End If

                sqlstr += ",Project.FSExpID "

                sqlstr += "FROM Project "

                If isTESecurityOn = False And isELSecurityOn = False Then
                    sqlstr += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                    sqlstr += "ON Project.ProjectID = EC.ControlID "
                End If

                sqlstr += " WHERE ProjectStatus = 'Active'"

                'LastUpdated
                If pLastUpdated <> "" Then
                    ' Keeps rows changed after the given value or never stamped; the value goes in
                    ' as a quoted string literal, and SQL Server converts it for the comparison.
                    sqlstr += " AND ( (LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL) )"
                End If

                If pWhereClause <> "" Then
                    ' Parentheses keep an OR inside the caller's condition from combining with the
                    ' preceding ANDs.
                    sqlstr += " AND (" & pWhereClause & ")"
                End If

                ' The derived table needs the ProjectTemp alias, and its ORDER BY is accepted only
                ' because the inner SELECT uses TOP.
                sqlstr += " ORDER BY LastUpdated DESC)"
                sqlstr += " ProjectTemp ORDER BY ProjectID ASC;"

                '------------------------------------------------------------------------------------------

                'check the projects from the Time Entry database
                dt = clsGlobalProc.gf_GetDataTableSQL(sqlstr, cnGlobal)

                '--------------------------------------- Expense Log Control --------------------------------------------------------------
                'check the project controls for Expense Log
                If isTESecurityOn = False And isELSecurityOn = True Then
                    ' Time entry False, expense log True: the first query set IsTEProj to 0, so
                    ' this lists the employee's type-1 EmployeeControl projects and sets IsTEProj
                    ' back to 1 on those rows. A listed P1 goes from 0 to 1, while an unlisted P2
                    ' stays 0.
                    sqlstr = "SELECT ProjectID "
                    sqlstr += "FROM Project "


                    sqlstr += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                    sqlstr += "ON Project.ProjectID = EC.ControlID "

                    'LastUpdated
                    If pLastUpdated <> "" Then
                        sqlstr += "WHERE ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
                    End If

                    If pWhereClause <> "" Then
                        ' The caller's condition opens the WHERE clause when no date filter was
                        ' added, and is joined with AND otherwise. With pLastUpdated empty and
                        ' pWhereClause "ClientID='C1'", the query ends WHERE (ClientID='C1');
                        If pLastUpdated = "" Then
                            sqlstr += "WHERE "
                        Else
                            sqlstr += "AND "
                        End If
                        sqlstr += "(" & pWhereClause & ");"
                    End If
                    Dim dtControlSettings As DataTable = clsGlobalProc.gf_GetDataTableSQL(sqlstr, cnGlobal)
                    ' Flags change only when both tables have rows; an empty control list leaves
                    ' the first query's 0 values in place.
                    If dtControlSettings IsNot Nothing And dtControlSettings.Rows.Count > 0 Then
                        If dt IsNot Nothing And dt.Rows.Count > 0 Then
                            For Each dc As Object In dtControlSettings.Rows
                                Dim ProjectID As String = dc("ProjectID")
                                ' In this DataTable.Select filter, doubled quotes keep an ID
                                ' containing an apostrophe inside the literal; only the first
                                ' matching row is updated.
                                Dim projDRs As DataRow() = dt.Select("ProjectID ='" & Replace(ProjectID, "'", "''") & "'")
                                If projDRs IsNot Nothing AndAlso projDRs.Length > 0 Then
                                    projDRs(0)("IsTEProj") = 1
                                    ' AcceptChanges makes the edit the row's original value, so
                                    ' the returned table carries no pending modifications.
                                    projDRs(0).AcceptChanges()
                                End If
                            Next
                            dt.AcceptChanges()
                        End If
                    End If
                End If
                '--------------------------------------------------------------------------------------------------------------------------

                '--------------------------------------- Time Entry Control --------------------------------------------------------------
                'check the project controls for Time Entry
                If isTESecurityOn = True And isELSecurityOn = False Then
                    ' Mirror of the block above for time entry True and expense log False:
                    ' IsELProj is raised from 0 to 1 for the employee's controlled projects.
                    sqlstr = "SELECT ProjectID "
                    sqlstr += "FROM Project "


                    sqlstr += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') EC "
                    sqlstr += "ON Project.ProjectID = EC.ControlID "


                    'LastUpdated
                    If pLastUpdated <> "" Then
                        sqlstr += "WHERE ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
                    End If

                    If pWhereClause <> "" Then
                        If pLastUpdated = "" Then
                            sqlstr += "WHERE "
                        Else
                            sqlstr += "AND "
                        End If
                        sqlstr += "(" & pWhereClause & ");"
                    End If
                    Dim dtControlSettings As DataTable = clsGlobalProc.gf_GetDataTableSQL(sqlstr, cnGlobal)
                    If dtControlSettings IsNot Nothing And dtControlSettings.Rows.Count > 0 Then
                        If dt IsNot Nothing And dt.Rows.Count > 0 Then
                            For Each dc As Object In dtControlSettings.Rows
                                Dim ProjectID As String = dc("ProjectID")
                                Dim projDRs As DataRow() = dt.Select("ProjectID ='" & Replace(ProjectID, "'", "''") & "'")
                                If projDRs IsNot Nothing AndAlso projDRs.Length > 0 Then
                                    projDRs(0)("IsELProj") = 1
                                    projDRs(0).AcceptChanges()
                                End If
                            Next
                            dt.AcceptChanges()
                        End If
                    End If
                End If
                '--------------------------------------------------------------------------------------------------------------------------
            End If

        Catch ex As Exception
            ' Logged and not rethrown; dt keeps whatever was assigned before the failure, which
            ' may be the first query's table without the flag updates.
            clsGlobalProc.gp_LogExceptionHandler(ex, False, "")
        End Try
        'return datatable object
        Return dt
    End Function

#End Region

End Class
