Imports WebSuite.BQAccounting2017
Imports System.Data
Imports System.Web.Security
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.HttpResponse

Partial Public Class br
    Inherits BasePage

#Region " Page Variables "

    ''' <summary>
    ''' Separator between the saved display fields. fp_GetLastUserInfo splits on the same string, so
    ''' a text box value that contains it would shift every later field.
    ''' </summary>
    Const ciDoublePipe As String = " .| "
#End Region

#Region " Page Events "

#End Region

#Region " Global Declarations "


	Private Function ff_Build_DataTables(ByVal pTableName As String) As DataTable

        '----------------------------------------------------------
		'   PURPOSE: 	Returns data tables of the given table name 
		'   PARAMETERS: ByVal pTableName As String
		'  RETURNING: 	DataTable
		'     CRDATE:	7/5/06
		'----------------------------------------------------------
		Dim lsSQL As String = String.Empty
		Dim loDataTable As New DataTable

        '-----------------------------------------------------
        'START Standard Code to Make this function work
        '-----------------------------------------------------

        'Get whether or not to Filter the Connection
        Dim lbUseFilters As Boolean = chkFilters.Checked
        Dim lsCurrentUserEmployeeID As String = UCase(Session("gs_UserID"))

        'Get maximum records to return in data table
        Dim liMaxRecordCount As Int32 = Session("MaximumRecords")
        Dim cnCAS As System.Data.OleDb.OleDbConnection = Session("cnGlobal")
        Dim lsDataProvider As String = UCase(Session("gs_DataProvider"))
        '-----------------------------------------------------
        'END Standard code to make this function work
        '-----------------------------------------------------

        'Gets the appropriate table ready so that different tables can be used based
        'on the parameters sent

        Select Case pTableName

            Case "ProjectManager"

                ' Every list row is one ID column shaped as "key |. name", with the key first.
                lsSQL = "SELECT EmployeeID + ' |. ' + EmpFName + ' ' + EmpLName as ID FROM Employee "

                'Exclude subcontractors
                lsSQL = lsSQL + "WHERE IsSub=0 "

                'Filte Employees based on EMPLOYEE filters'
                If Session("gs_EmpFilter") <> "" Then
                    ' lsSQL already ends with "WHERE IsSub=0 ", so the saved employee filter is
                    ' appended as is and must start with its own joining keyword.
                    Dim lsEmpFilter As String = (Session("gs_EmpFilter") & "")
                    'Remove table names from EmpFilter
                    lsEmpFilter = lsEmpFilter.Replace("ExpenseLog.", "")
                    ' Only the Employee table is queried here, so ExpenseLog. and TimeEntry.
                    ' prefixes in the saved filter are stripped.
                    lsEmpFilter = lsEmpFilter.Replace("TimeEntry.", "")
                    lsSQL += lsEmpFilter
                End If

                'If the user's filters matter ...
                If lbUseFilters Then
                    'Get the types of entities that can be filtered
                    Session("fs_EmployeeFilterList") = gf_GetSettings(cnCAS, "EMP_FILTERS", "", True, lsCurrentUserEmployeeID, False)
                    'Apply the Filters
                    If Session("fs_EmployeeFilterList") <> "" Then
                        lsSQL += ("AND (EmployeeID IN(" & Session("fs_EmployeeFilterList") & ")) ")
                    End If
                End If

                'Get the employees that the security allows this person to see if on the list ...
                If Session("AllowBillOtherMgrs_BR") = False Then lsSQL += " AND EmployeeID = '" & Session("gs_UserID").ToString.Replace("'", "''") & "' "

                'Allow sorting of the list by setting the orderby with a session variable 
                If Session("BR_EmployeeListSortField") = "" Then Session("BR_EmployeeListSortField") = "EmployeeID"
                ' The sort field comes from the session and defaults to the key column, so the
                ' statement always ends with an ORDER BY.
                lsSQL += ("ORDER BY " & Session("BR_EmployeeListSortField") & ";")

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

            Case "Project"

                lsSQL = "SELECT ProjectID + ' |. ' + ProjectName as ID FROM Project "

                ' The EmployeeControl join limits the list to projects linked to this user
                ' (ControlType 1, ControlID = ProjectID). It is skipped when the page flag says
                ' so, when security is off, or for SUPERVISOR.
                If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsSQL += (" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC ")
                    lsSQL += (" ON Project.ProjectID = EC.ControlID ")
                End If

                ' WHERE must follow the optional join, so it is appended after it.
                lsSQL = lsSQL + " WHERE (ProjectStatus = 'Active' OR SelectionFlag = -1) "

                'Get the user's Filters
                If lbUseFilters Then
                    Session("fs_ProjectFilterList") = gf_GetSettings(cnCAS, "PROJ_FILTERS", "", True, lsCurrentUserEmployeeID, False)
                    'Trim off trailing comma from complex filters
                    Dim lsFilter As String = Session("fs_ProjectFilterList")
                    ' One trailing comma is removed so the IN list does not end with an empty
                    ' item; the trimmed value is also written back to the session.
                    If lsFilter.EndsWith(",") Then
                        lsFilter = lsFilter.Substring(0, lsFilter.Length - 1)
                    End If
                    Session("fs_ProjectFilterList") = lsFilter
                    If Session("fs_ProjectFilterList") <> "" Then
                        lsSQL += ("AND (ProjectID IN(" & Session("fs_ProjectFilterList") & ")) ")
                    End If
                End If

                'Allow sorting of the list by setting the orderby with a session variable 
                If Session("BR_ProjectListSortField") = "" Then Session("BR_ProjectListSortField") = "ProjectID"
                lsSQL = lsSQL + ("ORDER BY " & Session("BR_ProjectListSortField") & ";")

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

            Case "Client"

                ' Jet's ISNULL takes one argument and returns a boolean, so IIF supplies the empty
                ' name. Other providers use the two-argument form.
                If (UCase(Session("gs_DataProvider")) = "JET") Then
                    lsSQL = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS ID FROM Client  "
                Else
                    lsSQL = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS ID FROM Client  "
                End If

                If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsSQL += ("INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN ")
                    lsSQL += ("(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND ")
                    lsSQL += ("EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 ")
                    lsSQL += "ON Project.ProjectID = EC2.ControlID) EC "
                    lsSQL += "ON Client.ClientID = EC.ClientID "
                End If

                'Get the user's Filters
                If lbUseFilters Then
                    Session("fs_ClientFilterList") = gf_GetSettings(cnCAS, "CLIENT_FILTERS", "", True, lsCurrentUserEmployeeID, False)
                    'Apply the Filters
                    If Session("fs_ClientFilterList") <> "" Then
                        ' The Client query has no base WHERE, so the filter opens one here.
                        lsSQL += (" WHERE (Client.ClientID IN(" & Session("fs_ClientFilterList") & ")) ")
                    End If
                End If

                ' With employee control skipped and other managers' bills not allowed, the whole
                ' statement is replaced. The security join and the client filters above are
                ' dropped, and the list becomes clients with a non-Main project managed by this
                ' user. That branch adds no ORDER BY, and neither does the path where employee
                ' control is not skipped.
                If Session("giBR_SkipEmployeeControl") = True Then

                    If Session("AllowBillOtherMgrs_BR") = False Then

                        If lsDataProvider = "JET" Then
                            ' Jet concatenates with &; the other branch uses +.
                            lsSQL = "SELECT DISTINCT(Client.ClientID & ' |. ' & Client.ClientCompany)  as ID "
                        Else
                            lsSQL = "SELECT DISTINCT(Client.ClientID + ' |. ' + Client.ClientCompany)  as ID "
                        End If

                        lsSQL += " FROM Client INNER JOIN Project ON Client.ClientID = Project.ClientID  "

                        lsSQL += " WHERE Project.EmployeeID ='" & Session("gs_UserID").ToString.Replace("'", "''") & "' AND Project.ProjectStatus <> 'Main' "

                    Else

                        'Allow sorting of the list by setting the orderby with a session variable 
                        If Session("BR_ClientListSortField") = "" Then Session("BR_ClientListSortField") = "ClientID"
                        ' The sort field is qualified with Client. because this statement can join
                        ' Project, which also has a ClientID column.
                        lsSQL += ("ORDER BY Client." & Session("BR_ClientListSortField") & ";")

                    End If

                End If

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

            Case "ClientGroup"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT CGID + ' |. ' + IIF(ISNULL(CGName),'',CGName) AS ID FROM ClientGroup  "
                Else
                    lsSQL = "SELECT CGID + ' |. ' + ISNULL(CGName,'') AS ID FROM ClientGroup  "
                End If

                'Allow sorting of the list by setting the orderby with a session variable 
                If Session("fs_CGListSortField") = "" Then Session("fs_CGListSortField") = "CGID"
                lsSQL += ("ORDER BY " & Session("fs_CGListSortField") & ";")

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

            Case "ProjectGroup"

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT PGID + ' |. ' + IIF(ISNULL(PGName),'',PGName) AS ID FROM ProjectGroup  "
                Else
                    lsSQL = "SELECT PGID + ' |. ' + ISNULL(PGName,'') AS ID FROM ProjectGroup  "
                End If

                'Allow sorting of the list by setting the orderby with a session variable 
                If Session("fs_PGListSortField") = "" Then Session("fs_PGListSortField") = "PGID"
                lsSQL += ("ORDER BY " & Session("fs_PGListSortField") & ";")

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

            Case "ProjectManagerGroup"

                If lsDataProvider = "JET" Then
                    lsSQL = "SELECT EGID & ' |. ' & EGName  as ID FROM EmployeeGroup "
                Else
                    lsSQL = "SELECT EGID + ' |. ' + EGName  as ID FROM EmployeeGroup "
                End If

                'Allow sorting of the list by setting the orderby with a session variable 
                If Session("fs_PMGListSortField") = "" Then Session("fs_PMGListSortField") = "EGID"
                lsSQL += ("ORDER BY " & Session("fs_PMGListSortField") & ";")

                'Now, return a data table with the sql statement ...
                loDataTable = gf_GetDataTable(cnCAS, lsSQL, 0, 10, liMaxRecordCount, True)

        End Select

        'Return the data table
        Return loDataTable

	End Function
    
    ''' <summary>
    ''' 5/20/11 Sets the proper values for the fillfromto text box location and does housekeeping.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_FillFromToAjaxText()
        Try
            Dim loTable As DataTable = Nothing
            Session("ViewBy") = cmbViewBy.SelectedIndex

            'Turn off the filter link
            lnkFilter.Visible = False

            ' Indexes follow the view-by list order. Both 2 and 6 load the project manager list.
            Select Case cmbViewBy.SelectedIndex
                Case 0 'Client
                    loTable = ff_Build_DataTables("Client")
                    '9/20/06 Turn on as filters have been added
                    lnkFilter.Visible = True
                Case 1 'Project
                    '9/20/06 Turn on as filters have been added
                    lnkFilter.Visible = True
                    loTable = ff_Build_DataTables("Project")
                Case 2, 6 ' "Project Manager"
                    loTable = ff_Build_DataTables("ProjectManager")
                    '9/20/06 Turn on as filters have been added
                    lnkFilter.Visible = True
                Case 3 'ClientGroup
                    loTable = ff_Build_DataTables("ClientGroup")
                Case 4 'ProjectGroup
                    loTable = ff_Build_DataTables("ProjectGroup")
                Case 5 'ProjectManagerGroup
                    loTable = ff_Build_DataTables("ProjectManagerGroup")

                ' Project types are a fixed, sorted list rather than a query. They are put in a
                ' one-column table named ID, the same shape as the other lists.
                Case 7 'Project Type

                    'Create the array that contains the project types...
                    Dim lastrTypes() As String = { _
                     "Fixed", _
                     "Hourly", _
                     "Hourly Not to Exceed", _
                     "Marketing", _
                     "Overhead", _
                     "Percentage", _
                     "Recurring", _
                     "Recurring With Cap", _
                     "Recurring + Expense", _
                     "Cost + Percentage", _
                     "Cost + Fixed Fee", _
                     "Recurring + Hourly" _
                    }

                    'This data table and column are used for holding the types.
                    Array.Sort(Of String)(lastrTypes)

                    loTable = New DataTable
                    Dim loColumn As New DataColumn
                    loTable.Columns.AddRange(New DataColumn() {loColumn})
                    loTable.TableName = "WS"

                    loColumn.Caption = "ID"
                    loColumn.ColumnName = "ID"

                    Dim liInd As Int32
                    For liInd = 0 To lastrTypes.Length - 1 'For each type in the array...
                        Dim loRow As DataRow = loTable.NewRow() 'Add a new row to the array
                        loRow("ID") = lastrTypes(liInd)
                        loTable.Rows.Add(loRow)
                    Next  'Loop for the next type in the array.

                    ' This marks the added rows as unchanged.
                    loTable.AcceptChanges()
                    loColumn = Nothing

            End Select

            ' The table is stored for the later list lookup. It is Nothing when the index is
            ' outside 0 to 7.
            Session("BRTableAjax") = loTable

            'Don't list the client so it won't be actually redundant.
            If cmbViewBy.SelectedIndex = 7 Then Exit Sub

            lnkListIDFrom.Visible = True
            lnkListIDTo.Visible = True




        Catch ex As Exception
            ' Errors are logged and not rethrown. If the failure happens before the session store,
            ' BRTableAjax keeps the previous table.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub	

    ''' <summary>
    ''' 6/2/11 Save settings into SSSysSetting for the last used Summary BR copyover
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_SaveDisplaySettings()
        Try
            'Grab all of the fields to write to SSSysSetting 
            Dim lsUserID As String = Session("gs_UserID").ToUpper
            ' Field order is view-by index, period index, ID from, ID to, date from, date to.
            ' fp_GetLastUserInfo reads them back by position 0 to 5, so both lists must change
            ' together.
            Dim lsTheRecord As String = cmbViewBy.SelectedIndex
            lsTheRecord += ciDoublePipe & cmbPeriod.SelectedIndex
            lsTheRecord += ciDoublePipe & txtIDFrom.Text
            lsTheRecord += ciDoublePipe & txtIDTo.Text
            lsTheRecord += ciDoublePipe & txtDateFrom.Text
            lsTheRecord += ciDoublePipe & txtDateTo.Text

            'Write the settings
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "BR_DisplaySettings", lsTheRecord, True, lsUserID, False)


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' 6/2/11 Populate the interface with last user data
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_GetLastUserInfo()
        Try
            Dim lsNowSettings, lsNowUser As String
            Dim lasSplitNowSettings() As String
            'Get the info
            lsNowUser = UCase(Session("gs_UserID"))
            ' Settings are restored only when both flags are on; otherwise the controls keep their
            ' current values.
            If Session("giBR_SkipEmployeeControl") = True And Session("AllowBillOtherMgrs_BR") = True Then
                ' The default "0" splits to a single element, so a user with no saved record gets
                ' nothing applied.
                lsNowSettings = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "BR_DisplaySettings", "0", True, lsNowUser, False)
                lasSplitNowSettings = Split(lsNowSettings, ciDoublePipe)
                'Plug the info into the interface components
                If UBound(lasSplitNowSettings) > 2 Then
                    ' The stored indexes are strings converted on assignment. An index outside the
                    ' list's range throws, and the catch logs it.
                    cmbViewBy.SelectedIndex = lasSplitNowSettings(0)
                    cmbPeriod.SelectedIndex = lasSplitNowSettings(1)
                    txtIDFrom.Text = lasSplitNowSettings(2)
                    txtIDTo.Text = lasSplitNowSettings(3)
                    txtDateFrom.Text = lasSplitNowSettings(4)
                    txtDateTo.Text = lasSplitNowSettings(5)
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region

End Class
