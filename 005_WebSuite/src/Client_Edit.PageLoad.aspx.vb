' Sets up the client edit page on each request. It first checks the session and the client
' permission, ending the response early if either fails. On the first request it reads the user's
' saved settings, fills the fee schedule combos, and either opens the client named in the query
' string or starts a new one. On every request it then loads the general and details sections and
' rebuilds the project and employee lookup tables kept in session. ViewState("ClientOPMode") and
' Session("ClientMode") mirror each other, so the edit or new mode survives a lost session. The
' project and employee filters pass through fp_QuoteFilterList before being placed in SQL.
Option Explicit On

Imports System.Web.UI
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Jayrock.Json.Conversion

Partial Public Class Client_Edit
    Inherits BasePage

#Region "Form Control"
    'These sub hieararchy m/b called (after any initial load processing)
    'in following sequence
    '(1)   Page Load
    '(2)   Postback Event

    ''' <summary>
    ''' Main detailed information about Clients.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lsImageCount As String
        Dim lsTaskCount As String
        ' When the stored session ID no longer matches, the mode kept in ViewState is copied back
        ' into the session and a renew flag is set, so the block below can reload the client ID
        ' from the query string.
        If Session("ID") <> Session.SessionID Then
            Session("ClientMode") = ViewState("ClientOPMode")
            ViewState("ClientSessionRenew") = "True"
        End If
        gp_HandleSessionTimeout(ViewState)
        ' Checked again after gp_HandleSessionTimeout; if the session still doesn't match, the
        ' expiry message is written and Response.End stops all further processing of the page.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Users without the client permission get the permission message and the response ends
        ' here, before any data is loaded.
        If Session("MainSecurity_CLIENT") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        Me.Page.Title = Session("Client_CustomLabel")
        txtDecPlaces.Value = System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")
        gp_AddGlobalClientVar(Page)

        ' Runs once per renewal: in Edit mode the client ID is taken back from the query string,
        ' and the flag is reset so later postbacks skip this.
        If ViewState("ClientSessionRenew") = "True" Then
            If ViewState("ClientOPMode") = "Edit" Then
                Session("cClientID") = Request.QueryString("ClientID")
            End If
            ViewState("ClientSessionRenew") = "False"
        End If
        If Not Page.IsPostBack Then
            'This is security code for Client
            If Request.QueryString("FromPC") IsNot Nothing AndAlso Request.QueryString("FromPC") Then
                gf_GetClientSecurity(Session("gs_UserID").ToString, Me.Page)
                fp_GetProjectSecurity(Session("gs_UserID").ToString)

            End If
            fp_ImplementClientSecurity()
            'straight away assign the value of the client 
            Session("fs_ClieLastSortOrder") = "ASC"
            ' Builds a lowercase short date pattern with a two digit year, e.g. "M/d/yyyy" becomes
            ' "m/d/yyyy" and then "m/d/yy".
            currentDateString.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            ' add date range options 
            gp_FillDateRangeOptions(ddDateRange)

            ' A wide default range that fp_GetClientSettings replaces with the user's saved date
            ' filter.
            txtDateFrom.Text = "01/01/1970"
            txtDateTo.Text = "01/01/2099"
            fp_GetClientSettings()
            fp_PopulateCombos()
            ' A ClientID in the query string opens an existing client; paging values are kept so
            ' the grid row can be reselected, and if pRowindex is present then
            ' RowIndexForSelection must be numeric too or Integer.Parse throws.
            If Request.QueryString("ClientID") <> Nothing Then
                If Request.Params("pRowindex") <> Nothing Then
                    ViewState("rowIndex") = Integer.Parse(Request.Params("pRowindex"))
                    ViewState("RowIndexForSelection") = Integer.Parse(Request.Params("RowIndexForSelection"))
                    ViewState("CurrentPageNo") = Request.Params("CurrentPageNo")
                End If
                gridClient_EitIndexChanged("")
                hdnClientViewFocus.Value = 3
            Else
                ' No ClientID means a new client: the session client ID is cleared and the New
                ' link is disabled.
                fp_ClickNew()
                Session("cClientID") = ""
                lnkNew.Enabled = False
            End If
            fp_HideShowControls()
            fp_EnableDisableControls()

            ' The attachment and task counts are shown as tooltips, read after the client has been
            ' loaded into txtCliID.
            lsImageCount = gf_GetLinkFilesCount(4, txtCliID.Text.Trim(), 0)
            lnkAttachFiles.ToolTip = lsImageCount
            lsTaskCount = gf_GetTodoListsCount(2, txtCliID.Text.Trim(), 0)
            cmdViewTasks.ToolTip = lsTaskCount
            lnkViewTasks.ToolTip = lsTaskCount
            'Filter Condition
            chkFilters.Checked = gf_GetSettings(Session("cnGlobal"), "FILTER_SWITCH_CLIENT", "0", True, Session("gs_UserID").ToString(), False)
            ViewState("NotesTextClient") = gf_GetNotesCount(txtCliID.Text, enTables.Clients)
        End If

        ' Everything from here runs on postbacks as well as on the first request.
        Session("MainImageCover") = True
        fp_ClientGeneralLoad()
        fp_ClientDetailsLoad()

        If Session("ClientMode") & "" = "New" Then
            lnkUpdate.Enabled = False
            cmdContact.Enabled = False
            LnkContact.Enabled = False
        End If
        ' In Edit mode the tooltips are refreshed on every request, so they follow the client
        ' currently in txtCliID.
        If Session("ClientMode") & "" = "Edit" Then
            lsTaskCount = gf_GetTodoListsCount(2, txtCliID.Text.Trim(), 0)
            cmdViewTasks.ToolTip = lsTaskCount
            lnkViewTasks.ToolTip = lsTaskCount
            lsImageCount = gf_GetLinkFilesCount(4, txtCliID.Text.Trim(), 0)
            lnkAttachFiles.ToolTip = lsImageCount
        End If
        ' Saving the mode back into ViewState is what lets the session check at the top restore it
        ' after the session is lost.
        ViewState("ClientOPMode") = Session("ClientMode")

        If Not Page.IsPostBack Then
            ' Coming from the write checks screen, a new client is started at once and a startup
            ' script adjusts the page margin.
            If Request.QueryString("FromWriteChecks") IsNot Nothing Then
                If Request.QueryString("FromWriteChecks") = "true" Then
                    ViewState("FromWriteChecks") = True
                    lnkNew_Click(Nothing, Nothing)
                    Page.ClientScript.RegisterStartupScript(GetType(Client_Edit), "Alert Message", "<script language=Javascript> fp_AddLeftMarginToMainDiv(); </script>")
                End If
            End If
        End If

        ' The project address update runs only when the posted hidden field equals "1".
        If Request("hdnUpdateProjectAddress") IsNot Nothing AndAlso Not Request("hdnUpdateProjectAddress") = "" AndAlso Request("hdnUpdateProjectAddress") = "1" Then
            fp_UpdateProjectAddress()
        End If
    End Sub

    ''' <summary>
    ''' This gets the filter value for active or inactive projects that was greater than specific date.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_GetClientSettings()
        Dim ldFromDate As DateTime
        Dim ldToDate As DateTime
        Dim larrDateranges() As String
        ' The session's MaximumRecords value is the fallback when no MAX_RECORDS setting exists.
        fs_MaxRecords = gf_GetSettings(Session("cnGlobal"), "MAX_RECORDS", Session("MaximumRecords"), False, "", False)
        ' The sort clause is stored ready to append to a query, defaulting to "ORDER BY
        ' Client.ClientID".
        Session("fs_ClieOrderBy") = "ORDER BY " & gf_GetSettings(Session("cnGlobal"), "CLIENT_GRID_SORTFLD", "Client.ClientID", True, Session("gs_UserID").ToUpper, False)
        chk_Status.Checked = gf_GetSettings(Session("cnGlobal"), "SHOW_ACTIVE_CLIENT", "0", True, Session("gs_UserID").ToUpper, False)
        ' The autocomplete and last filter settings are read only once per session and then reused
        ' from the session.
        If Session("TURN_OFF_AUTOCOMPLETE") Is Nothing Then
            Session("TURN_OFF_AUTOCOMPLETE") = CBool(gf_GetSettings(Session("cnGlobal"), "TURN_OFF_AUTOCOMPLETE", "0", True, Session("gs_UserID").ToUpper, False))
        End If
        If Session("LAST_FILTER_CLIENT_ACCOUNT") Is Nothing Then
            If String.IsNullOrEmpty(Session("LAST_FILTER_CLIENT_ACCOUNT")) Then
                Session("LAST_FILTER_CLIENT_ACCOUNT") = gf_GetSettings(Session("cnGlobal"), "LAST_FILTER_CLIENT_ACCOUNT", "This Year", True, Session("gs_UserID").ToUpper, False)
            End If
        End If

        ' A custom range is saved as three pipe separated parts, e.g. "Custom|d1|d2" splits into
        ' the dropdown text and the from and to dates.
        If Session("LAST_FILTER_CLIENT_ACCOUNT").ToString().Contains("Custom") Then
            larrDateranges = Session("LAST_FILTER_CLIENT_ACCOUNT").ToString().Split("|")
            ddDateRange.SelectedIndex = ddDateRange.Items.IndexOf(ddDateRange.Items.FindByText(larrDateranges(0)))
            txtDateFrom.Text = larrDateranges(1)
            txtDateTo.Text = larrDateranges(2)
        Else
            ' Named ranges such as the default "This Year" are turned into dates by
            ' gp_selStaticDate, which is the only thing that assigns ldFromDate and ldToDate; they
            ' are then shown as text in the current culture's format.
            ddDateRange.SelectedIndex = ddDateRange.Items.IndexOf(ddDateRange.Items.FindByText(Session("LAST_FILTER_CLIENT_ACCOUNT")))
            gp_selStaticDate(ddDateRange.SelectedItem.Text, ldFromDate, ldToDate)
            txtDateFrom.Text = ldFromDate
            txtDateTo.Text = ldToDate
        End If
    End Sub

    ''' <summary>
    ''' Enable or Disable the task controls
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_EnableDisableControls()
        ' Task controls follow the client ID box: they are enabled only while the box is locked
        ' (an existing client) and disabled while it is editable.
        If txtCliID.Enabled = False Then
            cmdTasks.Enabled = True
            lnkTasks.Enabled = True
            cmdViewTasks.Enabled = True
            lnkViewTasks.Enabled = True
        Else
            cmdTasks.Enabled = False
            lnkTasks.Enabled = False
            cmdViewTasks.Enabled = False
            lnkViewTasks.Enabled = False

        End If
    End Sub
    Private Sub fp_PopulateCombos()
        Dim lsSql As String = ""
        Dim ldt As DataTable   'Dataview To pick up the lookup data
        Dim ldr As DataRow
        Try
            ' SQL Server joins the text with + and coalesce, so a null name gives "FS1 |. "
            ' instead of a null row; other providers use & with double quoted literals.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSql = "SELECT FSID, FSID + ' |. ' + coalesce(FSName,'')  as myText "
            Else
                lsSql = "SELECT FSID, FSID & "" |. ""  & FSName   as myText "
            End If
            lsSql = lsSql & " FROM FeeSchedule WHERE (status IS NULL OR status = 'Active') ORDER BY FSID;"
            ldt = gf_GetDataTable(Session("cnGlobal"), lsSql, 0, 10, Session("MaximumRecords"), True)
            ' A blank first row lets the combo show no selection.
            ldr = ldt.NewRow
            ldr(0) = ""
            ldt.Rows.InsertAt(ldr, 0)
            cmbsFS.DataSource = ldt
            cmbsFS.DataBind()
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")

        End Try

        ' The second combo has its own Try, so it is still filled when the first query fails.
        Try
            lsSql = String.Empty
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSql = "SELECT FSExpID, FSExpID + ' |. ' + coalesce(FSName,'')  as myText "
            Else
                lsSql = "SELECT FSExpID, FSExpID & "" |. ""  & FSName   as myText "
            End If
            lsSql = lsSql & " FROM FeeScheduleExp WHERE (status IS NULL OR status = 'Active') ORDER BY FSExpID;"
            dt = Nothing
            dt = gf_GetDataTable(Session("cnGlobal"), lsSql, 0, 10, Session("MaximumRecords"), True)
            ldr = dt.NewRow
            ldr(0) = ""
            dt.Rows.InsertAt(ldr, 0)
            cmbFSExp.DataSource = dt
            cmbFSExp.DataBind()

        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")

        End Try
    End Sub



    ''' <summary>
    ''' clientgeneral.htm Initial Load
    ''' Code specific to cleint general tabs
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_ClientGeneralLoad()
        Try
            ' Only the two known modes change the ID box; any other mode leaves it as it is.
            If Session("ClientMode") & "" = "Edit" Then
                txtCliID.Enabled = False
            ElseIf Session("ClientMode") & "" = "New" Then
                txtCliID.Enabled = True

            End If
        Catch ex As Exception
        End Try

        ' Security and custom labels are applied only on the first request, but the lookup tables
        ' below are rebuilt on every request.
        If Page.IsPostBack = False Then
            fp_ImplementClientSecurityClientGeneral()
            fp_DisplayCustomLabelsClientGeneral()
        End If
        fp_FillProjectID()
        fp_FillClientManager()
        fp_HideShowControlsClientGeneral()
    End Sub
    Private Sub fp_ImplementClientSecurityClientGeneral()
        ' Permissions come straight from session flags, and in New mode Update stays disabled
        ' whatever the flag says.
        lnkUpdate.Enabled = Session("AllowUpdate_Client")
        chkAutoAdd.Enabled = Session("AllowAutoAddProject")
        txtcProjectID.Enabled = Session("AllowAutoAddProject")
        txtProjCode.Enabled = Session("AllowAutoAddProject")
        txtProjPhase.Enabled = Session("AllowAutoAddProject")
        If Session("ClientMode") & "" = "New" Then
            lnkUpdate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' fill ProjectID combobox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_FillProjectID()
        Dim lsql, lFilterEntries As String
        Dim ldt As DataTable   'Dataview To pick up the lookup data
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsql = "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID "
            Else
                lsql = "SELECT  ProjectID & "" |. "" & ProjectName  as ID "
            End If
            lsql = lsql & " FROM Project "
            ' for supervisor level security we are allowing access to all employess
            ' if global supervisor setting is set to No, then we will use 
            ' level2 security logic to provide access
            If Session("giClient_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsql = lsql & " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "') EC "
                lsql = lsql & " ON Project.ProjectID = EC.ControlID "
            End If
            lsql = lsql & " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "
            lFilterEntries = gf_GetSettings(Session("cnGlobal"), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")), False)
            ' A trailing comma is dropped from the saved list before it is quoted.
            If lFilterEntries.EndsWith(",") Then
                lFilterEntries = lFilterEntries.Substring(0, lFilterEntries.Length - 1)
            End If
            If chkFilters.Checked Then
                If lFilterEntries <> "" Then
                    lsql = lsql & "AND ProjectID IN(" & fp_QuoteFilterList(lFilterEntries) & ") "
                End If
            End If
            lsql = lsql & " ORDER BY ProjectID;"
            ldt = gf_GetDataTable(Session("CnGlobal"), lsql, 1, 10, Session("MaximumRecords"), True)
            ' The table is kept in session under cProjectTableAjax instead of being bound to a
            ' control here.
            Session("cProjectTableAjax") = ldt
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' fill ClientManager combobox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_FillClientManager()
        Dim lsql, lFilterEntries As String
        Dim ldt As DataTable   'Dataview To pick up the lookup data
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Each row is one text value joining ID, last name, first name, middle initial and
                ' title with " |. ".
                lsql = "SELECT EmployeeID + ' |. ' + coalesce(EmpLName,'') + ' |. '  + coalesce(EmpFName,'') + ' |. ' + coalesce(EmpMI,'') + ' |. ' +  coalesce(EmpTitle,'') as ID"
            Else
                lsql = "SELECT EmployeeID & "" |. "" & EmpLName & "" |. ""  & EmpFName & "" |. "" & EmpMI & "" |. "" &  EmpTitle as ID"
            End If
            lsql = lsql & " FROM Employee WHERE ((Status IS NULL OR Status='Active')) "
            lFilterEntries = gf_GetSettings(Session("cnGlobal"), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")), False)
            If lFilterEntries.EndsWith(",") Then
                lFilterEntries = lFilterEntries.Substring(0, lFilterEntries.Length - 1)
            End If
            If chkFilters.Checked Then
                If lFilterEntries <> "" Then
                    lsql = lsql & "AND EmployeeID IN(" & fp_QuoteFilterList(lFilterEntries) & ") "
                End If
            End If
            lsql = lsql & " ORDER BY EmployeeID;"
            ldt = gf_GetDataTable(Session("CnGlobal"), lsql, 1, 10, Session("MaximumRecords"), True)
            ' As with projects, the employee table is kept in session instead of being bound here.
            Session("cEmployeeTableAjax") = ldt
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a stored comma separated filter list as a list of quoted SQL string literals
    ''' </summary>
    ''' <remarks></remarks>
    Private Function fp_QuoteFilterList(ByVal asEntries As String) As String
        ' Walks the list one character at a time, skipping commas and whitespace between items;
        ' e.g. "A1, 'B''2' x,C" gives the items A1, B'2 and C and returns "'A1','B''2','C'".
        Dim lItems As New System.Collections.Generic.List(Of String)
        Dim lValue As System.Text.StringBuilder
        Dim liPos As Integer = 0
        Dim liLen As Integer = asEntries.Length
        Do While liPos < liLen
            If asEntries(liPos) = ","c OrElse Char.IsWhiteSpace(asEntries(liPos)) Then
                liPos += 1
                Continue Do
            End If
            lValue = New System.Text.StringBuilder()
            ' A quoted item runs to its closing quote, and a doubled quote inside it is kept as
            ' one literal quote.
            If asEntries(liPos) = "'"c Then
                liPos += 1
                Do While liPos < liLen
                    If asEntries(liPos) = "'"c Then
                        If liPos + 1 < liLen AndAlso asEntries(liPos + 1) = "'"c Then
                            lValue.Append("'"c)
                            liPos += 2
                            Continue Do
                        End If
                        liPos += 1
                        Exit Do
                    End If
                    lValue.Append(asEntries(liPos))
                    liPos += 1
                Loop
                ' Any text after the closing quote, up to the next comma, is discarded (the " x"
                ' in the example).
                Do While liPos < liLen AndAlso asEntries(liPos) <> ","c
                    liPos += 1
                Loop
            Else
                ' An unquoted item is taken as it stands, up to the next comma or the end of the
                ' string.
                Do While liPos < liLen AndAlso asEntries(liPos) <> ","c
                    lValue.Append(asEntries(liPos))
                    liPos += 1
                Loop
            End If
            ' Each item is trimmed, its quotes are doubled again, and it is wrapped in single
            ' quotes so it can go inside the IN list.
            lItems.Add("'" & Replace(lValue.ToString().Trim(), "'", "''") & "'")
        Loop
        Return String.Join(",", lItems)
    End Function
#End Region

End Class
