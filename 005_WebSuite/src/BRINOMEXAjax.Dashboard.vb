Imports System.Data.OleDb
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>
''' The home dashboard, deposit check and billing selection operations of ProcessRequest. Choices
''' the user makes on the dashboard are kept per user in the settings table, as
''' SaveTEMoreSectionState keeps its own; lists are written as JSON.
''' </summary>
Partial Public Class BRINOMEXAjax

    Private Shared Sub fp_WriteSetting(ByVal pKey As String, ByVal pValue As String)
        Try
            gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), pKey, pValue, True, UCase(HttpContext.Current.Session("gs_UserID")), False)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Shared Sub fp_WriteJson(ByVal context As HttpContext, ByVal pValue As Object)
        context.Response.ContentType = "application/json"
        context.Response.Write(New JavaScriptSerializer().Serialize(pValue))
    End Sub

    ''' <summary>Shows (1) or hides (0) one dashboard widget for the user.</summary>
    Public Sub SaveDashboardSettings(ByVal widget_id As String, ByVal flag_checked As Integer)
        fp_WriteSetting("DASHBOARD_WIDGET_" & widget_id, CStr(flag_checked))
    End Sub

    ''' <summary>The layout state the dashboard posts back, kept as sent.</summary>
    Public Sub SaveDashboardState(ByVal paramValue As String)
        fp_WriteSetting("DashboardState", paramValue)
    End Sub

    ''' <summary>The report and year filters of the chart named by filtersFor.</summary>
    Public Sub SaveChartFilters(ByVal pFiltersFor As String, ByVal pReportsNameFilter As String, ByVal pYearFilter As String)
        fp_WriteSetting("CHARTFILTERS_" & pFiltersFor, New JavaScriptSerializer().Serialize(New Dictionary(Of String, String) From {{"ReportsNameFilter", pReportsNameFilter}, {"YearFilter", pYearFilter}}))
    End Sub

    ''' <summary>What SaveChartFilters kept for pFiltersFor, or {} when nothing was kept.</summary>
    Public Sub GetChartFilters(ByVal context As HttpContext, ByVal pFiltersFor As String)
        context.Response.ContentType = "application/json"
        context.Response.Write(gf_GetSettings(CType(context.Session("cnGlobal"), OleDbConnection), "CHARTFILTERS_" & pFiltersFor, "{}", True, UCase(context.Session("gs_UserID")), False))
    End Sub

    ''' <summary>The report names (file names without extension) in the report folder pReportsFor.</summary>
    Public Sub FillReportsFilterDropdown(ByVal context As HttpContext, ByVal pReportsFor As String)
        Dim lo_Names As New List(Of String)
        Dim ls_Folder As String = Path.Combine(context.Session("ReportsPath") & "", Path.GetFileName(pReportsFor))
        If Directory.Exists(ls_Folder) Then
            For Each ls_File As String In Directory.GetFiles(ls_Folder, "*.rpt")
                lo_Names.Add(Path.GetFileNameWithoutExtension(ls_File))
            Next
        End If
        lo_Names.Sort()
        fp_WriteJson(context, lo_Names)
    End Sub

    ''' <summary>The years that have time entries, latest first.</summary>
    Public Sub FillYearDropdown(ByVal context As HttpContext)
        Dim lo_Years As New List(Of Integer)
        Dim ldt As DataTable = gf_GetDataTable2(CType(context.Session("cnGlobal"), OleDbConnection), "SELECT DISTINCT Year(TEDate) AS TEYear FROM TimeEntry WHERE TEDate IS NOT NULL ORDER BY Year(TEDate) DESC;")
        If ldt IsNot Nothing Then
            For Each ldr As DataRow In ldt.Rows
                lo_Years.Add(CInt(ldr(0)))
            Next
        End If
        fp_WriteJson(context, lo_Years)
    End Sub

    ''' <summary>The active projects the user may see, as the project lists of the other operations.</summary>
    Public Sub GetProjectListDashboard(ByVal context As HttpContext)
        Dim lo_Tables As New AJAXEngine.GetDataTables(context.Session("cnGlobal"), If(context.Session("gs_DataProvider").ToString.ToUpper = "JET", BQENUMS.BQWS_DataBaseType.MSAccess, BQENUMS.BQWS_DataBaseType.SQL))
        lo_Tables.MaximumRecords = If(context.Session("MaximumRecords") Is Nothing, 10000, CInt(context.Session("MaximumRecords")))
        Dim ldt As DataTable = lo_Tables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
        If ldt IsNot Nothing Then fp_WriteJson(context, JSONHelper.DataTableToJson(ldt))
    End Sub

    ''' <summary>The time entry pTEID as one JSON row, for the calendar view.</summary>
    Public Sub GetTimeEntryDetailsForAppointment(ByVal context As HttpContext, ByVal pTEID As String)
        Dim ldt As New DataTable
        Using lo_Adapter As New OleDbDataAdapter("SELECT TEID, TEDate, EmployeeID, ProjectID, ActivityID, aHours, StartTime, StopTime, TEDescription FROM TimeEntry WHERE TEID = ?;", CType(context.Session("cnGlobal"), OleDbConnection))
            lo_Adapter.SelectCommand.Parameters.AddWithValue("@p0", New Guid(pTEID))
            lo_Adapter.Fill(ldt)
        End Using
        fp_WriteJson(context, JSONHelper.DataTableToJson(ldt))
    End Sub

    ''' <summary>True when pAccountID is an active account a deposit can come from.</summary>
    Private Sub ValidateMakeDepositTransaction(ByVal context As HttpContext, ByVal pAccountID As String)
        fp_WriteJson(context, Not gf_IsAccountInactive(pAccountID))
    End Sub

    ''' <summary>
    ''' Marks the projects whose IDs are posted as a JSON list for billing review (SelectionFlag -1)
    ''' when pAction is "select", and clears their mark (0) otherwise.
    ''' </summary>
    Private Sub PostUpdateSelectionFlag(ByVal context As HttpContext, ByVal pAction As String)
        Dim lo_IDs As Object = New JavaScriptSerializer().Deserialize(Of Object)(New StreamReader(context.Request.InputStream).ReadToEnd())
        For Each ls_ID As Object In lo_IDs
            mdlTimeExpense.lf_Scalar(CType(context.Session("cnGlobal"), OleDbConnection), "UPDATE Project SET SelectionFlag = ? WHERE ProjectID = ?;", If(LCase(pAction) = "select", -1, 0), CStr(ls_ID))
        Next
        context.Response.Write("done")
    End Sub

End Class
