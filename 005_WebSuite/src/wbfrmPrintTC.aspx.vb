#Region "Namespaces"
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HTMLControls
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Data
Imports System.Data.SqlClient
#End Region

''' <summary>
''' Renders a printable time-entry report for the employee, vendor or project held in
''' Session("ItemID"), with company header details and hour totals. On first load Page_Load copies
''' one of three saved WHERE clauses into Session("TC_Where"), chosen by the Source query value,
''' fills the header labels and calls fp_BindGrid. fp_BindGrid builds the SELECT from ViewBy and the
''' optional ColumnsToShow list, loads the rows into dt, appends a totals row and fills the summary
''' labels, then calls fp_BindVBImage and fp_ShowHideGridColumns. A sort click re-enters fp_BindGrid
''' with an ORDER BY, and the last sort field and direction are kept in Session. The column choices
''' are kept in ViewState flags, which both the SELECT builder and the column hiding read.
''' </summary>
Public Class wbfrmPrintTC
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled by fp_BindGrid and read by fp_BindVBImage, which pairs row i with grid item i. As a
    ''' page field it starts empty on every request.
    ''' </summary>
    Dim dt As New DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The setup runs only on the first request. Sort and close postbacks rely on the Session
    ''' values stored here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sSQL As String
        ' The view mode is decided by comparing ViewBy with the custom label texts, not with fixed
        ' codes.
        Dim sBy As String = Session("ViewBy")
        Dim gs_Employee As String = Session("gs_Employee_CusLabels_0")
        Dim gs_Project As String = Session("gs_Project_CusLabels_0")
        Dim gs_Vendor As String = Session("VNDRCustonLabel")
        Dim sEmpFilter As String = ""

        If Not Page.IsPostBack Then
            Try
                'Get Source of Request 
                Dim sRequestSource As String = Request.QueryString("Source")
                ' Source picks the saved filter: WeekView uses TCWV_Where, SimpleTE uses
                ' TCST_Where, and anything else, including a missing value, uses TCSV_Where. Every
                ' query on the page reads the copy in TC_Where.
                If sRequestSource = "WeekView" Then
                    Session("TC_Where") = Session("TCWV_Where")
                ElseIf sRequestSource = "SimpleTE" Then
                    Session("TC_Where") = Session("TCST_Where")
                Else
                    Session("TC_Where") = Session("TCSV_Where")
                End If

                ' The source is escaped for a JavaScript string literal, and each % becomes %25,
                ' so it survives the percent-decoding a browser applies to javascript: URLs. The
                ' second link adds Show=Time inside the same argument.
                lnkShowMemos.Attributes.Add("href", "javascript:PrintTEReport('" & fp_ScriptUrlArg(sRequestSource) & "','TC2')")
                lnkShowMemoswithTime.Attributes.Add("href", "javascript:PrintTEReport('" & fp_ScriptUrlArg(sRequestSource) & "&Show=Time','TC2')")
                'Get Co Details
                lblCoName.Text = Session("gs_CoName")
                lblAddress.Text = Session("gs_CoAddress")
                ' Missing parts still leave the comma and spaces, for example ", " when city,
                ' state and zip are all empty.
                lblCity.Text = Session("gs_CoCity") & ", " & Session("gs_CoState") & " " & Session("gs_CoZip")
                ' Appending "" turns a missing value into an empty string before Trim. CDbl
                ' requires digits only, so 5551234567 prints as (555)-123-4567. A non-numeric
                ' phone throws into the outer Catch, and the grid is then never bound.
                If Trim(Session("gs_CoPhone") & "") <> "" Then
                    lblPhone.Text = "Tel: " & Format(CDbl(Session("gs_CoPhone")), "(###)-###-####")
                End If
                If Trim(Session("gs_CoFax") & "") <> "" Then
                    lblFax.Text = "Fax " & Format(CDbl(Session("gs_CoFax")), "(###)-###-####")
                End If
                ' Today() is concatenated as text, so the date follows the current culture's short
                ' format.
                lblPrintedOn.Text = "Printed on: " & Today()

                lblID.Text = Session("ItemID")
                'Get Emp Details
                If sBy = gs_Employee Or sBy = gs_Vendor Then
                    ' The ID is embedded as a quoted literal with its apostrophes doubled. Vendors
                    ' are looked up in the Employee table as well.
                    sSQL = "SELECT EmpFName + ' ' + EmpLName as ID FROM Employee WHERE EmployeeID='" & lblID.Text.Replace("'", "''") & "'"
                    Dim sEmpName As String = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
                    ' The ID comes from Session again because lblID now holds the name-extended
                    ' text.
                    lblID.Text = Session("ItemID") & " " & sEmpName
                    If sBy = gs_Vendor Then
                        lblEmpProj.Text = gs_Vendor 'Changes for Label Customization
                        lblReportTitle.Text = gs_Vendor & " Time Records"
                    Else
                        lblEmpProj.Text = gs_Employee 'Changes for Label Customization
                        lblReportTitle.Text = gs_Employee & " Time Records"
                    End If
                Else
                    ' Project mode reveals the project-name labels that the employee and vendor
                    ' layouts leave hidden.
                    lblProjName.Visible = True
                    lblProjName.Text = gs_Project & " Name"
                    lblProjNameText.Visible = True
                    lblEmpProj.Text = gs_Project 'Changes for Label Customization
                    lblReportTitle.Text = gs_Project & " Time Records"
                    ' A failed name lookup is swallowed, so the name stays blank and the report
                    ' still prints.
                    Try
                        sSQL = "SELECT ProjectName FROM Project WHERE ProjectID='" & lblID.Text.Replace("'", "''") & "'"
                        lblProjNameText.Text = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
                    Catch
                    End Try
                End If
                'Changes For Handling - Request from Invoice Details Page ------- Start [2 Jul 2014]
                If sRequestSource <> "SimpleTE" Then
                    ' The invoice-details path applies only to non-SimpleTE sources.
                    Dim sJoinClause As String = ""
                    If Session("CalledFromInvoiceDetails") IsNot Nothing Then
                        If Session("CalledFromInvoiceDetails") = True Then
                            ' The join is placed in front of the saved clause and written back to
                            ' TC_Where, so the grid query and every totals query carry it. Because
                            ' TC_Where is reset from the source key on each first load, the join
                            ' is not stacked twice.
                            sJoinClause = "INNER JOIN TransactionTable TTable ON TimeEntry.TransactionID=TTable.TransactionID " & Session("TC_Where")
                            ' Qualified references to TransactionTable in the saved clause are
                            ' renamed to the TTable alias used by the join.
                            sJoinClause = sJoinClause.Replace("TransactionTable.", "TTable.")
                            Session("TC_Where") = sJoinClause
                        End If
                    End If
                End If
                'Changes For Handling - Request from Invoice Details Page ------- End [2 Jul 2014]
                'Bind Datagrid 
                fp_BindGrid(sBy, gs_Employee, gs_Project, gs_Vendor, sEmpFilter, "")
            Catch ex As Exception
                ' On any failure the message is written straight into the response, and the grid
                ' may stay empty.
                Response.Write("An Error Occurred while intializing report. Error: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Encodes a value for use inside a single-quoted JavaScript argument placed in an href.
    ''' </summary>
    Private Shared Function fp_ScriptUrlArg(ByVal pValue As String) As String
        Return HttpUtility.JavaScriptStringEncode(pValue).Replace("%", "%25")
    End Function

    ''' <summary>
    ''' The parameters are ByRef, and in project mode pEmpFilter is set for the caller. An empty
    ''' pOrderBy falls back to TCSV_OrderBy whatever the source.
    ''' </summary>
    Private Sub fp_BindGrid(ByRef pViewBy As String, ByRef pEMP As String, ByRef pPROJ As String, ByRef pVEN As String, ByRef pEmpFilter As String, Optional ByVal pOrderBy As String = "")
        Dim sColumns, sSQL As String
        'Bind Datagrid 
        If pViewBy = pEMP Or pViewBy = pVEN Then
            If Request.QueryString("ColumnsToShow") IsNot Nothing AndAlso Request.QueryString("ColumnsToShow") <> "" Then
                ' The list is pipe-separated, for example "DescriptiongridTE|OTgridTE", which sets
                ' only Show_Description and Show_OT.
                Dim sColumnsToShow As String() = CStr(Request.QueryString("ColumnsToShow")).Split("|"c)
                fp_GetColumnsToShow(sColumnsToShow)
                ' Each unselected column becomes '' under the same alias, so the result keeps the
                ' same column names whichever options were chosen.
                sColumns = "SELECT TEDate, TimeEntry.ProjectID as ID," & IIf(ViewState.Item("Show_ProjectName") = True, "ProjectName", "'' As ProjectName") & ", TimeEntry.ActivityID, " & IIf(ViewState.Item("Show_Description") = True, "TEDescription", "'' As TEDescription") & ",aHours, " & IIf(ViewState.Item("Show_OT") = True, "TEOT", "'' As TEOT") & ","
                sColumns += IIf(ViewState.Item("Show_B-Hrs") = True, "TEhours", "'' As TEhours") & ","
                sColumns += IIf(ViewState.Item("Show_VBgrid") = True, "VendorBillID", "'' As VendorBillID") & "," & IIf(ViewState.Item("Show_ApprovalStatus") = True, "ApprovalStatus", "'' As ApprovalStatus") & "," & IIf(ViewState.Item("Show_CreatedOn") = True, "CreatedOn", "'' As CreatedOn")
                ' The custom field is selected only when the Session flag is the string "True".
                ' The BoundColumn added later relies on this.
                If Session("HasCustomField1") = "True" Then
                    sColumns += ", TEOther1 "
                End If
            Else
                ' With no column list, project name and description are real columns and the
                ' optional ones are blank. Their grid columns still end up hidden, because the
                ' ViewState flags are unset.
                sColumns = "SELECT TEDate, TimeEntry.ProjectID as ID, ProjectName, TimeEntry.ActivityID, TEDescription,aHours,'' AS TEOT,'' As TEHours,'' As VendorBillID,'' As ApprovalStatus,'' As CreatedOn"
                If Session("HasCustomField1") = "True" Then
                    sColumns += ", TEOther1 "
                End If
            End If
            ' These three columns are selected in every case.
            sColumns += ",TEBill,TEPosted,TEMemoExists "

            ' An explicit order from sorting is saved in fs_OrderBy. The stored value must be
            ' empty or a full "ORDER BY ..." clause, because it is appended directly after
            ' TC_Where.
            If pOrderBy <> "" Then
                Session("fs_OrderBy") = pOrderBy
            Else
                Session("fs_OrderBy") = Session("TCSV_OrderBy")
            End If
            ' TC_Where must begin with its own WHERE or JOIN text, since it follows "FROM
            ' TimeEntry" directly.
            sSQL = sColumns & "  FROM TimeEntry " & Session("TC_Where") & Session("fs_OrderBy") & ";"

            ' Column 1 sorts by the qualified key for this mode.
            gridTEPrint.Columns(1).SortExpression = "TimeEntry.ProjectID"

        Else
            If Request.QueryString("ColumnsToShow") IsNot Nothing AndAlso Request.QueryString("ColumnsToShow") <> "" Then
                Dim sColumnsToShow As String() = CStr(Request.QueryString("ColumnsToShow")).Split("|"c)
                fp_GetColumnsToShow(sColumnsToShow)
                sColumns = "SELECT TEDate, TimeEntry.EmployeeID as ID," & IIf(ViewState.Item("Show_ProjectName") = True, "ProjectName", "'' As ProjectName") & ", TimeEntry.ActivityID," & IIf(ViewState.Item("Show_Description") = True, "TEDescription", "'' As TEDescription") & ",aHours, " & IIf(ViewState.Item("Show_OT") = True, "TEOT", "'' As TEOT") & ","
                sColumns += IIf(ViewState.Item("Show_B-Hrs") = True, "TEhours", "'' As TEhours") & ","
                sColumns += IIf(ViewState.Item("Show_VBgrid") = True, "VendorBillID", "'' As VendorBillID") & "," & IIf(ViewState.Item("Show_ApprovalStatus") = True, "TimeEntry.ApprovalStatus", "'' As ApprovalStatus") & "," & IIf(ViewState.Item("Show_CreatedOn") = True, "CreatedOn", "'' As CreatedOn")
                If Session("HasCustomField1") = "True" Then
                    sColumns += ", TEOther1 "
                End If
            Else
                sColumns = "SELECT TEDate, TimeEntry.EmployeeID as ID,  ProjectName, TimeEntry.ActivityID, TEDescription, aHours,'' AS TEOT,'' As TEHours,'' As VendorBillID,'' As ApprovalStatus,'' As CreatedOn"
                If Session("HasCustomField1") = "True" Then
                    sColumns += ", TEOther1 "
                End If
            End If
            sColumns += ",TEBill,TEPosted,TEMemoExists "

            If pOrderBy <> "" Then
                Session("fs_OrderBy") = pOrderBy
            Else
                Session("fs_OrderBy") = Session("TCSV_OrderBy")
            End If
            sSQL = sColumns & "  FROM TimeEntry " & Session("TC_Where")
            ' When giTERUDNUrTEs is False, or missing, which also compares equal to False, rows
            ' are limited to the current user. The filter is kept in Session so the totals queries
            ' can reuse it.
            If Session("giTERUDNUrTEs") = False Then
                'Set Backup Employee filter so can be used in Totals SQLs
                Session("gs_EmpFilter") = " AND (TimeEntry.EmployeeID = '" & Session("gs_UserID") & "') "
            Else
                Session("gs_EmpFilter") = ""
            End If
            ' This hands the filter back through ByRef so the totals below apply it. In employee
            ' mode pEmpFilter stays as the caller passed it, which is empty from both callers.
            pEmpFilter = Session("gs_EmpFilter")
            sSQL += Session("gs_EmpFilter") & Session("fs_OrderBy") & ";"
            gridTEPrint.Columns(1).SortExpression = "TimeEntry.EmployeeID"
        End If

        ' This fills the shared dt that the grid binds to and that fp_BindVBImage walks.
        dt = gf_GetDataTable(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), sSQL, 0, 10, CInt(Session("MaximumRecords")), True)

        'Get the Total Hours
        Dim sTotal As String = ""
        ' Totals are summed in the database over the same filter, with no ORDER BY, rather than
        ' from the loaded rows.
        sSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & Session("TC_Where") & pEmpFilter & ";"

        sTotal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
        ' An empty scalar, as when no rows match, skips the totals row and leaves every summary
        ' label untouched.
        If sTotal <> "" Then
            ' The sum is rounded to the configured decimals, for example 37.5 with 2 places shows
            ' as 37.50.
            sTotal = FormatNumber(sTotal, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            Dim dr As DataRow
            ' A row with only aHours filled is appended as the report's total line. Its null
            ' VendorBillID makes fp_BindVBImage hide its icon.
            dr = dt.NewRow()
            dr.Item("aHours") = sTotal
            dt.Rows.Add(dr)
            lblTotalHrs.Text = sTotal
            'get all the hours which are OT only
            sSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & Session("TC_Where") & " AND (TEOT <> 0) " & pEmpFilter & ";"

            ' Overtime is any entry with a non-zero TEOT. The appended AND assumes TC_Where
            ' already holds a condition.
            sTotal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            ' With no matching rows the sum comes back empty and is shown as 0.
            If sTotal = "" Then
                sTotal = "0"
            End If
            sTotal = FormatNumber(sTotal, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            lblOTHrs.Text = sTotal

            ' Regular hours are entries with TEOT = 0. Rows whose TEOT is NULL fall in neither sum
            ' under SQL comparison rules.
            sSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & Session("TC_Where") & " AND (TEOT = 0) " & pEmpFilter & ";"

            sTotal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            If sTotal = "" Then
                sTotal = "0"
            End If
            sTotal = FormatNumber(sTotal, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            lblRegHrs.Text = sTotal

            ' Billable hours are entries with a non-zero TEBill. Non-billable hours, below, are
            ' those with TEBill = 0.
            sSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & Session("TC_Where") & " AND (TEBill <> 0) " & pEmpFilter & ";"

            sTotal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            If sTotal = "" Then
                sTotal = "0"
            End If
            sTotal = FormatNumber(sTotal, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            lblBHours.Text = sTotal

            sSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & Session("TC_Where") & " AND (TEBill = 0) " & pEmpFilter & ";"

            sTotal = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            If sTotal = "" Then
                sTotal = "0"
            End If
            sTotal = FormatNumber(sTotal, Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            lblNBHours.Text = sTotal
        End If

        If Session("HasCustomField1") = "True" Then
            ' The custom column is added at runtime, with its header taken from LabelCustomField1
            ' and bound to the TEOther1 column that the SELECT included under the same flag.
            Dim col2 As BoundColumn = New BoundColumn() 'create the second column dynamically
            col2.HeaderText = Session("LabelCustomField1") 'provide a header text to appear at the top of column
            col2.DataField = "TEOther1" 'assign a field name from the table
            col2.Visible = True
            gridTEPrint.Columns.Add(col2) 'add the column to the collection of columns
        End If

        gridTEPrint.DataSource = dt
        gridTEPrint.DataBind()

        'The second parameter is the DataGrid ID in the aspx page.
        gp_BindSubmitImages(dt, gridTEPrint, False)
        ' This must follow DataBind, because it looks up controls inside the grid items that
        ' binding creates.
        fp_BindVBImage()
        'Show Hide Columns As Required
        fp_ShowHideGridColumns()
    End Sub

    ''' <summary>
    ''' Walks dt and the grid items by the same index and sets each row's vendor-bill icon. The
    ''' tooltip's bill number comes from Session("dt_VB") when that table holds rows, and is left
    ''' blank otherwise.
    ''' </summary>
    Private Sub fp_BindVBImage()
        Dim i As Integer = 0
        Dim VBImage As System.Web.UI.WebControls.Image
        Dim sVendorBillID As String = ""
        Dim sBillNumber As String = ""

        For i = 0 To dt.Rows.Count - 1
            'If grid does not have all the rows, then stop looping
            If gridTEPrint.Items.Count = i Then
                Exit For
            End If

            VBImage = gridTEPrint.Items(i).FindControl("imgVendorBill")
            If IsDBNull(dt.Rows(i).Item("VendorBillID")) = False Then
                sVendorBillID = dt.Rows(i).Item("VendorBillID").ToString
                sBillNumber = ""
                ' A non-null but empty ID leaves the icon exactly as the markup defines it.
                If sVendorBillID <> "" Then
                    'if VBTable is opened, use it
                    If Session("dt_VB") IsNot Nothing AndAlso CType(Session("dt_VB"), DataTable).Rows.Count > 0 Then
                        Dim drVB As DataRow()
                        ' The bill ID is matched as a quoted string in the DataTable filter, and
                        ' only the first match is used.
                        drVB = CType(Session("dt_VB"), DataTable).Select("VendorBillID='" & sVendorBillID & "'")
                        If drVB IsNot Nothing AndAlso drVB.Length > 0 Then
                            sBillNumber = drVB(0).Item("BillNumber") & ""
                        End If
                    End If
                    If VBImage IsNot Nothing Then
                        VBImage.ImageUrl = "~/Theme/CustomImages/vendorlink_14x14.png"
                        VBImage.ToolTip = "Linked to a " & Session("gs_VendorCusLabels_0") & " Bill No. " & sBillNumber
                    End If
                End If
            Else
                ' Null IDs, the totals row among them, hide the icon entirely.
                DirectCast(gridTEPrint.Items(i).FindControl("imgVendorBill"), System.Web.UI.WebControls.Image).Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' All seven flags are cleared first, so any column not named stays hidden and unknown names
    ''' are ignored. Each flag accepts either the _Print or the plain grid suffix. The project-name
    ''' entry is built from the custom project label, so a label "Job" matches
    ''' "JobNamegridTE_Print".
    ''' </summary>
    Private Sub fp_GetColumnsToShow(ByVal pArray As String())
        ViewState.Item("Show_ProjectName") = False
        ViewState.Item("Show_Description") = False
        ViewState.Item("Show_B-Hrs") = False
        ViewState.Item("Show_VBgrid") = False
        ViewState.Item("Show_ApprovalStatus") = False
        ViewState.Item("Show_CreatedOn") = False
        ViewState.Item("Show_OT") = False

        For Each sColumnName As String In pArray
            Select Case sColumnName
                Case Session("gs_Project_CusLabels_0") & "NamegridTE_Print", "ProjectNamegridTE"
                    ViewState.Item("Show_ProjectName") = True
                Case "DescriptiongridTE_Print", "DescriptiongridTE"
                    ViewState.Item("Show_Description") = True

                Case "B-HrsgridTE_Print", "B-HrsgridTE"
                    ViewState.Item("Show_B-Hrs") = True
                Case "VBgridTE_Print", "VBgridTE"
                    ViewState.Item("Show_VBgrid") = True
                Case "ApprovalStatusgridTE_Print", "ApprovalStatusgridTE"
                    ViewState.Item("Show_ApprovalStatus") = True
                Case "CreatedOngridTE_Print", "CreatedOngridTE"
                    ViewState.Item("Show_CreatedOn") = True
                Case "OTgridTE_Print", "OTgridTE"
                    ViewState.Item("Show_OT") = True
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Maps the flags to fixed grid column positions: 2 project name, 4 description, 6 billable
    ''' hours, 10 vendor bill, 11 created on, 12 approval status, 13 overtime. An unset flag does
    ''' not equal True, so its column is hidden. The positions must follow the column order in the
    ''' markup.
    ''' </summary>
    Private Sub fp_ShowHideGridColumns()
        'Show Hide Columns As Required
        If ViewState.Item("Show_Description") = True Then
            gridTEPrint.Columns(4).Visible = True
        Else
            gridTEPrint.Columns(4).Visible = False
        End If
        If ViewState.Item("Show_ProjectName") = True Then
            gridTEPrint.Columns(2).Visible = True
        Else
            gridTEPrint.Columns(2).Visible = False
        End If

        If ViewState.Item("Show_B-Hrs") = True Then
            gridTEPrint.Columns(6).Visible = True
        Else
            gridTEPrint.Columns(6).Visible = False
        End If
        If ViewState.Item("Show_VBgrid") = True Then
            gridTEPrint.Columns(10).Visible = True
        Else
            gridTEPrint.Columns(10).Visible = False
        End If

        If ViewState.Item("Show_CreatedOn") = True Then
            gridTEPrint.Columns(11).Visible = True
        Else
            gridTEPrint.Columns(11).Visible = False
        End If
        If ViewState.Item("Show_ApprovalStatus") = True Then
            gridTEPrint.Columns(12).Visible = True
        Else
            gridTEPrint.Columns(12).Visible = False
        End If
        If ViewState.Item("Show_OT") = True Then
            gridTEPrint.Columns(13).Visible = True
        Else
            gridTEPrint.Columns(13).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Builds an ORDER BY from the clicked column and rebinds the grid.
    ''' </summary>
    Private Sub gridTEPrint_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridTEPrint.SortCommand
        Dim sBy As String = Session("ViewBy")
        Dim gs_Employee As String = Session("gs_Employee_CusLabels_0")
        Dim gs_Project As String = Session("gs_Project_CusLabels_0")
        Dim gs_Vendor As String = Session("VNDRCustonLabel")
        Dim sEmpFilter As String = ""

        Dim sLastSort As String
        Dim sSort As String = e.SortExpression.ToString 'Grab Field Name
        ' The generic ID sort key becomes the real qualified column for the current view mode.
        If sSort = "ID" Then
            If sBy = gs_Employee Or sBy = gs_Vendor Then
                sSort = "TimeEntry.ProjectID"
            Else
                sSort = "TimeEntry.EmployeeID"
            End If
        End If

        ' Clicking the same field again flips the direction, and a new field starts ascending. For
        ' example, TEDate gives TEDate ASC, TEDate again gives TEDate DESC, and aHours then gives
        ' aHours ASC.
        If Session("fs_LastSortField") = sSort Then
            'Toggle Sort Direction
            If Session("fs_LastSortOrder") = "ASC" Then
                sLastSort = sSort & " DESC"
                Session("fs_LastSortOrder") = "DESC"
            Else
                sLastSort = sSort & " ASC"
                Session("fs_LastSortOrder") = "ASC"
            End If
        Else
            sLastSort = sSort & " ASC"
            Session("fs_LastSortOrder") = "ASC"
        End If
        Session("fs_LastSortField") = sSort 'Field to be sorted by

        ' fp_BindGrid saves this clause in fs_OrderBy, and the new order is applied to the grid
        ' query only, not to the totals.
        fp_BindGrid(sBy, gs_Employee, gs_Project, gs_Vendor, sEmpFilter, "ORDER BY " & sLastSort)
    End Sub

    ''' <summary>
    ''' Clears the shared filter and registers a script that closes the browser window when the
    ''' response loads.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Session("TC_Where") = ""
        Page.ClientScript.RegisterClientScriptBlock(GetType(wbfrmPrintTC), "MyWin", "<script language=Javascript>window.close();<" & "/" & "script>")
    End Sub
End Class
