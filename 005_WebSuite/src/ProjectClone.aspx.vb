Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data

Partial Public Class ProjectClone
    Inherits BasePage

#Region "PRIVATE DECLARATIONS"
    ''' <summary>
    ''' Holds the Project rows that fp_PopulateProjectDataTable loads for the project in
    ''' Session("ProjectID"); that method refills it only when it has no rows or when a refill is
    ''' requested.
    ''' </summary>
    Private f_dtProject As DataTable
    ''' <summary>
    ''' Adapter whose SELECT text fp_PopulateProjectDataTable replaces before it fills f_dtProject.
    ''' </summary>
    Dim OleDbDataAdapter1 As New OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Client rows for the grid, replaced on each fp_PopulateClientGrid call and then handed to
    ''' fp_BindGrid.
    ''' </summary>
    Dim f_dt As New DataTable
    ''' <summary>
    ''' Page-level counter that fp_BatchProjectsCalc sets to 0 before each phase recursion.
    ''' fp_CloneProjects_Recursion declares its own local nSuffix, which hides this field inside
    ''' that method, so duplicate numbering there starts again for every phase.
    ''' </summary>
    Dim nSuffix As Short = 0 'Suffix for duplicate phase code that we are cloning into
#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load on every request; its only work is the designer hook, which has no body
    ''' here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Every request first passes the session check. The first GET then sets up control scripts,
    ''' permissions, the cached project list, the default clone options and the client sources.
    ''' Later requests only refresh the client label texts and, for the "getclients" postback, the
    ''' client data.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Session("ID") is compared with the live session ID. When they differ the session is
        ' treated as expired: the timeout message is written and Response.End stops the request,
        ' so none of the setup below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' Setup runs only on the first request. On postbacks the controls keep the values the user
        ' set, including the ticked clone options that fp_CreateClone and lnkSave_Click read.
        If Not Page.IsPostBack Then
            'this checkbox is the control filter switch
            chkFilters.Checked = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FILTER_SWITCH_PROJECT_CLONE", "0", True, Session("gs_UserID").ToString(), False))

            ' Client scripts are attached before the controls render; fp_ControlAttributes only
            ' adds attributes and does no data access.
            fp_ControlAttributes()
            ' The three new-project inputs and the Save link are enabled only when the session
            ' grants AllowAddNew_Proj. The session value is converted to Boolean here, and
            ' PreRender uses the same flag to decide whether to attach the Save click script.
            txtCloneCode.Enabled = Session("AllowAddNew_Proj")
            txtClonePhase.Enabled = Session("AllowAddNew_Proj")
            txtCloneDescrpt.Enabled = Session("AllowAddNew_Proj")

            lnkSave.Enabled = Session("AllowAddNew_Proj")

            fp_MacSettings()
            ' Caches the selectable projects in Session("ProjCloneData"). The autocomplete set up
            ' in PreRender asks for that key through Proj_Engine.aspx, and
            ' fp_CloneProjects_Recursion checks the same table for IDs already taken, so it has to
            ' be filled before any clone runs on this page.
            fp_PopulateCloneCombo()
            ' The source project defaults to the project currently held in the session;
            ' fp_CreateClone later writes the chosen source back into the same session key.
            txtProjClone.Text = CType(Session("ProjectID"), String) ' Set default item
            txtCloneCode.Focus() 'Initial focus

            ' Default ticks are set only here, on the first request, so any changes the user makes
            ' to the checklist survive postbacks.
            fp_SetCustomLabelsSetting()
            ' Page index 0 with all rows; this fills gridClient, whose ticked rows the batch clone
            ' reads.
            fp_PopulateClientGrid(0, False)
            ' Builds Session("ClientDatas"), which the client textbox autocomplete asks for in
            ' PreRender.
            fp_PopulateAjaxTable()
            
        End If
        ' Runs on every request, not only the first, so the client captions follow the current
        ' value of Session("Client_CustomLabel").
        fp_DisplayCustomLabels()
        ' A postback whose event source is "getclients" rebuilds both the grid and the
        ' autocomplete table, so they match the filter and status checkboxes as they now stand.
        If Request.Form(postEventSourceID) = "getclients" Then
            fp_PopulateClientGrid(0, False)
            fp_PopulateAjaxTable()
        End If
    End Sub
    ''' <summary>
    ''' Builds three captions from the session's client label; for a label of "Customer" they read
    ''' "Clone for selected Customer(s)", "Show Active Customers Only" and "Customer:". Any
    ''' exception is swallowed, which leaves the captions as they were.
    ''' </summary>
    Private Sub fp_DisplayCustomLabels()
        Try
            chkCloneClients.Text = "Clone for selected " + Session("Client_CustomLabel") + "(s)"
            chk_Status.Text = "Show Active " + Session("Client_CustomLabel") + "s Only"
            Label6.Text = Session("Client_CustomLabel") + ":"
        Catch ex As Exception

        End Try
    End Sub
    Private Sub fp_MacSettings()
    End Sub
    ''' <summary>
    ''' Adds browser-side handlers: a change in the code or phase box runs getValue or getValue2,
    ''' leaving any of the three boxes runs CleanString on it, and key presses in the code box pass
    ''' through AlphaNumericOnly. The phase and description boxes get no key filter.
    ''' </summary>
    Private Sub fp_ControlAttributes()
        txtCloneCode.Attributes.Add("onchange", "javascript:getValue();")
        txtClonePhase.Attributes.Add("onchange", "javascript:getValue2();")

        txtCloneCode.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtClonePhase.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCloneDescrpt.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtCloneCode.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event);")

    End Sub
    ''' <summary>
    ''' Loads the projects the user may pick as clone source and caches them in the session for the
    ''' autocomplete. Each row holds ProjectID plus a display string of ProjectID, name, client and
    ''' employee joined by " |. ".
    ''' </summary>
    Private Sub fp_PopulateCloneCombo()
        'Create Datatable. This returns the datatable from data store.
        Dim l_dt As DataTable
        Dim l_SQLString As String

        ' In the "SQL" provider branch strings are joined with +, where one NULL part makes the
        ' whole result NULL, hence coalesce on ProjectName. The other branch joins with &, which
        ' treats Null as an empty string.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            l_SQLString = "SELECT ProjectID, ProjectID + ' |. ' + coalesce(ProjectName,'') + ' |. ' +  ClientID + ' |. ' + EmployeeID as ID "
        Else
            l_SQLString = "SELECT ProjectID, ProjectID & ' |. ' & ProjectName & ' |. ' &  ClientID & ' |. ' & EmployeeID as ID "
        End If
        l_SQLString += " FROM Project  "
        ' The list is narrowed to projects listed for the current user in EmployeeControl with
        ' ControlType 1, but only when employee control is not skipped for projects, security is
        ' on and the user is not SUPERVISOR; otherwise every project is listed.
        If (Session("giProject_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
            l_SQLString += " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE " & _
                           " ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC "
            l_SQLString += " ON Project.ProjectID = EC.ControlID "
        End If
        l_SQLString += " ORDER BY ProjectID;"

        ' The result is stored under ProjCloneData. fp_CloneProjects_Recursion later filters this
        ' cached table by ProjectID, so that check sees the projects as they were when the page
        ' was first loaded.
        l_dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString, 0, 10, CInt(Session("MaximumRecords")), True)
        Session("ProjCloneData") = l_dt

    End Sub
    ''' <summary>
    ''' Single clone path. It builds the new ID from code and phase, rejects blank codes and
    ''' duplicates, copies the source Project row into a new row with overrides picked by the
    ''' checklist, and inserts it through a command builder. After that it optionally clones phases,
    ''' control records, group links, to-dos and allocations. Checklist indexes, as lnkSave_Click
    ''' passes them to the batch path: 0 phases, 1 group associations, 2 rules, 3 to-do list, 5
    ''' allocations, 7 templates, 8 accounts, 9 class; index 4 drives project control and index 6
    ''' keeps the memo.
    ''' </summary>
    Private Sub fp_CreateClone()
        Dim l_Guid As New Guid
        Dim l_cmdObjCommandBldr As OleDbCommandBuilder
        Dim l_da As OleDbDataAdapter
        Dim l_dr As DataRow
        Dim l_dt As DataTable
        Dim NewProjID As String = String.Empty
        Dim ls_SQL As String

        Try

            ' Only the code is required. A blank phase is allowed and gives an ID ending in a
            ' colon. The early Exit Sub still passes through Finally, which clears the input
            ' boxes.
            If Trim(txtCloneCode.Text) = "" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectClone), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Project code cannot be left blank.') </script>")

                Exit Sub
            End If

            ' The new ID is code, colon and phase as typed; code "P100" with phase "01" gives
            ' "P100:01". The boxes are not trimmed here, but the duplicate check and the saved ID
            ' use the trimmed text.
            txtCloneID.Text = txtCloneCode.Text + ":" + txtClonePhase.Text
            Dim l_SourceProjectID As String = txtProjClone.Text
            ' The chosen source is written back to Session("ProjectID") because the queries below,
            ' and the log entry in fp_ClonePhase, read the source ID from the session.
            Session("ProjectID") = l_SourceProjectID

            'Check for Duplication on Project ID
            If ff_IsDuplicateProjectID(txtCloneID.Text.Trim) Then
                ' ff_IsDuplicateProjectID has already registered the alert, so this only stops the
                ' clone; Finally still clears the boxes.
                Exit Sub
            End If

            'Create Temporary Data Adapter only to update the database
            Dim l_SQLString As String = "SELECT * FROM Project WHERE ProjectID='" & Replace(Trim(Session("ProjectID")), "'", "''") & "' "
            ' SELECT * over the single source row gives the adapter the full Project schema. The
            ' command builder made from it generates the INSERT that Update uses for the added
            ' row.
            Dim cnADORS_DataAdapter As New OleDb.OleDbDataAdapter(l_SQLString, CType(Session("CnGlobal"), OleDb.OleDbConnection))
            Dim Dt_tmp As DataTable = New DataTable
            l_cmdObjCommandBldr = New OleDb.OleDbCommandBuilder(cnADORS_DataAdapter)
            cnADORS_DataAdapter.Fill(Dt_tmp)
            ' With option 0 (phases) ticked and the source found, the first branch copies the row
            ' and then clones the child phases. In every other case the second branch reloads the
            ' row and copies it without phases. If the source does not exist, Rows(0) in that
            ' branch raises an exception, which the outer handler turns into the error alert.
            If chklistProjectCloneSetting.Items(0).Selected = True And Dt_tmp.Rows.Count > 0 Then

                ' ItemArray copies every column value of the source into the new row; the lines
                ' after it overwrite only the columns that must differ.
                l_dr = Dt_tmp.NewRow()
                l_dr.ItemArray = Dt_tmp.Rows(0).ItemArray
                l_dr("ProjectID") = txtCloneID.Text.Trim
                Dim ChangecloneCodeSec As String = txtCloneCode.Text
                l_dr("ProjectCode") = txtCloneCode.Text.Trim
                l_dr("ProjectPhase") = txtClonePhase.Text
                ' This branch keeps the source's status; the second branch sets "Active" instead.
                l_dr("ProjectStatus") = Dt_tmp.Rows(0)("ProjectStatus")
                'Optionally, if the user wants to carry posting account information
                'from one project to another, add the account info here.
                If chklistProjectCloneSetting.Items(8).Selected Then

                    ' Appending "" turns DBNull into an empty string, so only non-empty account
                    ' IDs from the source are assigned.
                    If Dt_tmp.Rows(0)("IncomeAccountID") & "" <> "" Then
                        l_dr("IncomeAccountID") = Dt_tmp.Rows(0)("IncomeAccountID")
                    End If

                    If Dt_tmp.Rows(0)("ExpenseAccountID") & "" <> "" Then
                        l_dr("ExpenseAccountID") = Dt_tmp.Rows(0)("ExpenseAccountID")
                    End If

                    If Dt_tmp.Rows(0)("ARAccountID") & "" <> "" Then
                        l_dr("ARAccountID") = Dt_tmp.Rows(0)("ARAccountID")
                    End If

                    If Dt_tmp.Rows(0)("LiabilityAccountID") & "" <> "" Then
                        l_dr("LiabilityAccountID") = Dt_tmp.Rows(0)("LiabilityAccountID")
                    End If
                End If

                'Copy project class from the source project

                If chklistProjectCloneSetting.Items(9).Selected Then
                    ' A non-null ClassID that is not Guid.Empty is kept. Otherwise the
                    ' GENERAL_PROJECT_CLASS setting is parsed as a Guid, and when there is no
                    ' setting the class is left null. A setting that is not a valid Guid makes
                    ' Guid.Parse throw, which ends in the error alert.
                    If (Not IsDBNull(Dt_tmp.Rows(0)("ClassID"))) AndAlso CType(Dt_tmp.Rows(0)("ClassID"), Guid) <> Guid.Empty Then
                        l_dr("ClassID") = Dt_tmp.Rows(0)("ClassID")
                    Else
                        Dim lsProjectClass As String = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), _
                                                                "GENERAL_PROJECT_CLASS", _
                                                                String.Empty, False, "", False)
                        'If Class is not found in project record, the default project class setting is used.
                        If lsProjectClass <> String.Empty Then
                            l_dr("ClassID") = Guid.Parse(lsProjectClass)
                        Else
                            l_dr("ClassID") = DBNull.Value

                        End If

                    End If
                End If

                ' A blank description keeps the source's ProjectName from the copied values.
                If txtCloneDescrpt.Text.Trim <> "" Then l_dr("ProjectName") = txtCloneDescrpt.Text.Trim
                ' With option 6 unticked the memo is cleared. This branch stores an empty string;
                ' the second branch stores null.
                If chklistProjectCloneSetting.Items(6).Selected = False Then
                    l_dr("ProjectMemo") = ""
                End If
                ' With option 2 (rules) unticked the rule columns are reset. Seven are read from
                ' global settings with their fallback ("-1" for ShowACTSummary, "0" for the rest)
                ' and converted with CInt, so a non-numeric setting throws. The seventeen flags
                ' after them are set to 0.
                If chklistProjectCloneSetting.Items(2).Selected = False Then
                    l_dr("SkipTEEVal") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False))
                    l_dr("SkipELEval") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False))
                    l_dr("TEMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0", False, "", False))
                    l_dr("ELMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0", False, "", False))
                    l_dr("ShowACTSummary") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1", False, "", False))
                    l_dr("ShowGST") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "0", False, "", False))
                    l_dr("ACRateSwitch") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False))
                    l_dr("StopatLimit") = CInt(0)
                    l_dr("Use_EmpfromBudgetOnly") = CInt(0)
                    l_dr("ProjectControlOff") = CInt(0)
                    l_dr("Use_ACfromBudgetOnly") = CInt(0)
                    l_dr("Use_ECfromBudgetOnly") = CInt(0)
                    l_dr("PreventTEEL") = CInt(0)
                    l_dr("StopatCtrlHrs") = CInt(0)
                    l_dr("StopatCtrlExp") = CInt(0)
                    l_dr("AutoApproveTE") = CInt(0)
                    l_dr("AutoApproveEL") = CInt(0)
                    l_dr("UseProjectMemoOnInv") = CInt(0)
                    l_dr("AlwaysInBR") = CInt(0)
                    l_dr("NoTax") = CInt(0)
                    l_dr("ExpPartofContract") = CInt(0)
                    l_dr("PreventEL") = CInt(0)
                    l_dr("MSTNoItemTax") = CInt(0)
                    l_dr("METNoItemTax") = CInt(0)

                End If

                ' With option 7 unticked the four template file names are blanked; when it is
                ' ticked they come across from the source through ItemArray.
                If chklistProjectCloneSetting.Items(7).Selected = False Then
                    'don't pass along templates unless check box is enabled for clone
                    l_dr("ProjectInvoiceFile") = ""
                    l_dr("ProjectMIFile") = ""
                    l_dr("ProjectStatementFile") = ""
                    l_dr("ProjectJointInvFile") = ""
                End If

                ' The clone is always a top-level project with no parent and 0 percent complete,
                ' and the link ID columns are cleared so it carries none of the source's links.
                l_dr("ProjectIsPhase") = 0
                l_dr("ParentProjectID") = DBNull.Value
                l_dr("PercentComplete") = 0
                l_dr("SBALinkID") = DBNull.Value
                l_dr("PTLinkID") = DBNull.Value
                l_dr("MYOBLinkID") = DBNull.Value
                l_dr("QBLinkID") = DBNull.Value
                l_dr("QBClassID") = DBNull.Value
                ' A client typed in txtClientID replaces the source's client; an empty box keeps
                ' the copied one.
                If txtClientID.Text.Trim <> "" Then
                    l_dr("ClientID") = txtClientID.Text.Trim
                End If

                Dt_tmp.Rows.Add(l_dr)

                ' Update sends only rows in the Added state, so the loaded source row stays
                ' untouched and only the clone is inserted.
                cnADORS_DataAdapter.Update(Dt_tmp)
                Dim pcode As String = Trim(Session("ProjectID").ToString)

                Dim phase As String = ""
                Dim SuffixNumber As Integer = 0
                Dim pID As String = txtProjClone.Text.Trim
                ' Counts the direct phase children of the source; phases are stored with
                ' ProjectIsPhase = -1, the VB True value.
                Dim phaseCheck As String = "SELECT Count(ProjectID) FROM Project WHERE ParentProjectID = '" & Replace(pID, "'", "''") & "' AND ProjectIsPhase = -1;"
                phase = gf_ExecuteQueryScalar(phaseCheck, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                ' The scalar comes back as text, so both an empty result and "0" mean there are no
                ' phases to clone.
                If phase <> "" And phase <> "0" Then
                    If chklistProjectCloneSetting.Items(0).Selected = True Then
                        Dim NewCode As String = txtCloneCode.Text.Trim
                        Dim PhaseCode As String = txtClonePhase.Text.Trim
                        ' Passing an empty parent ID makes the recursion clone only the children,
                        ' because fp_ClonePhase runs in that method only when a parent ID is given
                        ' and the top-level row was already inserted above. The children then
                        ' receive parent ID NewCode:PhaseCode, which equals the ID just saved.
                        fp_CloneProjects_Recursion(pID, NewCode, PhaseCode, "", "", False, "", "")
                    End If

                End If


            Else
                ' Second branch: the table is emptied and the source row is reloaded with a fresh
                ' command builder, so the insert below uses the schema from this select.
                Dt_tmp.Clear()

                l_SQLString = "SELECT Project.* FROM Project WHERE ProjectID='" & Replace(Trim(Session("ProjectID")), "'", "''") & "'"
                cnADORS_DataAdapter.SelectCommand.CommandText = l_SQLString

                l_cmdObjCommandBldr = New OleDb.OleDbCommandBuilder(cnADORS_DataAdapter)

                cnADORS_DataAdapter.Fill(Dt_tmp)

                l_dr = Dt_tmp.NewRow()
                l_dr.ItemArray = Dt_tmp.Rows(0).ItemArray
                l_dr("ProjectID") = txtCloneID.Text
                l_dr("ProjectCode") = txtCloneCode.Text.Trim
                ' A blank phase is stored as null rather than as an empty string.
                If txtClonePhase.Text.Trim <> "" Then
                    l_dr("ProjectPhase") = txtClonePhase.Text.Trim
                Else
                    l_dr("ProjectPhase") = DBNull.Value
                End If
                ' Unlike the first branch, the clone restarts its lifecycle: status Active, start
                ' date now, no due date, not a phase and no parent.
                l_dr("ProjectStatus") = "Active"
                l_dr("ProjectStartDate") = Now()
                l_dr("DueDate") = DBNull.Value
                l_dr("ProjectIsPhase") = 0
                l_dr("ParentProjectID") = DBNull.Value
                l_dr("QBLinkID") = DBNull.Value
                l_dr("PercentComplete") = 0

                If chklistProjectCloneSetting.Items(8).Selected Then
                    If Dt_tmp.Rows(0)("IncomeAccountID") & "" <> "" Then
                        l_dr("IncomeAccountID") = Dt_tmp.Rows(0)("IncomeAccountID")
                    End If

                    If Dt_tmp.Rows(0)("ExpenseAccountID") & "" <> "" Then
                        l_dr("ExpenseAccountID") = Dt_tmp.Rows(0)("ExpenseAccountID")
                    End If

                    If Dt_tmp.Rows(0)("ARAccountID") & "" <> "" Then
                        l_dr("ARAccountID") = Dt_tmp.Rows(0)("ARAccountID")
                    End If

                    If Dt_tmp.Rows(0)("LiabilityAccountID") & "" <> "" Then
                        l_dr("LiabilityAccountID") = Dt_tmp.Rows(0)("LiabilityAccountID")
                    End If
                End If
                If chklistProjectCloneSetting.Items(9).Selected = True Then
                    If (Not IsDBNull(Dt_tmp.Rows(0)("ClassID"))) AndAlso CType(Dt_tmp.Rows(0)("ClassID"), Guid) <> Guid.Empty Then
                        l_dr("ClassID") = Dt_tmp.Rows(0)("ClassID")
                    Else
                        Dim ProjectClass As String = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), _
                                                              "GENERAL_PROJECT_CLASS", _
                                                              String.Empty, False, "", False)
                        'If Class is not found in project record, the default project class setting is used.
                        If ProjectClass <> String.Empty Then
                            l_dr("ClassID") = Guid.Parse(ProjectClass)
                        Else
                            l_dr("ClassID") = DBNull.Value
                        End If
                    End If
                End If

                If txtClientID.Text.Trim <> "" Then
                    l_dr("ClientID") = txtClientID.Text.Trim
                End If

                ' LastUpdated is stored in UTC.
                l_dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

                If txtCloneDescrpt.Text.Trim <> "" Then l_dr("ProjectName") = txtCloneDescrpt.Text.Trim
                If chklistProjectCloneSetting.Items(6).Selected = False Then
                    l_dr("ProjectMemo") = DBNull.Value
                End If

                ' Option 2 unticked applies the same settings and zero flags as the first branch.
                If chklistProjectCloneSetting.Items(2).Selected = False Then
                    l_dr("SkipTEEVal") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False))

                    l_dr("SkipELEval") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False))

                    l_dr("TEMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0", False, "", False))

                    l_dr("ELMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0", False, "", False))

                    l_dr("ShowACTSummary") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1", False, "", False))

                    l_dr("ShowGST") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "0", False, "", False))

                    l_dr("ACRateSwitch") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False))

                    l_dr("StopatLimit") = CInt(0)
                    l_dr("Use_EmpfromBudgetOnly") = CInt(0)
                    l_dr("ProjectControlOff") = CInt(0)
                    l_dr("Use_ACfromBudgetOnly") = CInt(0)
                    l_dr("Use_ECfromBudgetOnly") = CInt(0)
                    l_dr("PreventTEEL") = CInt(0)
                    l_dr("StopatCtrlHrs") = CInt(0)
                    l_dr("StopatCtrlExp") = CInt(0)
                    l_dr("AutoApproveTE") = CInt(0)
                    l_dr("AutoApproveEL") = CInt(0)
                    l_dr("UseProjectMemoOnInv") = CInt(0)
                    l_dr("AlwaysInBR") = CInt(0)
                    l_dr("NoTax") = CInt(0)
                    l_dr("ExpPartofContract") = CInt(0)
                    l_dr("PreventEL") = CInt(0)
                    l_dr("MSTNoItemTax") = CInt(0)
                    l_dr("METNoItemTax") = CInt(0)
                End If

                If chklistProjectCloneSetting.Items(7).Selected = False Then
                    'don't pass along templates unless check box is enabled for clone
                    l_dr("ProjectInvoiceFile") = ""
                    l_dr("ProjectMIFile") = ""
                    l_dr("ProjectStatementFile") = ""
                    l_dr("ProjectJointInvFile") = ""
                End If

                Dt_tmp.Rows.Add(l_dr)

                ' Update inserts only the added clone row.
                cnADORS_DataAdapter.Update(Dt_tmp)
            End If

            ' The new ID is left in the session so other pages can pick it up after this window
            ' closes.
            Session("NewPCloneID") = txtCloneID.Text.Trim
            ' Follow-up clones run only after the Project row is saved. The inner handler
            ' rethrows, so a failure here reaches the outer handler and shows the error alert even
            ' though the project row already exists.
            Try
                If chklistProjectCloneSetting.Items(4).Selected = True Then
                    ' Option 4 copies the ProjectControl rows and, through
                    ' ff_CloneProjectControlArchive, the archive rows as well.
                    fp_CloneProjectControl(l_SourceProjectID, txtCloneID.Text.Trim)
                End If
                If chklistProjectCloneSetting.Items(1).Selected = True Then
                    ' gp_UpdateGroupTables runs for the new ID before
                    ' fp_CloneProjectGroupAssociations copies the source's group memberships.
                    gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), txtCloneID.Text.Trim, "Project", CStr(Session("gs_DataProvider")), "")
                    fp_CloneProjectGroupAssociations(l_SourceProjectID, txtCloneID.Text.Trim)
                End If
                If chklistProjectCloneSetting.Items(3).Selected = True Then
                    fp_CloneProjectToDo(l_SourceProjectID, txtCloneID.Text.Trim)
                End If
                If chklistProjectCloneSetting.Items(5).Selected = True Then

                    fp_CloneProjectAllocations(l_SourceProjectID, txtCloneID.Text.Trim)
                End If
            Catch ex As Exception
                Throw
            End Try
            ' Closes this popup and asks the opener to refresh; if the opener call fails, the
            ' catch closes the window anyway.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectClone), "MyWin", "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
            
            Try
                ' The log entry uses the new row's ProjectID. Logging errors are ignored, so they
                ' cannot turn a finished clone into an error alert.
                WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "Clone", l_dr("ProjectID"))
            Catch ex As Exception

            End Try
        Catch ex As Exception

            ' Any failure above ends here with a generic alert. The key "Alert Message" is shared
            ' with the blank-code and duplicate alerts, and a client script block with the same
            ' type and key is registered only once per request.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectClone), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Status: Error occurred while cloning') </script>")

        Finally

            ' Runs on success, on error and on early exit alike, so the boxes are empty when the
            ' page renders again.
            txtCloneID.Text = ""
            txtCloneCode.Text = ""
            txtClonePhase.Text = ""
            txtCloneCode.Text = ""
            txtCloneDescrpt.Text = ""

        End Try
    End Sub

    ''' <summary>
    ''' Counts Project rows with the trimmed ID, with quotes doubled. Any count above 0 registers
    ''' the duplicate alert and returns True; for example, "P100:01" already saved gives a count of
    ''' 1 and True.
    ''' </summary>
    Private Function ff_IsDuplicateProjectID(ByVal ProjID As String) As Boolean
        Dim nCount As Integer = gf_ExecuteQueryScalar("SELECT Count(*) FROM Project WHERE ProjectID='" & Trim(ProjID).Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
        If nCount > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectClone), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','You have entered a duplicate Project ID. Code and Phase combination must be unique.'); </script>")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reloads the row for Session("ProjectID") into f_dtProject when the table has no rows or
    ''' FillTable is True; otherwise it leaves the rows it holds alone.
    ''' </summary>
    Private Sub fp_PopulateProjectDataTable(Optional ByVal FillTable As Boolean = False)
        If f_dtProject.Rows.Count < 1 Or FillTable Then
            OleDbDataAdapter1.SelectCommand.CommandText = "SELECT Project.* FROM Project WHERE ProjectID='" & Replace(CStr(Session("ProjectID")), "'", "''") & "'"
            OleDbDataAdapter1.Fill(f_dtProject)
        End If
    End Sub

    ''' <summary>
    ''' With chkCloneClients ticked, fp_BatchProjectsCalc makes one clone per ticked client row and
    ''' receives the checklist as flags. Otherwise a single clone is made from the text boxes, and
    ''' the project mode in the session is cleared.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        'Handle the clone button click : batch clone for the selected clients or a single clone
        If chkCloneClients.Checked = True Then
            fp_BatchProjectsCalc(txtProjClone.Text.Trim, txtCloneCode.Text.Trim, txtClonePhase.Text.Trim, txtCloneDescrpt.Text.Trim, chklistProjectCloneSetting.Items(2).Selected, chklistProjectCloneSetting.Items(1).Selected, chklistProjectCloneSetting.Items(7).Selected, chklistProjectCloneSetting.Items(3).Selected, chklistProjectCloneSetting.Items(5).Selected, chklistProjectCloneSetting.Items(0).Selected, chklistProjectCloneSetting.Items(8).Selected, chklistProjectCloneSetting.Items(9).Selected)
        Else
            fp_CreateClone()
            Session("ProjectMode") = ""
        End If
    End Sub


    ''' <summary>
    ''' Client-side handlers are attached late in the page cycle, so they use the checkbox and
    ''' session states as they stand after any postback event has run.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender


        ' Opens the full project list for txtProjClone and passes the session's employee-control
        ' skip flag, so the list can apply the same restriction as the cached project list.
        imgList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=1&ReqObj=1&CRul=True&reqtextbxName=txtProjClone&flts=False&SkipEmployeeControl=" & Session("giProject_SkipEmployeeControl") & "','divFullList','txtProjClone');")
        ' Typing a '[' clears the box. Each key up asks Proj_Engine.aspx for matches from the
        ' session key ProjCloneData, the table cached by fp_PopulateCloneCombo.
        txtProjClone.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ProjCloneData',false);")
        txtProjClone.Attributes.Add("autocomplete", "off")
        ' On leaving the box the match list is hidden; the call passes the " |. " separator that
        ' the cached display strings were built with.
        txtProjClone.Attributes.Add("onblur", "javascript:gf_HideListBox('lstMatch',this.id,'ProjectClone.aspx',' |. ')")


        ' Same lookup against ClientDatas from fp_PopulateAjaxTable; it also sets skipWarning and
        ' writes 3 into hdnSetFocus.
        txtClientID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/Proj_Engine.aspx?','ClientDatas',false);skipWarning=true;document.getElementById('hdnSetFocus').value =3;")
        txtClientID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtClientID')")
        txtClientID.Attributes.Add("autocomplete", "off")
        ' Keeps the value the box had on entry in hdnOldClient, so browser code can compare the
        ' old and new client.
        txtClientID.Attributes.Add("onfocus", "javascript:document.getElementById('hdnOldClient').value =document.getElementById('txtClientID').value;")

        ' The client full-list button gets one of four query strings: ShowActiveClientsOnly=yes or
        ' no comes from chk_Status, and flts=true or false comes from chkFilters. For example,
        ' both ticked gives flts=true&ShowActiveClientsOnly=yes.
        If chk_Status.Checked Then
            If chkFilters.Checked Then
                imgClientList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=true&ShowActiveClientsOnly=yes','divFullList','txtClientID',false);")
            Else
                imgClientList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=false&ShowActiveClientsOnly=yes','divFullList','txtClientID',false);")
            End If
        Else
            If chkFilters.Checked Then
                imgClientList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=true&ShowActiveClientsOnly=no','divFullList','txtClientID',false);")
            Else
                imgClientList.Attributes.Add("onClick", "javascript:GetFullList('txtBx=5&ReqObj=&reqtextbxName=txtClientAjax&flts=false&ShowActiveClientsOnly=no','divFullList','txtClientID',false);")
            End If
        End If

        ' The Save click script is attached only for users allowed to add projects.
        If Session("AllowAddNew_Proj") = True Then
            lnkSave.Attributes.Add("onclick", "javascript:displayPCMessage();")
        End If
        lnkCancel.Attributes.Add("onclick", "javascript:window.close()")

    End Sub
    ''' <summary>
    ''' Returns the IDs of all projects below the given one, at any depth, as a comma list of quoted
    ''' IDs without the root. For root A with children B and C and a grandchild D under B, the
    ''' result is 'B','D','C'. On an exception it logs and returns Nothing.
    ''' </summary>
    Function ff_GetAllChildNodes(ByVal pSelectedAccID As String) As String
        ' Concatenates the IDs of all child projects

        Dim SQLStr As String

        Dim dr As IDataReader = Nothing
        Dim drSub As IDataReader = Nothing
        Dim Taskparent As String = pSelectedAccID.Trim
        Dim sbIDs As New Text.StringBuilder
        Dim i As Integer = 1
        Dim arrTasks As New ArrayList
        arrTasks.Add(Taskparent)

        Try
            ' arrTasks acts as a queue: i walks through it while new children are appended, so the
            ' loop ends once every queued ID has been asked for its children.
            While arrTasks.Count >= i
                ' Quotes in the parent ID are doubled before it is placed in the SQL.
                SQLStr = "SELECT ProjectID from Project WHERE ParentProjectID = '" & Replace(arrTasks(i - 1).ToString, "'", "''") & "';"
                dr = gf_ExecuteReader(SQLStr, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                While dr.Read()
                    ' Skips IDs that are already queued, such as grandchildren added by the inner
                    ' loop on an earlier pass, so none is listed twice from here.
                    If arrTasks.Contains(dr("ProjectID")) Then Continue While
                    arrTasks.Add(dr("ProjectID"))
                    sbIDs.Append("'" & Replace(dr("ProjectID").ToString, "'", "''") & "',")

                    SQLStr = " SELECT ProjectID from Project WHERE ParentProjectID = '" & Replace(dr("ProjectID").ToString, "'", "''") & "';"
                    ' Looks one level further ahead and queues the grandchildren at once; they are
                    ' expanded later, when i reaches them.
                    drSub = gf_ExecuteReader(SQLStr, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                    While drSub.Read()
                        arrTasks.Add(drSub("ProjectID"))
                        sbIDs.Append("'" & Replace(drSub("ProjectID").ToString, "'", "''") & "',")
                    End While
                    gp_CloseReader(drSub)
                End While

                i += 1
                gp_CloseReader(dr)
            End While

            ' Drops the trailing comma. An empty builder stays empty, so a project with no
            ' children gives "".
            If sbIDs.Length <> 0 Then sbIDs = sbIDs.Remove(sbIDs.Length - 1, 1)
            Return sbIDs.ToString


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(dr)
            gp_CloseReader(drSub)
        End Try

    End Function

    ''' <summary>
    ''' After a source is picked, focus returns to the code box.
    ''' </summary>
    Protected Sub txtProjClone_TextChanged(sender As Object, e As EventArgs) Handles txtProjClone.TextChanged
        txtCloneCode.Focus()
    End Sub
    '******************************************************************************************************************************
    ' Determine project phase and processes the cloning if the project clone action is recursive
    ' Parameters: 
    '   strProjectID        : the project id selected for cloning
    '   strNewCode          : the new bare project id/code to be updated for the resulting project clone
    '   strNewPhase         : the new bare phase to be updated for the resulting project clone
    '   Desc                : new project description to apply on resulting project clone
    '   strParentProjID     : the new parent project id assigned as parent of the newly resulting project clone
    '   pcopyProjectControl : flag for project control archive and project control cloning
    ' Dependency references: 
    '  		- fp_ClonePhase
    '       - fp_CloneProjectControl
    '       - fp_CloneProjectAllocations
    '       - fp_CloneProjectToDo
    ' The project code is truncated so that the phase code can be added without
    ' exceeding the length of the project id.
    '*******************************************************************************************************************************
    Private Sub fp_CloneProjects_Recursion(ByVal strProjectID As String, _
                                            ByVal strNewCode As String, _
                                            ByVal strNewPhase As String, _
                                            ByVal Desc As String, _
                                            ByVal strParentProjID As String, _
                                            ByVal pcopyProjectControl As Boolean, _
                                            Optional ByVal pParentPhase As String = "", Optional ByVal pCloneClientID As String = "")

        ' On nested calls the parent's phase is appended to the code, capped at 54 characters;
        ' code "P100" with parent phase "01" becomes "P100-01". The top call has no parent ID and
        ' keeps the code as given.
        If strParentProjID <> "" AndAlso pParentPhase <> "" Then
            strNewCode = strNewCode + "-" + pParentPhase
            If strNewCode.Length > 54 Then
                strNewCode = strNewCode.Substring(0, 54)
            End If
        End If
        ' Only direct phase children are read here; deeper levels are reached by the recursive
        ' call made for each child.
        Dim strsql As String = "SELECT ProjectID, ProjectPhase FROM Project WHERE ParentProjectID = '" & Replace(strProjectID, "'", "''") & "' AND ProjectIsPhase = -1;"
        Dim MyDA As New OleDbDataAdapter(strsql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        Dim myDT As DataTable = New DataTable
        MyDA.Fill(myDT)

        Dim I As Short, X As Short
        X = CShort(myDT.Rows.Count)
        If X > 0 Then

            For I = 0 To X - 1
                Dim lsPhaseCode As String

                ' The phase comes from ProjectPhase or, when that is null, from the text after the
                ' last colon of the ID, capped at 10 characters; "ABC:PHASE-LONGNAME" gives
                ' "PHASE-LONG".
                If myDT.Rows(I)("ProjectPhase") IsNot DBNull.Value Then
                    lsPhaseCode = myDT.Rows(I)("ProjectPhase")
                Else
                    lsPhaseCode = myDT.Rows(I)("ProjectID").ToString.Substring(myDT.Rows(I)("ProjectID").ToString.LastIndexOf(":") + 1)
                    If lsPhaseCode.Length > 10 Then lsPhaseCode = lsPhaseCode.Substring(0, 10)
                End If
                'Generate Cloned Record Project ID
                Dim lstrChildCode As String = strNewCode
                ' The child's code extends the current code with the current phase, capped at 54
                ' characters.
                If strNewPhase <> "" Then
                    lstrChildCode = strNewCode + "-" + strNewPhase
                    If lstrChildCode.Length > 54 Then lstrChildCode = lstrChildCode.Substring(0, 54)
                End If
                ' The child's ID is its code, a colon and its phase, so with code "P100" and phase
                ' "01" a child with phase "A" gets "P100-01:A". The local suffix counter declared
                ' next starts at 1 for each child.
                Dim lstrNewProjID As String = lstrChildCode.Trim & ":" & lsPhaseCode
                'Append numeric suffix if duplicate
                Dim nSuffix As Short = 1
                ' A candidate is accepted when it is in neither the Project table nor the cached
                ' ProjCloneData table. Otherwise the phase loses any text from its last dash, is
                ' cut to 8 characters and gets "-n" added. "P100-01:A" already taken gives
                ' "P100-01:A-1", then "P100-01:A-2"; a phase "A-B" that clashes becomes "A-1".
                Do
                    If CInt(gf_ExecuteQueryScalar("SELECT COUNT(ProjectID) FROM Project WHERE ProjectID='" & Replace(lstrNewProjID, "'", "''") & "'", CType(Session("cnGlobal"), OleDb.OleDbConnection))) <= 0 AndAlso _
                CType(Session("ProjCloneData"), DataTable).Select("ProjectID='" & Replace(lstrNewProjID, "'", "''") & "'").Length <= 0 Then
                        ' The accepted ID goes to gp_UpdateGroupTables here, before the recursive
                        ' call below inserts its Project row.
                        gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), lstrNewProjID, "Project", CStr(Session("gs_DataProvider")), "")
                        Exit Do
                    Else
                        'If Phase code name is already contains suffix for a duplicate pahse code
                        '    exclude suffix. This will later be added to differentiate the duplicates
                        If lsPhaseCode <> vbNullString Then
                            If lsPhaseCode.LastIndexOf("-") >= 0 Then lsPhaseCode = lsPhaseCode.Remove(lsPhaseCode.LastIndexOf("-"))
                        End If
                        If lsPhaseCode.Length > 8 Then lsPhaseCode = lsPhaseCode.Substring(0, 8)

                        lstrNewProjID = lstrChildCode.Trim & ":" & lsPhaseCode & "-" & nSuffix.ToString
                    End If
                    nSuffix += 1
                Loop While nSuffix < Int16.MaxValue

                ' Recursion for this child. Its phase is the part of the accepted ID after the
                ' colon, its parent is this level's code and phase, and this level's phase becomes
                ' pParentPhase, so the child's own code is extended by it. The client argument is
                ' empty, so fp_ClonePhase takes the client from the parent row.
                fp_CloneProjects_Recursion(CType(myDT.Rows(I)("ProjectID"), String), strNewCode, lstrNewProjID.Substring(lstrNewProjID.IndexOf(":") + 1), Desc, strNewCode + ":" + strNewPhase, pcopyProjectControl, strNewPhase, "")
            Next
        End If

        ' Only nested calls write a row, and only after all their children have been processed, so
        ' phase rows are inserted deepest first; the caller writes the top-level row.
        If strParentProjID <> "" Then
            ' ProjectIsPhase -1 marks the new row as a phase of strParentProjID.
            fp_ClonePhase(strProjectID, strNewCode, strNewPhase, Desc, -1, strParentProjID, pCloneClientID)
            ' The per-phase follow-ups use the same checklist items as the single clone. The
            ' handler rethrows, so a failure stops the rest of the tree and reaches the caller.
            Try
                'Get related Project Control Records
                If chklistProjectCloneSetting.Items(4).Selected = True Then fp_CloneProjectControl(strProjectID, strNewCode & ":" & strNewPhase)
                If chklistProjectCloneSetting.Items(1).Selected = True Then
                    gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), strNewCode & ":" & strNewPhase, "Project", CStr(Session("gs_DataProvider")), "")
                    fp_CloneProjectGroupAssociations(strProjectID, strNewCode & ":" & strNewPhase)
                End If
                If chklistProjectCloneSetting.Items(3).Selected = True Then fp_CloneProjectToDo(strProjectID, strNewCode & ":" & strNewPhase)

                If chklistProjectCloneSetting.Items(5).Selected = True Then fp_CloneProjectAllocations(strProjectID, strNewCode & ":" & strNewPhase)

            Catch ex As Exception
                Throw
            End Try
        End If
        myDT.Dispose()
        myDT = Nothing
        MyDA.Dispose()
        MyDA = Nothing
    End Sub

    ''' <summary>
    ''' Copies one Project row to the ID cloneToCode:cloneToPhase. The new row gets either the given
    ''' client or, for phases, the parent's client and ParentProjectID. Calculated totals are
    ''' zeroed, link IDs are cleared, and the memo, rule and template options are applied from the
    ''' checklist before a command builder inserts the row. The function returns True or rethrows.
    ''' </summary>
    Function fp_ClonePhase(ByVal cloneFrom As String, ByVal cloneToCode As String, _
                            ByVal cloneToPhase As String, ByVal newDesc As String, _
                            Optional ByVal li_ProjectIsPhase As Integer = 0, _
                            Optional ByVal ls_ParentProjectID As String = "", _
                            Optional ByVal pCloneClientID As String = "") As Boolean

        Dim l_cmdObjCommandBldr As OleDbCommandBuilder
        Dim l_da As OleDbDataAdapter
        Dim ls_NewProjID, ls_SQL As String
        Dim l_ds As DataSet
        Try
            'Create Temporary Data Adapter only to update the database
            ls_SQL = ""
            l_da = New OleDbDataAdapter
            l_cmdObjCommandBldr = Nothing

            'Generate Cloned Record Project ID
            ls_NewProjID = cloneToCode & ":" & cloneToPhase

            l_ds = New DataSet

            'Create New DR and Copy the Source DR into the New DR

            ls_SQL = "SELECT Project.*  FROM Project WHERE ProjectID = '" & Replace(cloneFrom, "'", "''") & "';"
            ' SELECT * over the source row gives the command builder the full table schema it
            ' needs for the INSERT.
            l_da = New OleDbDataAdapter(ls_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            l_cmdObjCommandBldr = New OleDbCommandBuilder(l_da)
            If l_ds.Tables("TempClone") IsNot Nothing Then l_ds.Tables("TempClone").Clear()
            l_da.Fill(l_ds, "TempClone")


            If l_ds.Tables("TempClone").Rows.Count > 0 Then
                ' Rows are matched again by ID inside the loaded table. With no match nothing is
                ' added, and Update has nothing to send.
                Dim larrDRFrom() As DataRow = l_ds.Tables("TempClone").Select("ProjectID='" & Replace(cloneFrom, "'", "''") & "'")
                If larrDRFrom.Length > 0 Then
                    Dim l_drNew As DataRow
                    l_drNew = l_ds.Tables("TempClone").NewRow()
                    l_drNew.ItemArray = larrDRFrom(0).ItemArray
                    'Clone Client ID
                    If ls_ParentProjectID = "" Then
                        ' For a top-level clone with a client given, the client is replaced; when
                        ' it differs from the source's client, CliConID is cleared.
                        If pCloneClientID <> "" Then
                            l_drNew("ClientID") = pCloneClientID
                            If pCloneClientID <> larrDRFrom(0)("ClientID") Then l_drNew("CliConID") = DBNull.Value
                        End If
                    Else
                        ' For a phase the client follows the parent: the parent's ClientID is read
                        ' from the database, and an empty result keeps the copied client.
                        l_drNew("ParentProjectID") = ls_ParentProjectID
                        ls_SQL = "SELECT ClientID FROM PROJECT WHERE ProjectID = '" & gf_CleanString(ls_ParentProjectID) & "';"
                        Dim larrNewClientID = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If larrNewClientID <> "" Then l_drNew("ClientID") = larrNewClientID
                    End If

                    l_drNew("ProjectIsPhase") = li_ProjectIsPhase
                    l_drNew("ProjectCode") = cloneToCode
                    l_drNew("ProjectPhase") = cloneToPhase
                    l_drNew("ProjectID") = ls_NewProjID
                    If newDesc <> "" Then l_drNew("ProjectName") = newDesc
                    ' All calculated cost, billing, payment and hour totals, plus ProjectCost,
                    ' start at 0, so the clone carries none of the source's accumulated amounts.
                    l_drNew("calc_TotLaborCostWOExtra") = 0
                    l_drNew("calc_TotLaborCostExtra") = 0
                    l_drNew("calc_TotalLaborCostAmt") = 0
                    l_drNew("calc_TotalLaborBillAmtWOExtra") = 0
                    l_drNew("calc_TotalExtraLaborBillAmt") = 0
                    l_drNew("calc_TotalLaborBillAmt") = 0
                    l_drNew("calc_TotNonReimbExpCost") = 0
                    l_drNew("calc_TotReimbExpCost") = 0
                    l_drNew("calc_TotalExpCostAmt") = 0
                    l_drNew("ProjectCost") = 0
                    l_drNew("calc_TotalExpBillAmt") = 0
                    l_drNew("calc_TotalAmtBillable") = 0
                    l_drNew("calc_TotalAmtBilled") = 0
                    l_drNew("calc_TotalAmtPaid") = 0
                    l_drNew("calc_TotalAmtOwed") = 0
                    l_drNew("calc_RetainerPaid") = 0
                    l_drNew("calc_Total_bHours") = 0
                    l_drNew("calc_Total_aHours") = 0
                    l_drNew("QBLinkID") = DBNull.Value
                    l_drNew("SBALinkID") = DBNull.Value
                    l_drNew("PTLinkID") = DBNull.Value
                    l_drNew("MYOBLinkID") = DBNull.Value
                    l_drNew("PercentComplete") = 0

                    ' A status of "Main" is kept; any other status becomes "Active".
                    If l_drNew("ProjectStatus") <> "Main" Then
                        l_drNew("ProjectStatus") = "Active"
                    End If
                    If chklistProjectCloneSetting.Items(6).Selected = False Then
                        l_drNew("ProjectMemo") = ""
                    End If

                    ' With option 2 unticked, the rule columns go back to the global defaults and
                    ' the seventeen flags go to 0, the same values the single clone uses.
                    If chklistProjectCloneSetting.Items(2).Selected = False Then
                        l_drNew("SkipTEEVal") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False))

                        l_drNew("SkipELEval") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False))

                        l_drNew("TEMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0", False, "", False))

                        l_drNew("ELMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0", False, "", False))

                        l_drNew("ShowACTSummary") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1", False, "", False))

                        l_drNew("ShowGST") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "0", False, "", False))

                        l_drNew("ACRateSwitch") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False))

                        l_drNew("StopatLimit") = CInt(0)
                        l_drNew("Use_EmpfromBudgetOnly") = CInt(0)
                        l_drNew("ProjectControlOff") = CInt(0)
                        l_drNew("Use_ACfromBudgetOnly") = CInt(0)
                        l_drNew("Use_ECfromBudgetOnly") = CInt(0)
                        l_drNew("PreventTEEL") = CInt(0)
                        l_drNew("StopatCtrlHrs") = CInt(0)
                        l_drNew("StopatCtrlExp") = CInt(0)
                        l_drNew("AutoApproveTE") = CInt(0)
                        l_drNew("AutoApproveEL") = CInt(0)
                        l_drNew("UseProjectMemoOnInv") = CInt(0)
                        l_drNew("AlwaysInBR") = CInt(0)
                        l_drNew("NoTax") = CInt(0)
                        l_drNew("ExpPartofContract") = CInt(0)
                        l_drNew("PreventEL") = CInt(0)
                        l_drNew("MSTNoItemTax") = CInt(0)
                        l_drNew("METNoItemTax") = CInt(0)
                    End If

                    If chklistProjectCloneSetting.Items(7).Selected = False Then
                        l_drNew("ProjectInvoiceFile") = ""
                        l_drNew("ProjectMIFile") = ""
                        l_drNew("ProjectStatementFile") = ""
                        l_drNew("ProjectJointInvFile") = ""
                    End If

                    l_ds.Tables("TempClone").Rows.Add(l_drNew)

                    ' The log entry records the session's project ID, which fp_CreateClone set to
                    ' the source, not the new phase ID.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "New", Session("ProjectID") & " ")
                End If
            End If

            ' Update runs only when no row in the set has errors.
            If Not l_ds.HasErrors Then
                l_da.Update(l_ds, "TempClone")
            End If
            l_ds.Tables("TempClone").Dispose()

            'Group Security
            Try
                ' Group security errors are swallowed, so they do not fail the phase clone.
                gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_NewProjID, "Project", CStr(Session("gs_DataProvider")), "")
            Catch ex As Exception

            End Try

            fp_ClonePhase = True
        Catch Ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Copies every ProjectControl row of the source to the new project, with a new
    ''' ProjectControlID and the current UTC time, one INSERT per row. Errors while copying are
    ''' swallowed. The archive copy after the handler runs in every case.
    ''' </summary>
    Private Sub fp_CloneProjectControl(ByVal pProjectFrom As String, ByVal pProjectTo As String)

        Dim ldt_Data As DataTable
        Dim l_SQLString As String
        Dim i As Integer
        l_SQLString = ""

        'Get related Record Project Control Records
        l_SQLString = "SELECT ControlType, ControlID, Classification, Billable FROM ProjectControl CONTROL " & _
                    "WHERE ProjectID = '" & gf_CleanString(pProjectFrom) & "';"
        ldt_Data = Nothing
        Try
            ldt_Data = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString, True)
            If Not ldt_Data Is Nothing Then
                If ldt_Data.Rows.Count > 0 Then
                    For i = 0 To (ldt_Data.Rows.Count - 1)
                        l_SQLString = "INSERT INTO ProjectControl" & _
                                    "(ProjectControlID, ProjectID, ControlType,ControlID,LastUpdated,Classification,Billable) "

                        l_SQLString = (l_SQLString & "VALUES (")
                        ' Only the ID and the date are formatted for the session's provider; the
                        ' other values use the "JET" format.
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(Guid.NewGuid.ToString, "GUID", CType(Session("gs_DataProvider"), String)) & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(pProjectTo, "String", "JET") & ","
                        ' A null ControlType or Billable is passed on as the text "NULL".
                        If (IsDBNull(ldt_Data.Rows(i)("ControlType"))) Then
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString("NULL", "", "JET") & ","
                        Else
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("ControlType"), "Number", "JET") & ","
                        End If
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("ControlID") & "", "String", "JET") & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True), "Date", CType(Session("gs_DataProvider"), String)) & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("Classification") & "", "String", "JET") & ","
                        If (IsDBNull(ldt_Data.Rows(i)("Billable"))) Then
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString("NULL", "", "JET") & ""
                        Else
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("Billable"), "Number", "JET") & ""
                        End If

                        l_SQLString = l_SQLString & ");"
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString)
                    Next
                End If
            End If
        Catch ex As Exception
        Finally
            ldt_Data = Nothing
            l_SQLString = ""
        End Try
        ' Called with pAskFirst and pUserSelection both True, so the archive rows are always
        ' copied.
        ff_CloneProjectControlArchive(pProjectFrom, pProjectTo, True, True)


    End Sub
    ''' <summary>
    ''' Copies the ProjectControlArchive rows of the source to the new project when the decision is
    ''' True. With pAskFirst the decision is pUserSelection; otherwise it is True. Afterwards
    ''' gp_ArchiveProjectData runs for the new project whatever the decision was, and the decision
    ''' is returned.
    ''' </summary>
    Private Function ff_CloneProjectControlArchive(ByVal pProjectFrom As String, ByVal pProjectTo As String, _
Optional ByVal pAskFirst As Boolean = True, Optional ByVal pUserSelection As Boolean = True) As Boolean
        Dim ldt_Data As DataTable
        Dim l_SQLString As String
        Dim i As Integer
        Dim lbCloneProjControlYesNo As Boolean
        If pAskFirst Then
            lbCloneProjControlYesNo = pUserSelection
        Else
            lbCloneProjControlYesNo = True
        End If

        l_SQLString = "SELECT ControlType, ControlID, Classification, Billable FROM ProjectControlArchive CONTROL " & _
                    "WHERE ProjectID = '" & gf_CleanString(pProjectFrom) & "';"
        ldt_Data = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString, True)
        If Not ldt_Data Is Nothing Then
            If ldt_Data.Rows.Count > 0 Then
                If lbCloneProjControlYesNo = True Then
                    For i = 0 To (ldt_Data.Rows.Count - 1)
                        l_SQLString = "INSERT INTO ProjectControlArchive" & _
                                    "(ProjectControlID, ProjectID, ControlType,ControlID,LastUpdated,Classification,Billable) "

                        l_SQLString = (l_SQLString & "VALUES (")
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(Guid.NewGuid.ToString, "GUID", CType(Session("gs_DataProvider"), String)) & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(pProjectTo, "String", "JET") & ","
                        If (IsDBNull(ldt_Data.Rows(i)("ControlType"))) Then
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString("NULL", "Number", "JET") & ","
                        Else
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("ControlType"), "Number", "JET") & ","
                        End If
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("ControlID") & "", "String", "JET") & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(MakeUSDATE(Now.ToUniversalTime, True), "Date", CType(Session("gs_DataProvider"), String)) & ","
                        l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("Classification") & "", "String", "JET") & ","
                        If (IsDBNull(ldt_Data.Rows(i)("Billable"))) Then
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString("NULL", "Number", "JET") & ""
                        Else
                            l_SQLString = l_SQLString & gf_AppendSQLInsertString(ldt_Data.Rows(i)("Billable"), "Number", "JET") & ""
                        End If

                        l_SQLString = l_SQLString & ");"
                        gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString)
                    Next
                End If
            End If
        End If
        ldt_Data = Nothing

        'Need to archive cloned data anyway
        Dim larr_projectid As New ArrayList
        ' gp_ArchiveProjectData takes a list, so the single new ID is wrapped in an ArrayList.
        larr_projectid.Add(pProjectTo)
        gp_ArchiveProjectData(False, larr_projectid)

        Return lbCloneProjControlYesNo
    End Function

    Private Sub fp_CloneProjectToDo(ByVal pSourceProjectID As String, ByVal pNewID As String)
        Dim sSQL As String
        Dim i As Integer
        Dim myDA As OleDbDataAdapter
        Dim myDS As DataSet
        Dim myDT As DataTable
        Dim myDR As DataRow
        Dim olddr As DataRow
        Dim myCB As OleDbCommandBuilder

        myDS = New DataSet
        myDT = New DataTable

        Try
            sSQL = "SELECT * FROM ToDoTable WHERE LinkedRecordID='" & Replace(pSourceProjectID, "'", "''") & "' AND EntryType=3;"
            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)

            If Not myDT Is Nothing Then
                If myDT.Rows.Count > 0 Then
                    'to create a table object to get the schema

                    myDA = New OleDbDataAdapter("SELECT * FROM ToDoTable WHERE 1=2;", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    myCB = New OleDbCommandBuilder(myDA)

                    'make sure overwrite for concurrency
                    myCB.ConflictOption = ConflictOption.OverwriteChanges
                    myDA.Fill(myDS, "ToDo")

                    For Each olddr In myDT.Rows
                        myDR = myDS.Tables(0).NewRow
                        myDR.ItemArray = olddr.ItemArray

                        myDR("ToDoID") = Guid.NewGuid
                        myDR("LinkedRecordID") = pNewID
                        myDR("OwnerID") = Session("gs_UserID")
                        myDR("LastUpdated") = gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))
                        myDS.Tables(0).Rows.Add(myDR)
                    Next

                    ' Update inserts all the added rows in one call.
                    myDA.Update(myDS.Tables("ToDo"))
                End If
            End If
        Catch ex As Exception
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Ticks options 0, 1, 2, 4, 7, 8 and 9 by default and leaves 3 (to-do), 5 (allocations) and 6
    ''' (memo) unticked. When a custom project label is set, every "Project" in the option texts is
    ''' replaced by it; with the label "Job", a text such as "Project class" reads "Job class".
    ''' </summary>
    Private Sub fp_SetCustomLabelsSetting()
        chklistProjectCloneSetting.Items(0).Selected = True
        chklistProjectCloneSetting.Items(1).Selected = True
        chklistProjectCloneSetting.Items(2).Selected = True
        chklistProjectCloneSetting.Items(4).Selected = True
        chklistProjectCloneSetting.Items(7).Selected = True
        chklistProjectCloneSetting.Items(8).Selected = True
        chklistProjectCloneSetting.Items(9).Selected = True

        If Session("gs_Project_CusLabels_0") & "" <> "" Then
            For I As Integer = 0 To chklistProjectCloneSetting.Items.Count - 1
                If chklistProjectCloneSetting.Items(I).Text.Contains("Project") Then
                    chklistProjectCloneSetting.Items(I).Text = chklistProjectCloneSetting.Items(I).Text.Replace("Project", Session("gs_Project_CusLabels_0").ToString)
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' For each project group that holds the source, inserts a ProjectGroupDetail row for the clone
    ''' with a new GUID in braces and the current UTC time. The "SQL" provider gets the date in
    ''' quotes; the other provider gets it between # signs.
    ''' </summary>
    Private Sub fp_CloneProjectGroupAssociations(ByVal pID As String, ByVal clonedPid As String)
        Dim strsql As String
        strsql = "SELECT * FROM ProjectGroup WHERE PGID IN (Select PGID from ProjectGroupDetail where ProjectID='" & Replace(pID, "'", "''") & "');"
        Dim myDT As DataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), strsql, 0, 0, 0, True)
        Dim i As Integer
        If Not myDT Is Nothing Then
            If myDT.Rows.Count > 0 Then
                For i = 0 To (myDT.Rows.Count - 1)
                    strsql = "INSERT INTO ProjectGroupDetail(PGDetailID, ProjectID, PGID, LastUpdated)"
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        strsql += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(clonedPid, "'", "''") & "','" & (myDT.Rows(i)("PGID")) & "','" & (MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True)) & "');"
                    Else
                        strsql += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(clonedPid, "'", "''") & "','" & (myDT.Rows(i)("PGID")) & "',#" & (MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True)) & "#);"
                    End If
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), strsql)
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Copies the source's EmployeeProjectData rows to the new project with new LineIDs. Scheduling
    ''' data is reset (no start or end date, no predecessor, 0 delay, 0 percent) and the
    ''' notification flag is cleared. Errors are swallowed after the objects are disposed.
    ''' </summary>
    Private Sub fp_CloneProjectAllocations(ByVal pSourceProjectID As String, ByVal pNewID As String)
        Dim sSQL As String
        Dim i As Integer
        Dim myDA As OleDbDataAdapter
        Dim myDS As DataSet
        Dim myDT As DataTable
        Dim myDR As DataRow
        Dim olddr As DataRow
        Dim myCB As OleDbCommandBuilder

        myDS = New DataSet
        myDT = New DataTable

        Try
            sSQL = "SELECT * FROM EmployeeProjectData WHERE ProjectID='" & Replace(pSourceProjectID, "'", "''") & "';"
            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)

            If Not myDT Is Nothing Then
                If myDT.Rows.Count > 0 Then
                    'to create a table object to get the schema

                    myDA = New OleDbDataAdapter("SELECT * FROM EmployeeProjectData WHERE 1=2;", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    myCB = New OleDbCommandBuilder(myDA)

                    'make sure overwrite for concurrency
                    myCB.ConflictOption = ConflictOption.OverwriteChanges
                    myDA.Fill(myDS, "EmployeeProjectData")

                    For Each olddr In myDT.Rows
                        myDR = myDS.Tables(0).NewRow
                        myDR.ItemArray = olddr.ItemArray

                        myDR("LineID") = Guid.NewGuid
                        myDR("ProjectID") = pNewID
                        myDR("StartDate") = DBNull.Value
                        myDR("EndDate") = DBNull.Value
                        myDR("PercentComplete") = 0
                        myDR("PredecessorTask") = DBNull.Value
                        myDR("Delay") = 0


                        myDR("CreatedOn") = gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))
                        myDR("HasNotification") = 0
                        myDR("LastUpdated") = gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))
                        myDS.Tables(0).Rows.Add(myDR)

                    Next
                    myDA.Update(myDS.Tables("EmployeeProjectData"))
                End If
            End If

        Catch ex As Exception
            If myDA IsNot Nothing Then myDA.Dispose()
            myDS.Dispose()
            myDT.Dispose()
        Finally
            If myDA IsNot Nothing Then myDA.Dispose()
            myDS.Dispose()
            myDT.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Fills gridClient with two queries that use the same joins: a COUNT for the grid's virtual
    ''' item count, then the rows themselves. The row SQL with its ORDER BY is also kept in the
    ''' session, and binding caches the client IDs shown. Errors are swallowed, leaving the grid as
    ''' it was.
    ''' </summary>
    Public Sub fp_PopulateClientGrid(Optional ByVal PageNumber As Integer = 0, Optional ByVal NotAllRows As Boolean = False)
        Dim l_sql As String
        Dim l_ds As New DataSet
        Dim vCount As Integer = 0
        Dim l_orderby As String
        Try
            ' The page index is set straight from the argument; 0 and any other value both end up
            ' as that index.
            If PageNumber = 0 Then
                Me.gridClient.CurrentPageIndex = 0
            Else
                Me.gridClient.CurrentPageIndex = PageNumber
            End If
            Dim l_DisplayUnassignedRecords As String


            ' With chk_Status ticked, only clients with Status 'Active' are counted.
            If chk_Status.Checked = True Then
                l_sql = "SELECT COUNT(*) FROM Client "

                ' The security join keeps only clients that own at least one project listed for
                ' the user in EmployeeControl. It applies under the same three conditions as the
                ' project list, but with the client skip flag.
                If (Session("giClient_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    l_sql += "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    l_sql += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    l_sql += "EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC2 "
                    l_sql += "ON Project.ProjectID = EC2.ControlID) EC "
                    l_sql += "ON Client.ClientID = EC.ClientID "
                End If

                l_sql = l_sql & " WHERE Status='Active' "

            Else
                l_sql = "SELECT COUNT(*) FROM Client "

                If (Session("giClient_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    l_sql += "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    l_sql += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    l_sql += "EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC2 "
                    l_sql += "ON Project.ProjectID = EC2.ControlID) EC "
                    l_sql += "ON Client.ClientID = EC.ClientID "
                End If

            End If
            ' A SearchString in the query string adds search conditions to the count through
            ' clsSearch.
            Dim SearchString As String = IIf(Request.QueryString("SearchString") Is Nothing, String.Empty, Request.QueryString("SearchString"))
            If SearchString <> String.Empty Then
                Dim Search As New clsSearch.WSSearch(clsSearch.enModule.Client)
                l_sql = Search.AddWhereClause(l_sql, SearchString, True)
            End If
            ' The count sets VirtualItemCount for custom paging. The grid is only made visible
            ' here; a count of zero does not hide it.
            vCount = CType(gf_ExecuteQueryScalar(l_sql, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double"), Integer)
            gridClient.VirtualItemCount = vCount
            Session("ClientVirtualCount") = vCount
            If vCount > 0 Then
                gridClient.Visible = True
            End If
            If chk_Status.Checked = True Then
                l_sql = "SELECT Client.ClientID,Client.ClientCompany,Client.ClientFName,Client.ClientLName, Client.Status,Client.EmployeeID FROM Client "

                If (Session("giClient_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    l_sql += "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    l_sql += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    l_sql += "EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC2 "
                    l_sql += "ON Project.ProjectID = EC2.ControlID) EC "
                    l_sql += "ON Client.ClientID = EC.ClientID "
                End If

                l_sql = l_sql & " WHERE Status='Active' "
            Else
                l_sql = "SELECT Client.ClientID,Client.ClientCompany,Client.ClientFName,Client.ClientLName, Client.Status,Client.EmployeeID  FROM Client "

                If (Session("giClient_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    l_sql += "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    l_sql += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                    l_sql += "EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC2 "
                    l_sql += "ON Project.ProjectID = EC2.ControlID) EC "
                    l_sql += "ON Client.ClientID = EC.ClientID "
                End If

                ' This condition matches every row. It gives the query a WHERE clause, so the
                ' filter below can always be added with AND.
                l_sql = l_sql & " WHERE (Status Is NULL OR Status IS NOT NULL) "
            End If
            ' CLIENT_FILTERS is a per-user setting holding a list of client IDs, which goes into
            ' IN(...) as stored. It applies only when the filter switch is ticked and the list is
            ' not empty.
            l_DisplayUnassignedRecords = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "CLIENT_FILTERS", "", True, CStr(UCase(Session("gs_UserID"))), False)
            If chkFilters.Checked Then

                If l_DisplayUnassignedRecords <> "" Then
                    l_sql = l_sql + "AND Client.ClientID IN(" & l_DisplayUnassignedRecords & ") "

                End If
            End If


            SearchString = IIf(Request.QueryString("SearchString") Is Nothing, String.Empty, Request.QueryString("SearchString"))
            If SearchString <> String.Empty Then
                Dim Search As New clsSearch.WSSearch(clsSearch.enModule.Client)
                l_sql = Search.AddWhereClause(l_sql, SearchString, True)
            End If
            ' The select without ORDER BY is kept in fs_ClieSelect. The sort comes from
            ' fs_ClieOrderBy when that is set; otherwise the newest LastUpdated comes first.
            Session("fs_ClieSelect") = l_sql
            If Session("fs_ClieOrderBy") <> "" Then
                l_orderby = Session("fs_ClieOrderBy")
            Else
                l_orderby = " ORDER BY LastUpdated DESC"
            End If

            'Build sql for paging export.
            Session("fs_CliesSQL") = l_sql & l_orderby & ";"

            If NotAllRows = True Then
                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), CStr(Session("fs_CliesSQL")), True)
            Else
                f_dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), CStr(Session("fs_CliesSQL")), True)
            End If

            ' Binding also stores the client IDs in the session through fp_CopyCliIDToHastable.
            fp_BindGrid(gridClient, f_dt)

        Catch ex As Exception

        Finally
            l_sql = Nothing
            l_orderby = Nothing
            vCount = Nothing
            l_ds.Dispose()
            l_ds = Nothing
        End Try
    End Sub
    Private Sub fp_BindGrid(ByVal pgridClient As System.Web.UI.WebControls.DataGrid, ByVal pDT As DataTable)
        gp_BindGrid(pgridClient, pDT)
        fp_CopyCliIDToHastable(pDT)
    End Sub
    ''' <summary>
    ''' Maps "CliID" plus the row index to each non-empty ClientID and stores the map in the
    ''' session, replacing the previous one. Empty IDs leave gaps: rows "A", "" and "C" give CliID0
    ''' = A and CliID2 = C.
    ''' </summary>
    Private Sub fp_CopyCliIDToHastable(ByVal pdt As DataTable)
        Dim hashtable As New Hashtable
        For i As Integer = 0 To pdt.Rows.Count - 1
            If pdt.Rows(i).Item("ClientID") & "" <> "" Then
                hashtable.Add("CliID" & i, pdt.Rows(i).Item("ClientID"))
            End If
        Next
        Session("hashtblCliIDS") = hashtable
    End Sub

    ''' <summary>
    ''' Builds Session("ClientDatas") for the client autocomplete: ClientID plus a display string of
    ''' ID, last name, first name, company and employee joined by " |. ". Errors are swallowed,
    ''' leaving the previous table in the session.
    ''' </summary>
    Private Sub fp_PopulateAjaxTable()
        'Create Datatable. This returns the datatable from data store.    
        Dim l_dt As DataTable
        Dim l_SQLString As String
        Dim ls_Filters As String
        Try
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' coalesce keeps one NULL part from making the whole display string NULL in the
                ' "SQL" provider branch.
                l_SQLString = "SELECT Client.ClientID, Client.ClientID + ' |. ' + coalesce(ClientLName,'') + ' |. ' + coalesce(ClientFName,'') + ' |. ' +  coalesce(ClientCompany,'') + ' |. ' + coalesce(EmployeeID,'') as ID FROM Client "
            Else
                ' The VB literal doubles its quotes, so the SQL it produces joins the fields with
                ' & " |. " &.
                l_SQLString = "SELECT Client.ClientID, Client.ClientID & "" |. """ & "  & ClientLName & "" |. """ & "   & ClientFName & "" |. """ & "  & ClientCompany & "" |. """ & "  & EmployeeID  as ID  FROM Client "
            End If

            ' This restriction uses the project skip flag. Appending "" keeps a missing user ID
            ' from failing at ToUpper.
            If (Session("giProject_SkipEmployeeControl") = False) And (Session("gb_SecurityOn") = True) And ((Session("gs_UserID") & "").ToUpper <> "SUPERVISOR") Then
                l_SQLString += "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN "
                l_SQLString += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                l_SQLString += "EmployeeControl.EmployeeID = '" & Session("gs_UserID") & "') EC2 "
                l_SQLString += "ON Project.ProjectID = EC2.ControlID) EC "
                l_SQLString += "ON Client.ClientID = EC.ClientID "
            End If

            If Me.chk_Status.Checked = True Then
                ' Active-only here also keeps clients with no status, whereas the grid requires
                ' Status = 'Active'.
                l_SQLString += " WHERE (Status = 'Active'  OR Status Is Null) "
            Else
                ' 1=1 gives the query a WHERE clause, so the filter can be added with AND.
                l_SQLString += " WHERE 1=1 "
            End If
            ls_Filters = gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "CLIENT_FILTERS", "", True, CStr(UCase(Session("gs_UserID"))), False)
            If chkFilters.Checked Then

                If ls_Filters <> "" Then
                    l_SQLString = l_SQLString + "AND Client.ClientID IN(" & ls_Filters & ") "
                End If
            End If
            l_SQLString += " ORDER BY Client.ClientID;"
            l_dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), l_SQLString, 0, 10, CInt(Session("MaximumRecords")), True)
            Session("ClientDatas") = l_dt
        Catch ex As Exception

        End Try

    End Sub
#Region "Batch Project Cloning"

    ''' <summary>
    ''' Batch path. The source row is loaded once. For each ticked client row a copy is made whose
    ''' code comes from the client ID, made unique by a numeric suffix, with options taken from the
    ''' flags. Each copy is saved on its own; a failed save is rolled back and logged, and the loop
    ''' moves on to the next client. Phases, group links, to-dos and allocations follow for each
    ''' client, and the popup closes at the end.
    ''' </summary>
    Private Sub fp_BatchProjectsCalc(ByVal cloneFrom As String, ByVal cloneToCode As String, _
                            ByVal cloneToPhase As String, ByVal newDesc As String, _
                            Optional ByRef pCloneRules As Boolean = True, _
                            Optional ByRef pCloneGroupAssoc As Boolean = True, _
                            Optional ByRef pCloneTemplates As Boolean = True, _
                            Optional ByRef pCloneToDoList As Boolean = True, _
                            Optional ByRef pCloneAllocations As Boolean = True, _
                            Optional ByRef pClonePhases As Boolean = True, _
                            Optional pCloneProjectAccounts As Boolean = True, _
                            Optional pCloneProjectClass As Boolean = True)

        ' The first client whose source has phases settles whether phases are cloned; every later
        ' client follows lbClonePhaseChildren.
        Dim lbPhaseChoiceMade As Boolean
        Dim lbClonePhaseChildren As Boolean

        Try
            Dim i As Integer
            Dim larrSQL As String
            Dim da As OleDbDataAdapter
            Dim cmdObjCommandBldr As OleDbCommandBuilder
            Dim ds As DataSet = New DataSet
            larrSQL = "SELECT Project.* FROM Project WHERE ProjectID='" & Replace(Trim(cloneFrom), "'", "''") & "'"
            da = New OleDbDataAdapter(larrSQL, CType(Session("CnGlobal"), OleDb.OleDbConnection))
            cmdObjCommandBldr = New OleDbCommandBuilder(da)
            ' The same table collects every new row. Each Update sends only the rows added since
            ' the last successful one, because Update accepts the changes it saves.
            da.Fill(ds, "Project")

            For i = 0 To gridClient.Items.Count() - 1

                'check if checkbox is checked
                If CType(gridClient.Items(i).Cells(0).FindControl("chkSelectedlist"), CheckBox).Checked = True Then

                    Dim nSuffix As Integer = 0
                    ' The client comes from the grid cell under the ClientID column, found by
                    ' gp_GetCellIndex.
                    Dim pCode As String = gridClient.Items(i).Cells.Item(gp_GetCellIndex(gridClient, "ClientID")).Text.Trim
                    Dim PhaseCode As String = pCode & ":" & cloneToPhase
                    

                    ' The suffix grows until the ID is free: client "ACME" with phase "01" tries
                    ' "ACME:01", then "ACME1:01", then "ACME2:01" and so on, and the code takes
                    ' the same suffix.
                    Do While ff_ItemExists("Project", PhaseCode, "ProjectID")
                        nSuffix += 1
                        pCode = gridClient.Items(i).Cells.Item(gp_GetCellIndex(gridClient, "ClientID")).Text.Trim & nSuffix
                        PhaseCode = pCode & ":" & cloneToPhase
                    Loop


                    'Create New DR and Copy the Source DR into the New DR
                    Dim lrowSource() As DataRow = ds.Tables("Project").Select("ProjectID = '" & Replace(cloneFrom, "'", "''") & "'")
                    ' Finds the source row; rows added earlier in the loop have other IDs and do
                    ' not match.
                    If lrowSource.Length > 0 Then
                        Dim lr_NewRow As DataRow = ds.Tables("Project").NewRow()
                        lr_NewRow.ItemArray = lrowSource(0).ItemArray

                        lr_NewRow("ProjectCode") = pCode
                        lr_NewRow("ProjectID") = PhaseCode

                        If cloneToPhase.Trim <> "" Then lr_NewRow("ProjectPhase") = cloneToPhase
                        If newDesc <> "" Then lr_NewRow("ProjectName") = newDesc
                        lr_NewRow("ClientID") = gridClient.Items(i).Cells.Item(gp_GetCellIndex(gridClient, "ClientID")).Text.Trim

                        lr_NewRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

                        lr_NewRow("calc_TotLaborCostWOExtra") = 0
                        lr_NewRow("calc_TotLaborCostExtra") = 0
                        lr_NewRow("calc_TotalLaborCostAmt") = 0
                        lr_NewRow("calc_TotalLaborBillAmtWOExtra") = 0
                        lr_NewRow("calc_TotalExtraLaborBillAmt") = 0
                        lr_NewRow("calc_TotalLaborBillAmt") = 0
                        lr_NewRow("calc_TotNonReimbExpCost") = 0
                        lr_NewRow("calc_TotReimbExpCost") = 0
                        lr_NewRow("calc_TotalExpCostAmt") = 0
                        lr_NewRow("ProjectCost") = 0
                        lr_NewRow("calc_TotalExpBillAmt") = 0
                        lr_NewRow("calc_TotalAmtBillable") = 0
                        lr_NewRow("calc_TotalAmtBilled") = 0
                        lr_NewRow("calc_Total_bHours") = 0
                        lr_NewRow("calc_Total_aHours") = 0
                        lr_NewRow("calc_RetainerPaid") = 0
                        lr_NewRow("PercentComplete") = 0

                        ' The start date is today without a time, the due date is cleared, and the
                        ' clone has no parent.
                        lr_NewRow("ProjectStartDate") = DateTime.Now.Date
                        lr_NewRow("DueDate") = DBNull.Value
                        lr_NewRow("ParentProjectID") = DBNull.Value
                        lr_NewRow("QBLinkID") = DBNull.Value

                        ' The row is added before the option overrides below. Later edits keep it
                        ' in the Added state, so they are still part of the insert.
                        ds.Tables("Project").Rows.Add(lr_NewRow)

                        If chklistProjectCloneSetting.Items(6).Selected = False Then
                            lr_NewRow("ProjectMemo") = ""
                        End If
                        ' The batch rule reset also takes the two invoice link flags from
                        ' settings, which the single clone does not set.
                        If pCloneRules = False Then

                            lr_NewRow("SkipTEEVal") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False))
                            lr_NewRow("SkipELEval") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False))
                            lr_NewRow("TEMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_TE_MEMO_REQUIRED", "0", False, "", False))
                            lr_NewRow("ELMemoRequired") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_EL_MEMO_REQUIRED", "0", False, "", False))
                            lr_NewRow("ShowACTSummary") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1", False, "", False))
                            lr_NewRow("ShowGST") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_SHOW_GST", "0", False, "", False))
                            lr_NewRow("ACRateSwitch") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMPROJECT_USE_RATES_IN_ACTIVITY_CODES", "0", False, "", False))
                            lr_NewRow("LinkTEToInvoices") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMBILLREV_LINK_TEATTACHMENTS", "0", False, "", False))
                            lr_NewRow("LinkELToInvoices") = CInt(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMBILLREV_LINK_ELATTACHMENTS", "0", False, "", False))
                            lr_NewRow("StopatLimit") = CInt(0)
                            lr_NewRow("Use_EmpfromBudgetOnly") = CInt(0)
                            lr_NewRow("ProjectControlOff") = CInt(0)
                            lr_NewRow("Use_ACfromBudgetOnly") = CInt(0)
                            lr_NewRow("Use_ECfromBudgetOnly") = CInt(0)
                            lr_NewRow("PreventTEEL") = CInt(0)
                            lr_NewRow("StopatCtrlHrs") = CInt(0)
                            lr_NewRow("StopatCtrlExp") = CInt(0)
                            lr_NewRow("AutoApproveTE") = CInt(0)
                            lr_NewRow("AutoApproveEL") = CInt(0)
                            lr_NewRow("UseProjectMemoOnInv") = CInt(0)
                            lr_NewRow("AlwaysInBR") = CInt(0)
                            lr_NewRow("NoTax") = CInt(0)
                            lr_NewRow("ExpPartofContract") = CInt(0)
                            lr_NewRow("PreventEL") = CInt(0)
                            lr_NewRow("MSTNoItemTax") = CInt(0)
                            lr_NewRow("METNoItemTax") = CInt(0)
                        End If
                        ' Both flags are reset for every batch clone, whatever the options.
                        lr_NewRow("HasLinkedFiles") = CInt(0)
                        lr_NewRow("UseBudgetComparison") = CInt(0)

                        If pCloneTemplates = False Then
                            'don't pass along templates unless check box is enabled for clone
                            lr_NewRow("ProjectInvoiceFile") = ""
                            lr_NewRow("ProjectMIFile") = ""
                            lr_NewRow("ProjectStatementFile") = ""
                            lr_NewRow("ProjectJointInvFile") = ""
                        End If

                        ' With accounts unticked the account columns get empty strings, not nulls.
                        If pCloneProjectAccounts = False Then
                            lr_NewRow("IncomeAccountID") = ""
                            lr_NewRow("ExpenseAccountID") = ""
                            lr_NewRow("ARAccountID") = ""
                            lr_NewRow("LiabilityAccountID") = ""
                        End If

                        ' With the class option ticked, the source's ClassID is kept as copied; no
                        ' default class is looked up here.
                        If pCloneProjectClass = False Then lr_NewRow("ClassID") = DBNull.Value

                        ' A failed save or follow-up rejects all pending changes in the table, so
                        ' the failed row is not sent again with the next client, and the error is
                        ' logged instead of stopping the batch.
                        Try
                            da.Update(ds, "Project")
                            If pCloneGroupAssoc = True Then
                                fp_MakeGroupEntries(cloneFrom, PhaseCode)
                            Else
                                ' Without group copying, gp_UpdateGroupTables1 only adds the new
                                ' ID to the include-all project groups.
                                gp_UpdateGroupTables1(PhaseCode, "Project", "", False)
                            End If
                            If pCloneToDoList = True Then fp_CloneProjectToDo(cloneFrom, PhaseCode)
                            If pCloneAllocations = True Then fp_CloneProjectAllocations(cloneFrom, PhaseCode)
                        Catch ex As Exception
                            ds.Tables("Project").RejectChanges()
                            gp_LogExceptionHandler(ex, False, "")
                        End Try


                        'Store all phase proj in a dr collection/list
                        Dim nPhaseSQLString As String = "SELECT ProjectID,ParentProjectID,ProjectPhase FROM Project WHERE ProjectIsPhase = -1;"
                        ' All phase projects are reloaded for each client, after the previous load
                        ' is cleared, and then filtered to the source's direct children.
                        Dim dAdapter As New OleDbDataAdapter(nPhaseSQLString, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                        If ds.Tables("TempPhaseProjects") IsNot Nothing Then ds.Tables("TempPhaseProjects").Clear()
                        dAdapter.Fill(ds, "TempPhaseProjects")
                        Dim larrParentClone As DataRow()
                        larrParentClone = ds.Tables("TempPhaseProjects").Select("ParentProjectID = '" & Replace(cloneFrom, "'", "''") & "'")

                        If larrParentClone.Length > 0 Then
                            'the choice to clone the phases is taken once and kept for the following clients
                            If lbPhaseChoiceMade Then
                                If lbClonePhaseChildren Then
                                    Me.nSuffix = 0
                                    ' The recursion gets pCode and the batch phase, so the
                                    ' children get parent ID pCode:cloneToPhase, which is
                                    ' PhaseCode, the row just saved.
                                    fp_CloneProjects_Recursion(cloneFrom, pCode, cloneToPhase, "", "", False, "", "")
                                End If
                            ElseIf pClonePhases = True Then
                                Me.nSuffix = 0

                                'Call recursion for phase clones
                                fp_CloneProjects_Recursion(cloneFrom, pCode, cloneToPhase, "", "", False, "", "")
                                lbClonePhaseChildren = True
                            Else
                                lbClonePhaseChildren = False
                            End If
                            lbPhaseChoiceMade = True

                        End If


                        Try
                            ' Logging errors are ignored.
                            WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "Clone", PhaseCode)
                        Catch ex As Exception
                        End Try

                    End If


                End If


            Next

            ' The popup closes once, after all the ticked clients have been processed.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectClone), "MyWin", "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
           
        Catch ex As Exception
            ' Catch errors
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Counts rows in tblName where fieldName equals ID. The table and field names go into the SQL
    ''' as given; only the value has its quotes doubled. An exception makes the function return
    ''' False, so the ID is then treated as free.
    ''' </summary>
    Private Function ff_ItemExists(ByVal tblName As String, ByVal ID As String, ByVal fieldName As String) As Boolean
        Dim cmdDBCommand As New OleDbCommand
        Dim l_strSQL As String = "SELECT COUNT(*) FROM " & tblName & " WHERE " & fieldName & "='" & Replace(ID, "'", "''") & "';"

        Try

            If CInt(gf_ExecuteQueryScalar(l_strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))) > 0 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception

        Finally
            cmdDBCommand.Dispose()
            cmdDBCommand = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Copies the source's ProjectGroupDetail rows to the new ID with new PGDetailIDs, through a
    ''' command builder over an empty-schema query. Errors are swallowed after the objects are
    ''' disposed.
    ''' </summary>
    Private Sub fp_MakeGroupEntries(ByVal pSourceProjectID As String, ByVal pNewID As String)
        Dim sSQL As String
        Dim i As Integer
        Dim myDA As New OleDbDataAdapter
        Dim myDS As New DataSet
        Dim myDT As New DataTable
        Dim myDR As DataRow
        Dim olddr As DataRow
        Dim myCB As OleDbCommandBuilder

        Try
            sSQL = "SELECT * FROM ProjectGroupDetail WHERE ProjectID='" & Replace(pSourceProjectID, "'", "''") & "';"
            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)

            If Not myDT Is Nothing Then
                If myDT.Rows.Count > 0 Then
                    'to create a table object to get the schema

                    myDA = New OleDbDataAdapter("SELECT * FROM ProjectGroupDetail WHERE 1=2;", CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    myCB = New OleDbCommandBuilder(myDA)

                    'make sure overwrite for concurrency
                    myCB.ConflictOption = ConflictOption.OverwriteChanges
                    myDA.Fill(myDS, "PGDetail")

                    For Each olddr In myDT.Rows
                        myDR = myDS.Tables(0).NewRow
                        myDR.ItemArray = olddr.ItemArray
                        myDR("PGDetailID") = Guid.NewGuid

                        myDR("ProjectID") = pNewID
                        myDR("LastUpdated") = gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))
                        myDS.Tables(0).Rows.Add(myDR)
                    Next
                    myDA.Update(myDS.Tables("PGDetail"))

                End If
            End If
        Catch ex As Exception
            myDA.Dispose()
            myDS.Dispose()
            myDT.Dispose()

        Finally
            myDA.Dispose()
            myDS.Dispose()
            myDT.Dispose()

        End Try
    End Sub


    ''' <summary>
    ''' Adds entries to the detail table of every include-all group (IncludesAll = -1) for the given
    ''' entity type. With DoAll, every entity missing from such a group is added; otherwise only pID
    ''' is added, if it exists and is not yet in the group. A type of "DELETE" does nothing, and
    ''' errors are logged rather than thrown.
    ''' </summary>
    Public Sub gp_UpdateGroupTables1(ByVal pID As String, ByVal pGroupTable As String, Optional ByVal pType As String = "", Optional ByVal DoAll As Boolean = False)

        ' An empty ID is accepted only with DoAll; an empty table name always exits.
        If pID.Trim = "" And Not DoAll Then Exit Sub
        If pGroupTable.Trim = "" Then Exit Sub
        ' Quotes in pID are doubled once here, so the queries below use it as it is.
        pID = Replace(pID, "'", "''")

        Dim myDT As DataTable
        Dim myDT2 As DataTable
        Dim sSQL As String
        Dim nCount As String
        Dim i As Integer
        Dim j As Integer

        Try
            Select Case pType
                Case "DELETE"
                    ' don't do anything yet
                    Exit Sub

                Case Else ' Add
                    Select Case pGroupTable
                        Case "Activity" ' Must be listed in SecGroupCheck vb/sql file
                            sSQL = "SELECT AGID FROM ActivityGroup WHERE IncludesAll =-1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Activity.ActivityID "
                                            sSQL = sSQL & "FROM Activity LEFT JOIN "
                                            sSQL = sSQL & "(SELECT ActivityID FROM ActivityGroupDetail "
                                            ' With DoAll, a left join keeps only the activities
                                            ' that are missing from this group.
                                            sSQL += "WHERE AGID='" & myDT.Rows(i)("AGID") & "') P  ON "
                                            sSQL = sSQL & "Activity.ActivityID = P.ActivityID "
                                            sSQL = sSQL & "WHERE (((P.ActivityID) Is Null));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(ActivityID) FROM ActivityGroupDetail WHERE ActivityID = '" & pID & "' AND AGID = '" & gf_CleanString(CType(myDT.Rows(i)("AGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            ' The scalar is text; empty or "0" means the activity
                                            ' is not yet in this group. Any other count ends the
                                            ' whole method, so later groups are not checked for
                                            ' this ID.
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT ActivityID FROM Activity WHERE ActivityID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO ActivityGroupDetail(AGDetailID, ActivityID,AGID,LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    ' The "SQL" provider gets an ISO date string in
                                                    ' quotes; the other provider gets the number from
                                                    ' gf_GetDecimalDate.
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ActivityID").ToString, "'", "''") & "','" & (myDT.Rows(i)("AGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ActivityID").ToString, "'", "''") & "','" & (myDT.Rows(i)("AGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Case "Expense" ' Must be listed in SecGroupCheck vb/sql file
                            sSQL = "SELECT XGID FROM ExpenseGroup WHERE IncludesAll =-1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Expense.ExpID "
                                            sSQL = sSQL & "FROM Expense LEFT JOIN "
                                            sSQL = sSQL & "(SELECT ExpID FROM ExpenseGroupDetail "
                                            sSQL += "WHERE XGID='" & myDT.Rows(i)("XGID") & "') P  ON "
                                            sSQL = sSQL & "Expense.ExpID = P.ExpID "
                                            sSQL = sSQL & "WHERE (((P.ExpID) Is Null));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(ExpID) FROM ExpenseGroupDetail WHERE ExpID = '" & pID & "' AND XGID = '" & gf_CleanString(CType(myDT.Rows(i)("XGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT ExpID FROM Expense WHERE ExpID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO ExpenseGroupDetail(XGDetailID, ExpID, XGID, LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ExpID").ToString, "'", "''") & "','" & (myDT.Rows(i)("XGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ExpID").ToString, "'", "''") & "','" & (myDT.Rows(i)("XGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Case "Employee" ' Must be listed in SecGroupCheck vb/sql file
                            ' Employee groups exclude vendor groups, and only employees with IsSub
                            ' <> -1 are added.
                            sSQL = "SELECT EGID FROM EmployeeGroup WHERE IncludesAll =-1 AND IsVendorGroup <> -1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Employee.EmployeeID "
                                            sSQL = sSQL & "FROM Employee LEFT JOIN "
                                            sSQL = sSQL & "(SELECT EmployeeID FROM EmployeeGroupDetail "
                                            sSQL += "WHERE EGID='" & myDT.Rows(i)("EGID") & "') P  ON "
                                            sSQL = sSQL & "Employee.EmployeeID = P.EmployeeID "
                                            sSQL = sSQL & "WHERE (((P.EmployeeID) Is Null) AND (Employee.IsSub <> -1));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(EmployeeID) FROM EmployeeGroupDetail WHERE EmployeeID = '" & pID & "' AND EGID = '" & gf_CleanString(CType(myDT.Rows(i)("EGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT EmployeeID FROM Employee WHERE IsSub <> -1 AND EmployeeID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO EmployeeGroupDetail(EGDetailID, EmployeeID, EGID, LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("EmployeeID").ToString, "'", "''") & "','" & (myDT.Rows(i)("EGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("EmployeeID").ToString, "'", "''") & "','" & (myDT.Rows(i)("EGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Case "Vendor" ' Must be listed in SecGroupCheck vb/sql file
                            ' Vendor groups are the mirror case: IsVendorGroup = -1, and only
                            ' employees with IsSub = -1 are added.
                            sSQL = "SELECT EGID FROM EmployeeGroup WHERE IncludesAll =-1 AND IsVendorGroup = -1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Employee.EmployeeID "
                                            sSQL = sSQL & "FROM Employee LEFT JOIN "
                                            sSQL = sSQL & "(SELECT EmployeeID FROM EmployeeGroupDetail "
                                            sSQL += "WHERE EGID='" & myDT.Rows(i)("EGID") & "') P  ON "
                                            sSQL = sSQL & "Employee.EmployeeID = P.EmployeeID "
                                            sSQL = sSQL & "WHERE (((P.EmployeeID) Is Null) AND (Employee.IsSub = -1));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(EmployeeID) FROM EmployeeGroupDetail WHERE EmployeeID = '" & pID & "' AND EGID = '" & gf_CleanString(CType(myDT.Rows(i)("EGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT EmployeeID FROM Employee WHERE IsSub = -1 AND EmployeeID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO EmployeeGroupDetail(EGDetailID, EmployeeID, EGID, LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("EmployeeID").ToString, "'", "''") & "','" & (myDT.Rows(i)("EGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("EmployeeID").ToString, "'", "''") & "','" & (myDT.Rows(i)("EGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If

                        Case "Client" ' Must be listed in SecGroupCheck vb/sql file
                            ' Client groups follow the same pattern, without any extra filter on
                            ' the entity.
                            sSQL = "SELECT CGID FROM ClientGroup WHERE IncludesAll =-1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Client.ClientID "
                                            sSQL = sSQL & "FROM Client LEFT JOIN "
                                            sSQL = sSQL & "(SELECT ClientID FROM ClientGroupDetail "
                                            sSQL += "WHERE CGID='" & myDT.Rows(i)("CGID") & "') P  ON "
                                            sSQL = sSQL & "Client.ClientID = P.ClientID "
                                            sSQL = sSQL & "WHERE (((P.ClientID) Is Null));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(ClientID) FROM ClientGroupDetail WHERE ClientID = '" & pID & "' AND CGID = '" & gf_CleanString(CType(myDT.Rows(i)("CGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT ClientID FROM Client WHERE ClientID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO ClientGroupDetail(CGDetailID, ClientID, CGID, LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ClientID").ToString, "'", "''") & "','" & (myDT.Rows(i)("CGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ClientID").ToString, "'", "''") & "','" & (myDT.Rows(i)("CGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Case "Project" ' Must be listed in SecGroupCheck vb/sql file
                            ' Project groups follow the same pattern; the batch clone reaches this
                            ' branch through gp_UpdateGroupTables1(PhaseCode, "Project").
                            sSQL = "SELECT PGID FROM ProjectGroup WHERE IncludesAll =-1;"
                            myDT = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                            If Not myDT Is Nothing Then
                                If myDT.Rows.Count > 0 Then
                                    For i = 0 To (myDT.Rows.Count - 1)
                                        If DoAll Then
                                            sSQL = "SELECT Project.ProjectID "
                                            sSQL = sSQL & "FROM Project LEFT JOIN "
                                            sSQL = sSQL & "(SELECT ProjectID FROM ProjectGroupDetail "
                                            sSQL += "WHERE PGID='" & myDT.Rows(i)("PGID") & "') P  ON "
                                            sSQL = sSQL & "Project.ProjectID = P.ProjectID "
                                            sSQL = sSQL & "WHERE (((P.ProjectID) Is Null));"

                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        Else
                                            sSQL = "SELECT COUNT(ProjectID) FROM ProjectGroupDetail WHERE ProjectID = '" & pID & "' AND PGID = '" & gf_CleanString(CType(myDT.Rows(i)("PGID"), String)) & "';"
                                            nCount = gf_ExecuteQueryScalar(sSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                                            If nCount = "" Or nCount = "0" Then
                                                'ok to add
                                            Else
                                                Exit Sub
                                            End If

                                            sSQL = "SELECT ProjectID FROM Project WHERE ProjectID = '" & pID & "';"
                                            myDT2 = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL, True)
                                        End If

                                        If Not myDT2 Is Nothing Then
                                            For j = 0 To (myDT2.Rows.Count - 1) ' would be just one row

                                                sSQL = "INSERT INTO ProjectGroupDetail(PGDetailID, ProjectID, PGID, LastUpdated)"
                                                If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ProjectID").ToString, "'", "''") & "','" & (myDT.Rows(i)("PGID")) & "','" & (gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & "');"
                                                Else
                                                    sSQL += " VALUES ('{" & (Guid.NewGuid.ToString()) & "}','" & Replace(myDT2.Rows(j)("ProjectID").ToString, "'", "''") & "','" & (myDT.Rows(i)("PGID")) & "'," & (gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now))) & ");"
                                                End If
                                                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), sSQL)
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                    End Select

            End Select

        Catch ex As Exception
            ' Catch errors
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Clears the return URL and opens the client filter window, targeting txtClientAjax.
    ''' </summary>
    Protected Sub lnkClientFilters_Click(sender As Object, e As EventArgs) Handles lnkClientFilters.Click
        Session("ReturnURL") = ""
        gp_OpenFilterWindow("Client", Me.Page, "txtClientAjax")
    End Sub

    ''' <summary>
    ''' Saves the filter switch per user, so the next first load restores it. It then rebuilds the
    ''' autocomplete table and the grid with or without CLIENT_FILTERS and sets the session's
    ''' dblPostBack flag.
    ''' </summary>
    Protected Sub chkFilters_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilters.CheckedChanged
        'this checkbox is the control filter switch
        gf_WriteSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FILTER_SWITCH_PROJECT_CLONE", chkFilters.Checked.ToString, True, Session("gs_UserID").ToString, False)
        fp_PopulateAjaxTable()
        fp_PopulateClientGrid(0, False)
        Session("dblPostBack") = True
    End Sub

End Class
