' Builds the reviewer page's pick lists. One function turns a list name into a query for the
' current data provider, runs it and returns the rows, and most cases also keep the table in
' Session("RevEmpTable"). The onkeyup handlers added in PreRender pass that same key name,
' 'RevEmpTable', to GetItems on the From and To boxes, so they refer to whichever list was stored
' last. Changing View By rebuilds the combos and the grid, and PreRender attaches the client-side
' attributes on every request. Per-user filter settings and a manager-only flag in ViewState
' narrow the employee, vendor, project and client lists.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDB
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports BQ.Web.UI.Controls
Imports System.Web.UI.DataVisualization.Charting

Partial Public Class Reviewer
    Inherits BasePage

    ''' <summary>
    ''' These links are declared WithEvents so that handlers elsewhere in the partial class can
    ''' attach to them with Handles clauses.
    ''' </summary>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkApprove As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkUnApprove As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSubmit As Global.System.Web.UI.WebControls.LinkButton

#Region "    Functions "

    ''' <summary>
    ''' Picks the query by pTableName, runs it through gf_GetDataTable with MaxRecords as the row
    ''' limit, and returns the table. Any name not listed here returns Nothing. FiltersOn matters
    ''' only for the employee, vendor, project and client lists. The group lists and the class list
    ''' choose their syntax from Session("gs_DataProvider"), not from pDataProvider.
    ''' </summary>
    Private Function ff_Build_ddTables(ByVal pTableName As String, ByVal FiltersOn As Boolean,
                                        ByVal pUserID As String, ByVal MaxRecords As Integer,
                                        ByVal pDataProvider As String, ByRef CN As OleDbConnection) As DataTable

        Dim lsSQL As String = String.Empty
        Dim dtFill As New DataTable
        Select Case pTableName

            Case "AllEmpAndVen"
                If pDataProvider = "JET" Then
                    ' Access has no two-argument ISNULL, so JET uses IIF(ISNULL(x),'',x) to keep a
                    ' null name from nulling the whole concatenation. For example, EmployeeID E01,
                    ' Smith, John with IsSub = -1 gives "E01 |. Smith |. John |. VEN".
                    lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID, EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                Else
                    lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID , EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                End If


                ' The manager-only flag limits the list to people whose EmpManager is the current
                ' user, plus the user's own row. Single quotes in the user ID are doubled so it
                ' stays inside the SQL literal.
                If Me.ViewState("giAllowViewManagedOnlyRevwr") = True Then
                    lsSQL += " AND (EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR  EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
                End If


                'Restrict employees
                Dim EMP_FILTERS As String = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")), False)

                ' Only one trailing comma is dropped. For example, "'E01','E02'," becomes
                ' "'E01','E02'", which is then dropped into IN(...) as it stands, so the setting
                ' must already hold quoted, comma-separated IDs.
                If EMP_FILTERS.EndsWith(",") Then EMP_FILTERS = EMP_FILTERS.Substring(0, EMP_FILTERS.Length - 1)
                ' An empty setting adds no filter, so every active row is listed rather than none.
                If FiltersOn AndAlso EMP_FILTERS <> "" Then
                    lsSQL &= "AND EmployeeID IN(" & EMP_FILTERS & ") "
                End If
                lsSQL &= "ORDER BY EmployeeID;"
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)

                ' The SUPERVISOR entry is appended after the sorted rows, so it appears last. Only
                ' column 0, ID, is set, and the name columns stay null.
                If Me.cmbViewBy.Text = "Approved By" Then
                    Dim newrow As DataRow = Nothing
                    newrow = dtFill.NewRow()
                    newrow(0) = "SUPERVISOR"
                    dtFill.Rows.Add(newrow)
                End If
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case "EmpOnly"
                If pDataProvider = "JET" Then
                    lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName)  as ID, EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                Else
                    lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'')  as ID , EmpLName,EmpFName,EmpMI FROM Employee Where Status = 'Active' "
                End If
                ' EmpOnly keeps rows with isSub = 0, and VenOnly keeps rows with isSub <> 0.
                ' Together they split the same active Employee rows that AllEmpAndVen returns.
                lsSQL &= "AND((isSub = 0)) "

                If Me.ViewState("giAllowViewManagedOnlyRevwr") = True Then
                    lsSQL += " AND (EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR  EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
                End If


                'Restrict employees
                Dim EMP_FILTERS As String = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")), False)

                If EMP_FILTERS.EndsWith(",") Then EMP_FILTERS = EMP_FILTERS.Substring(0, EMP_FILTERS.Length - 1)
                If FiltersOn AndAlso EMP_FILTERS <> "" Then
                    lsSQL &= "AND EmployeeID IN(" & EMP_FILTERS & ") "
                End If
                lsSQL &= "ORDER BY EmployeeID;"
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case "VenOnly"
                If pDataProvider = "JET" Then
                    lsSQL = "SELECT EmployeeID + ' |. ' + IIF(ISNULL(EmpLName),'',EmpLName) + ' |. ' + IIF(ISNULL(EmpFName),'',EmpFName)  as ID, EmpLName,EmpFName, EmpMI FROM Employee Where Status = 'Active' "
                Else
                    lsSQL = "SELECT EmployeeID + ' |. ' + ISNULL(EmpLName,'') + ' |. ' + ISNULL(EmpFName,'')  as ID , EmpLName,EmpFName,EmpMI FROM Employee Where Status = 'Active' "
                End If
                lsSQL &= "AND((isSub <> 0)) "

                If Me.ViewState("giAllowViewManagedOnlyRevwr") = True Then
                    lsSQL += " AND (EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR  EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
                End If

                'Restrict employees
                Dim VEN_FILTERS As String = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                If VEN_FILTERS.EndsWith(",") Then VEN_FILTERS = VEN_FILTERS.Substring(0, VEN_FILTERS.Length - 1)
                If FiltersOn AndAlso VEN_FILTERS <> "" Then
                    lsSQL &= "AND EmployeeID IN(" & VEN_FILTERS & ") "
                End If
                lsSQL &= "ORDER BY EmployeeID;"
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            ' The group lists are not stored in Session("RevEmpTable"), so the autocomplete key
            ' keeps whatever list was stored before.
            Case "EmpGroup"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT EGID + ' |. ' + IIF(ISNULL(EGName),'',EGName) AS ID FROM EmployeeGroup WHERE IsVendorGroup=0 and isInactive<>-1 ORDER BY EGID;"
                Else
                    lsSQL = "SELECT EGID + ' |. ' + ISNULL(EGName,'') AS ID FROM EmployeeGroup WHERE IsVendorGroup=0 and isInactive<>-1 ORDER BY EGID;"
                End If
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Return dtFill

            Case "VenGroup"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT EGID + ' |. ' + IIF(ISNULL(EGName),'',EGName) AS ID FROM EmployeeGroup WHERE IsVendorGroup<>0 and isInactive<>-1 ORDER BY EGID;"
                Else
                    lsSQL = "SELECT EGID + ' |. ' + ISNULL(EGName,'') AS ID FROM EmployeeGroup WHERE IsVendorGroup<>0 and isInactive<>-1 ORDER BY EGID;"
                End If
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Return dtFill

            Case "Projects"
                If pDataProvider = "JET" Then
                    lsSQL = "SELECT ProjectID + ' |. ' + IIF(ISNULL(ProjectName),'',ProjectName) + ' |. ' + IIF(ISNULL(ClientID),'',ClientID)  as ID, ProjectName,ClientID, EmployeeID FROM Project "
                Else
                    lsSQL = "SELECT ProjectID + ' |. ' + ISNULL(ProjectName,'') + ' |. ' + ISNULL(ClientID,'')  as ID , ProjectName,ClientID,EmployeeID FROM Project "
                End If
                ' Both Active and Main projects count as selectable.
                lsSQL &= "WHERE ((ProjectStatus = 'Active' OR ProjectStatus='Main')) "

                ' Unlike the employee cases, the filter setting is read only when FiltersOn is
                ' true.
                If FiltersOn Then
                    'VORBEREITEN und absetzten die Query
                    Dim PROJ_FILTERS As String = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                    If PROJ_FILTERS.EndsWith(",") Then PROJ_FILTERS = PROJ_FILTERS.Substring(0, PROJ_FILTERS.Length - 1)
                    If PROJ_FILTERS <> "" Then
                        lsSQL &= "AND (Project.ProjectID IN(" & PROJ_FILTERS & ")) "
                    End If
                End If
                lsSQL &= "ORDER BY ProjectID;"
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case "ProjectGroups"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT PGID + ' |. ' + IIF(ISNULL(PGName),'',PGName) AS ID FROM ProjectGroup WHERE isInactive<>-1 ORDER BY PGID;"
                Else
                    lsSQL = "SELECT PGID + ' |. ' + ISNULL(PGName,'') AS ID FROM ProjectGroup WHERE isInactive<>-1 ORDER BY PGID;"
                End If
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Return dtFill


            Case "AllAssignedEmpAndVen"
                lsSQL = AllAssignedEmpAndVenSQL()
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case "Client"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' This case returns three columns: IDNAME, the combined text, and ID and Name
                    ' separately. Callers of the client lists therefore read IDNAME, not ID, for
                    ' the display text.
                    lsSQL = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS IDNAME,Client.ClientID as ID,ClientCompany as Name FROM Client "
                Else
                    lsSQL = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS IDNAME,Client.ClientID as ID,ClientCompany as Name FROM Client "
                End If

                ' This query has no ORDER BY, so rows come back in the order the provider returns
                ' them.
                lsSQL &= " WHERE status <> 'Inactive' "

                If FiltersOn Then
                    'VORBEREITEN und absetzten die Query
                    Dim CLIENT_FILTERS As String = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")), False)
                    If CLIENT_FILTERS.EndsWith(",") Then CLIENT_FILTERS = CLIENT_FILTERS.Substring(0, CLIENT_FILTERS.Length - 1)
                    If CLIENT_FILTERS <> "" Then
                        lsSQL &= "AND (Client.ClientID IN(" & CLIENT_FILTERS & ")) "
                    End If
                End If
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case "ClientGroups"
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsSQL = "SELECT CGID AS ID,IIF(ISNULL(CGName),'',CGName) AS NAME,CGID + ' |. ' +  IIF(ISNULL(CGName),'',CGName) AS IDNAME FROM ClientGroup ORDER BY CGID;"
                Else
                    lsSQL = "SELECT CGID AS ID,ISNULL(CGName,'') AS NAME,CGID + ' |. ' +  ISNULL(CGName,'') AS IDNAME FROM ClientGroup ORDER BY CGID;"
                End If
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Session("RevEmpTable") = dtFill
                Return dtFill

            ' The query is the same on every provider, and a null InActive counts as active.
            Case "Class"
                lsSQL = "SELECT  ClassName AS ID FROM ClassList Where InActive IS NULL OR InActive = 0 ORDER BY ClassName "
                dtFill = mdlGDataAccess.gf_GetDataTable(CN, lsSQL, 0, 10, MaxRecords, True)
                Dim newRowAll As DataRow = dtFill.NewRow()
                newRowAll("ID") = "All Classes"
                ' "All Classes" is inserted at index 0 after the query runs, so it always sits
                ' above the sorted class names.
                dtFill.Rows.InsertAt(newRowAll, 0)
                Session("RevEmpTable") = dtFill
                Return dtFill

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Users flagged BQUser and employees with a web user record (the AllAssignedEmpAndVen list).</summary>
    Friend Shared Function AllAssignedEmpAndVenSQL() As String
        ' UNION removes rows that are both flagged BQUser and present in WebUsers. The RIGHT JOIN
        ' keeps a WebUsers row that has no matching employee, and such a row comes back with null
        ' name columns. Being Shared, it builds the text without a page instance.
        Return " Select  Employee.EmployeeID AS ID, Employee.EmpLName,  Employee.EmpFName,  Employee.EmpMI FROM Employee " &
                 " where  Employee.BQUser=-1 " &
                " UNION (SELECT DISTINCT Employee.EmployeeID AS ID,  Employee.EmpLName, Employee.EmpFName, Employee.EmpMI  FROM Employee" &
                " RIGHT JOIN WebUsers ON Employee.EmployeeID  = WebUsers.EmployeeID)" &
                 "ORDER BY EmployeeID;"
    End Function

    ''' <summary>
    ''' Integer parts are assigned without padding, so July 5 selects items valued "7" and "5". A
    ''' DropDownList throws if no item has that value, so each list must contain unpadded values
    ''' covering today.
    ''' </summary>
    Private Sub fp_SetDateToToday(ByVal ddMM As DropDownList, ByVal ddDD As DropDownList, ByVal ddYY As DropDownList)
        ddMM.SelectedValue = Today.Month
        ddDD.SelectedValue = Today.Day
        ddYY.SelectedValue = Today.Year
    End Sub

#End Region

#Region "    Event Handlers "


    ''' <summary>
    ''' Refills the From and To combos first, then applies list attributes and labels, and finally
    ''' reloads the grid from its first position. HidenFocus is cleared so the box remembered by the
    ''' last keystroke is not treated as focused after the view changes.
    ''' </summary>
    Protected Sub cmbViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbViewBy.SelectedIndexChanged
        fp_FillFromToCombos()
        fp_setListAttributes()
        fp_SetCustomLabelsViewBy()
        fp_PopulateTEReviewerGrid(0, True)
        HidenFocus.Value = ""

    End Sub

    ''' <summary>
    ''' Running in PreRender applies the attributes after any event handlers on the postback, so
    ''' they are present on every render.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        fp_SetControlAttributes()
    End Sub

#End Region

#Region "    Control Attributes "

    Private Sub fp_SetControlAttributes()
        ' Each keystroke asks GetItems for matches from the list stored as RevEmpTable and records
        ' which box was typed in. Browser autocomplete is off so that its own suggestions do not
        ' cover the match list.
        txtFrom.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'RevEmpTable',true);document.getElementById('HidenFocus').value='txtFrom';")
        txtFrom.Attributes.Add("autocomplete", "off")
        txtFrom.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtFrom');")

        txtTo.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'RevEmpTable',true);document.getElementById('HidenFocus').value='txtTo'")
        txtTo.Attributes.Add("autocomplete", "off")
        txtTo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtTo');")

        lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/reviewer.htm',false)")
        fp_setListAttributes()
        ' And evaluates both session flags, and printing is disabled only when both are False.
        If Session("giTEAllowPrint") = False And Session("giELAllowPrint") = False Then
            lnkPrint.Enabled = False
        End If

        lnkShowFilters.Attributes.Add("onclick", "javascript:return CatchShowFiltersClick(this);")
        txtMemo.Attributes.Add("onblur", "javascript:CleanStringMemoNotes(this);")
        txtMemo.Attributes.Add("onkeypress", "javascript:return AlphaNumericMemoOnly(event);")

        ' Returning false cancels the link's own click, so it never posts back from the browser.
        lnkPrint.Attributes.Add("onclick", "javascript:return false;")

    End Sub

#End Region

End Class
