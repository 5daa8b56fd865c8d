' Handles the project edit page's contract-type field toggles, record-by-record navigation and
' project-group lookups. Previous and Next walk a session DataTable of project IDs using
' ViewState("rowIndex"). When a project has child phases, they switch into phase mode and walk
' per-level ViewState entries (phase ID table, length and cursor, keyed by the current phase
' level) before returning to the project list. Each move that lands on a project loads it through
' fp_ProcessControlData, recomputes its level and control attributes, then refreshes totals and
' the notes count. Group text changes rebuild the group list from the database, and Memorize hands
' the current project's ID, contract amount and name to the memorized-invoice page.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    Protected Sub cmbContractType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbContractType.SelectedIndexChanged
        ' Exact, case-sensitive match on the four recurring variants; any of them disables the
        ' billing schedule image button, and every other type re-enables it.
        If cmbContractType.SelectedValue = "Recurring" OrElse cmbContractType.SelectedValue = "Recurring With Cap" OrElse cmbContractType.SelectedValue = "Recurring + Expense" OrElse cmbContractType.SelectedValue = "Recurring + Hourly" Then
            imgBillingSchedule.Enabled = False
        Else
            imgBillingSchedule.Enabled = True
        End If

        ' The fee checks compare upper-cased values, so letter case does not matter here, unlike
        ' the recurring test above.
        If cmbContractType.SelectedValue.ToString.ToUpper = "COST + FIXED FEE" Then
            lblPercent.Visible = False
            txtFixedFeePercentage.Visible = False
            lblFixedFee.Visible = True
            txtFixedFee.Visible = True
        ElseIf cmbContractType.SelectedValue.ToString.ToUpper = "COST + PERCENTAGE" Then
            txtFixedFee.Visible = False
            lblPercent.Visible = True
            lblFixedFee.Visible = True
            txtFixedFeePercentage.Visible = True
        ElseIf cmbContractType.SelectedValue.ToString.ToUpper = "HOURLY" Or cmbContractType.SelectedValue.ToString.ToUpper = "RECURRING" Then
            txtProjectSettelementAmt.Visible = False
            lblProjSettelement.Visible = False
        Else
            lblPercent.Visible = False
            lblFixedFee.Visible = False
            txtFixedFee.Visible = False
            txtFixedFeePercentage.Visible = False
            txtProjectSettelementAmt.Visible = True
            lblProjSettelement.Visible = True
        End If

        'Code support added to set this hidden field as True, if control comes in PostBack event it will know which index was clicked prior to PostBack
        hdnContractTypeChanged.Value = "True"
        txtContractAmt.Focus()
    End Sub

    ''' <summary>
    ''' Steps back one record. Outside phase mode it decrements rowIndex in the session project
    ''' list. In phase mode it moves the current level's cursor back, climbing to the parent level
    ''' or returning to the project list when that cursor is exhausted.
    ''' </summary>
    Protected Sub lnkPrevious_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        ' Set when the target comes from the top-level project list rather than a phase table; it
        ' skips the phase-cursor step below.
        Dim lb_SelectFromProjList As Boolean = False
        ' Set after climbing to a parent phase level, so that level's stored table and cursor are
        ' reused instead of being rebuilt by InitialiseNavigatePhases.
        Dim lb_SelectFromPhaseList As Boolean = False

        lnkNext.Enabled = True
        lnkNew.Enabled = True

        'Check Projet Level
        If Not ViewState("NavigatePhases") = True Then 'If navigation is with respect to project branch
            ' In phase mode the list pointer is left alone here and only moves once the phase
            ' cursors run out further down.
            ViewState("rowIndex") = ViewState("rowIndex") - 1
        End If

        Try

            If (Session("TempTableProjectID") IsNot Nothing) Then
                ' A negative index means the first record was already showing; the Else disables
                ' Previous and resets the index to 0.
                If ViewState("rowIndex") >= 0 Then
                    Dim ls_ProjectID As String = ""

                    If ViewState("NavigatePhases") = True Then
                        'Now check if Phases pointer has reached
                        If (ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = Nothing) Then
                            ' The current level has no cursor. A nested level climbs one level up
                            ' and reuses that level's cursor; level 1 and below leave phase mode
                            ' and step the project list back.
                            If (ViewState("CurrentPhaseLevel") > 1) Then
                                ViewState("CurrentPhaseLevel") = ViewState("CurrentPhaseLevel") - 1
                                lb_SelectFromPhaseList = True
                            Else
                                ViewState("rowIndex") = ViewState("rowIndex") - 1
                                ViewState("NavigatePhases") = False

                                'TO AVOID BUG DUE TO NULL VALUE FOR ViewState("rowIndex")
                                If ViewState("rowIndex") < 0 Then
                                    ' Clamps at the first row so the Rows lookup below stays in
                                    ' range, and disables Previous since nothing precedes it.
                                    ViewState("rowIndex") = 0
                                    lnkPrevious.Enabled = False
                                End If

                                ' Column 0 of the session list holds the project ID. RootProject
                                ' records the list project now shown as the root of any phase
                                ' walk.
                                ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                                lnkPrevious.ToolTip = "Go Previous Record"
                                lb_SelectFromProjList = True
                                ViewState("RootProject") = ls_ProjectID
                            End If
                        ElseIf ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = 0 Then 'This is for Interediate Level Project
                            ' The cursor sits at the first entry. At level 0 this leaves phase
                            ' mode for the previous list project; otherwise the level drops by one
                            ' and the tooltip shows whether a sub phase or a phase is now being
                            ' browsed.
                            If ViewState("CurrentPhaseLevel") = 0 Then
                                ViewState("rowIndex") = ViewState("rowIndex") - 1
                                ViewState("NavigatePhases") = False

                                'TO AVOID BUG DUE TO NULL VALUE FOR ViewState("rowIndex")
                                If ViewState("rowIndex") < 0 Then
                                    ViewState("rowIndex") = 0
                                    lnkPrevious.Enabled = False
                                End If
                                ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                                lnkPrevious.ToolTip = "Go Previous Record"
                                lb_SelectFromProjList = True
                                ViewState("RootProject") = ls_ProjectID
                            Else
                                If ViewState("CurrentPhaseLevel") > 0 Then
                                    ViewState("CurrentPhaseLevel") = ViewState("CurrentPhaseLevel") - 1
                                End If

                                If ViewState("CurrentPhaseLevel") > 1 Then
                                    lnkPrevious.ToolTip = "Go Previous Sub Phase"
                                ElseIf ViewState("CurrentPhaseLevel") = 1 Then
                                    lnkPrevious.ToolTip = "Go Previous Phase"
                                End If
                            End If
                        End If
                        If Not lb_SelectFromProjList Then
                            ' Moves the cursor back one, never below 0, then reads the phase ID at
                            ' that position. Example: a table of 3 phases set up with IsPrevious
                            ' has cursor 3, so the first Previous reads row 2.
                            If ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) > 0 Then
                                ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) - 1
                            End If

                            Dim i As Short = CShort(ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")))
                            ls_ProjectID = CType(CType(ViewState("ProjectsPhaseIDs_" & ViewState("CurrentPhaseLevel")), DataTable), DataTable).Rows(i)(0)
                        End If
                    Else
                        If ViewState("rowIndex") < 0 Then ViewState("rowIndex") = 0
                        ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                        ViewState("RootProject") = ls_ProjectID
                    End If

                    ' A landed project with phases enters phase mode with its cursor past the end.
                    ' This is skipped after a level climb, because that level's table is already
                    ' in ViewState.
                    If mdlGProc.gf_NumberOfPhasesInProject(ls_ProjectID) > 0 Then
                        If lb_SelectFromPhaseList = False Then
                            InitialiseNavigatePhases(ls_ProjectID, True)
                        End If
                    End If
                    ' Loads the chosen project into the form; its level and control attributes are
                    ' then recomputed.
                    fp_ProcessControlData(True, True, ls_ProjectID, False)
                    fs_projectLevel = mdlGProc.gf_GetLevelOfProject(ls_ProjectID)
                    fp_ControlAttributes()
                Else
                    lnkPrevious.Enabled = False
                    ViewState("rowIndex") = 0
                End If

            End If
            If Not ViewState("NavigatePhases") = True Then
                ' RowIndexForSelection follows list moves only; phase moves leave it unchanged.
                ViewState("RowIndexForSelection") = CInt(ViewState("RowIndexForSelection")) - 1
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            fb_FromNextPrevious = True
            Exit Sub
        End Try

        ' Exceptions in the block above are logged, and totals and the notes count are refreshed
        ' only when navigation succeeded.
        fp_RefreshProjectTotals()
        ViewState("NotesText") = gf_GetNotesCount(lblID.Text, mdlGProc.enTables.Projects)

        fb_FromNextPrevious = True

    End Sub
    ''' <summary>
    ''' Enters phase mode for projectID. The level of projectID becomes the current phase level, and
    ''' its direct child phases visible to the user are stored under that level as ID table, length
    ''' and cursor. IsPrevious puts the cursor at Rows.Count so the decrement in lnkPrevious_Click
    ''' lands on the last phase; otherwise the cursor starts at 0 for Next.
    ''' </summary>
    Private Sub InitialiseNavigatePhases(ByVal projectID As String, Optional ByVal IsPrevious As Boolean = False)
        ViewState("NavigatePhases") = True
        ViewState("CurrentPhaseLevel") = mdlGProc.gf_GetLevelOfProject(projectID)
        ViewState("NavigatePhaseLevel_" & ViewState("CurrentPhaseLevel")) = True

        Dim ldt_Data As DataTable
        Dim projectSql As String = "SELECT ProjectID FROM Project "

        ' The SUPERVISOR user sees every child phase. Other users with the read/update/delete-all
        ' right see children filtered through EmployeeControl when security is on and not skipped.
        ' Users without that right are further limited to phases whose EmployeeID is their own.
        If Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
            If Session("AllowReadUpdateDeleteAll_Proj") = True Then
                If Session("giProject_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ' Single quotes in the user ID and project ID are doubled before being
                    ' embedded in the SQL text.
                    projectSql += (" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC ")
                    projectSql += " ON Project.ProjectID = EC.ControlID "
                End If
                projectSql += " WHERE ParentProjectID = '" & Replace(projectID, "'", "''") & "' AND ProjectIsPhase = -1 "

            Else
                If Session("giProject_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    projectSql += (" INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC ")
                    projectSql += " ON Project.ProjectID = EC.ControlID "
                End If
                projectSql += "  WHERE ParentProjectID = '" & Replace(projectID, "'", "''") & "' AND ProjectIsPhase = -1 AND EmployeeID= '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
            End If
        Else

            projectSql += " WHERE ParentProjectID = '" & Replace(projectID, "'", "''") & "' AND ProjectIsPhase = -1 "
        End If
        projectSql += ";"
        ldt_Data = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), projectSql, True)
        ViewState("ProjectsPhaseIDs_" & ViewState("CurrentPhaseLevel")) = ldt_Data
        ViewState("PhaseLength_" & ViewState("CurrentPhaseLevel")) = ldt_Data.Rows.Count
        If IsPrevious Then
            ' Example: three child phases give PhaseLength 3 and a cursor of 3 for Previous, or 0
            ' for Next.
            ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = ldt_Data.Rows.Count
        Else
            ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = 0
        End If


        If ViewState("CurrentPhaseLevel") > 1 Then
            lnkNext.ToolTip = "Go Next Sub Phase"
            lnkPrevious.ToolTip = "Go Previous Sub Phase"
        Else
            lnkNext.ToolTip = "Go Next Phase"
            lnkPrevious.ToolTip = "Go Previous Phase"
        End If

    End Sub

    ''' <summary>
    ''' Steps forward one record. In phase mode the current level's cursor advances through its
    ''' phase table. When that table is exhausted, nested levels climb one up and level 1 returns to
    ''' the project list at the following row. A landed project with phases starts a new phase walk
    ''' at cursor 0, so the next click shows its first phase.
    ''' </summary>
    Protected Sub lnkNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        Dim lb_SelectFromProjList As Boolean = False

        lnkPrevious.Enabled = True
        lnkNew.Enabled = True
        ' NextProject is cleared only once a phase walk has been set up for it; it stays in place
        ' when that project has no phases.
        If ViewState("NextProject") IsNot Nothing Then
            If mdlGProc.gf_NumberOfPhasesInProject(CStr(ViewState("NextProject"))) > 0 Then
                InitialiseNavigatePhases(CStr(ViewState("NextProject")), False)
                ViewState("NextProject") = Nothing
            End If
        End If


        'Check Projet Level
        If Not ViewState("NavigatePhases") = True Then 'If navigation is with respect to project branch
            ViewState("rowIndex") = ViewState("rowIndex") + 1
        End If

        Try

            If (Session("TempTableProjectID") IsNot Nothing) Then
                ' Past the last list row, the Else disables Next and steps the index back to the
                ' last row.
                If (ViewState("rowIndex") < (CType(Session("TempTableProjectID"), DataTable)).Rows.Count) Then
                    Dim ls_ProjectID As String = ""

                    If ViewState("NavigatePhases") = True Then
                        'Now check if Phases pointer has reached
                        If (ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) > (ViewState("PhaseLength_" & ViewState("CurrentPhaseLevel")) - 1)) Then
                            ' Cursor exhausted on this level, e.g. PhaseLength 2 with cursor 2 (2
                            ' > 1). A nested level moves up one and continues from the parent's
                            ' cursor, which already points past the parent phase last shown.
                            If (ViewState("CurrentPhaseLevel") > 1) Then
                                ViewState("CurrentPhaseLevel") = ViewState("CurrentPhaseLevel") - 1
                                If ViewState("CurrentPhaseLevel") > 1 Then
                                    lnkNext.ToolTip = "Go Next Sub Phase"
                                ElseIf ViewState("CurrentPhaseLevel") = 1 Then
                                    lnkNext.ToolTip = "Go Next Phase"
                                End If
                            Else
                                ViewState("rowIndex") = ViewState("rowIndex") + 1
                                ' At the end of the list Next is disabled and the pointer
                                ' restored. Exit Try skips loading, but the totals refresh after
                                ' the block still runs.
                                If ViewState("rowIndex") >= CType(Session("TempTableProjectID"), DataTable).Rows.Count Then
                                    lnkNext.Enabled = False
                                    ViewState("rowIndex") = ViewState("rowIndex") - 1
                                    Exit Try
                                End If
                                ViewState("NavigatePhases") = False
                                ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                                lnkNext.ToolTip = "Go Next Record"
                                lb_SelectFromProjList = True
                            End If
                        End If
                        If Not lb_SelectFromProjList Then
                            ' Reads the phase at the cursor and stores cursor + 1. If the cursor
                            ' is beyond this level's table, the next list project is taken
                            ' instead, and phase mode stays on.
                            Dim i As Short = CShort(ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")))
                            'If DataTable Project Phases Indexes are less than phases length, fetch project of current phases indexes
                            If CType(ViewState("ProjectsPhaseIDs_" & ViewState("CurrentPhaseLevel")), DataTable).Rows.Count > i Then
                                ls_ProjectID = CType(CType(ViewState("ProjectsPhaseIDs_" & ViewState("CurrentPhaseLevel")), DataTable), DataTable).Rows(i)(0)
                            Else
                                ViewState("rowIndex") = ViewState("rowIndex") + 1
                                If ViewState("rowIndex") >= CType(Session("TempTableProjectID"), DataTable).Rows.Count Then
                                    lnkNext.Enabled = False
                                    ViewState("rowIndex") = ViewState("rowIndex") - 1
                                    Exit Try
                                End If
                                ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                            End If
                            ViewState("PhasesIndex_" & ViewState("CurrentPhaseLevel")) = i + 1
                        End If
                    Else
                        ls_ProjectID = CType(Session("TempTableProjectID"), DataTable).Rows(ViewState("rowIndex"))(0).ToString.Trim
                    End If

                    ' Any landed project with phases restarts phase mode at its own level with
                    ' cursor 0.
                    If mdlGProc.gf_NumberOfPhasesInProject(ls_ProjectID) > 0 Then
                        InitialiseNavigatePhases(ls_ProjectID, False)
                    End If

                    ' In New mode the page is reloaded for the target project through the query
                    ' string, instead of the form being filled in place.
                    If Session("ProjectMode") = "New" Then
                        Response.Redirect("ProjectEdit.aspx?ProjectID=" & ls_ProjectID & "&ProjectLevel=1 ")
                        Exit Sub
                    End If
                    fp_ProcessControlData(True, True, ls_ProjectID, False)
                    fs_projectLevel = mdlGProc.gf_GetLevelOfProject(ls_ProjectID)
                    fp_ControlAttributes()
                Else
                    lnkNext.Enabled = False
                    ViewState("rowIndex") = ViewState("rowIndex") - 1
                End If

            End If
            If Not ViewState("NavigatePhases") = True Then
                ' Counterpart of the decrement in lnkPrevious_Click.
                ViewState("RowIndexForSelection") = CInt(ViewState("RowIndexForSelection")) + 1
            End If
        Catch ex As Exception
            ' Unlike lnkPrevious_Click, a failure here still falls through to the totals and notes
            ' refresh.
            gp_LogExceptionHandler(ex, False, "")
        End Try
        fp_RefreshProjectTotals()
        ViewState("NotesText") = gf_GetNotesCount(lblID.Text, mdlGProc.enTables.Projects)

        fb_FromNextPrevious = True

    End Sub

    Protected Sub txtMangr_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMangr.TextChanged
        cmbContractType.Focus()
    End Sub

    ''' <summary>
    ''' Rebuilds lstGroups from active project groups other than ALL whose ID contains the typed
    ''' text. For Jet the LIKE filter is always applied; for other providers it is dropped when the
    ''' box is empty.
    ''' </summary>
    Private Sub proFillLstGroup()
        Dim lrdr_Project As IDataReader = Nothing
        Dim ls_SQLQuery As String = ""

        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_SQLQuery = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 AND (PGID  Like '%" & txtProjGrp.Text.Trim.Replace("'", "''") & "%') ORDER BY PGID;"
        Else
            If txtProjGrp.Text <> "" Then
                ls_SQLQuery = "SELECT PGID AS PG FROM ProjectGroup WHERE PGID <> 'ALL' AND isInactive <> -1 AND (PGID  LIKE '%" & txtProjGrp.Text.Trim.Replace("'", "''") & "%') ORDER BY PGID;"
            Else
                ls_SQLQuery = "SELECT PGID as PG FROM ProjectGroup where PGID <> 'ALL' AND isInactive<>-1 ORDER BY PGID;"
            End If
        End If
        Try
            ' Items are cleared only after the reader opens, so a failed query leaves the previous
            ' list in place.
            lrdr_Project = gf_ExecuteReader(ls_SQLQuery, CType(Session("cnGlobal"), OleDbConnection))
            lstGroups.Items.Clear()
            While lrdr_Project.Read()
                lstGroups.Items.Add(lrdr_Project("PG"))
            End While

            gp_CloseReader(lrdr_Project)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The Finally close also covers the exception path, where the close inside the Try is
            ' never reached.
            gp_CloseReader(lrdr_Project)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every project group into the dt field and Session("ProjGroupData"). The ID column has
    ''' the form PGID |. PGNAME |. inactive flag, and the name is a separate column. The SQL Server
    ''' branch joins with + and COALESCE so a null name becomes empty, and maps IsInActive to -1 or
    ''' 0. The Jet branch joins with &amp; and double-quoted separators.
    ''' </summary>
    Private Sub fp_FillProjGroups()
        Dim ls_qrystring As String = String.Empty
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ls_qrystring = "SELECT  PGID + ' |. ' +coalesce(PGNAME,'') + ' |. ' + (CASE WHEN ProjectGroup.IsInActive= '-1' THEN '-1' ELSE '0' END) AS ID, PGNAME AS NAME from ProjectGroup ;"
        Else
            ls_qrystring = "SELECT  PGID & " & """ |. """ & "  & PGNAME& " & """ |. """ & "  & IsInActive AS ID, PGNAME AS NAME from ProjectGroup ;"
        End If

        Try
            ' If an exception occurs, Session("ProjGroupData") keeps its earlier value.
            dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_qrystring, 0, 100, Session("MaximumRecords"), False)
            Session("ProjGroupData") = dt
        Catch ex As Exception
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Refills the list for the new filter text first, since that clears every item. When a
    ''' ProjectID is in the query string, the rebuilt list is then passed to gp_GetLstGroup with
    ''' that ID.
    ''' </summary>
    Protected Sub txtProjGrp_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProjGrp.TextChanged
        proFillLstGroup()
        If Not Request.Params("ProjectID") Is Nothing Then
            Dim ls_proc As String = Request.Params("ProjectID").ToString.Trim
            gp_GetLstGroup(ls_proc, "Project", lstGroups)
        End If
    End Sub

    ''' <summary>
    ''' Opens the memorized-invoice page for this project with CalledFrom=Project. It passes a fresh
    ''' GUID as transaction ID, the project ID as invoice number, the contract amount as bill amount
    ''' and the trimmed name; all but the GUID are URL-encoded.
    ''' </summary>
    Protected Sub lnkMemorize_Click(sender As Object, e As EventArgs) Handles lnkMemorize.Click

        Dim lsTrans As String = "TransactionID=" & Guid.NewGuid().ToString() & "&TransactionInvNum=" & HttpUtility.UrlEncode(lblID.Text) & "&TransactionInvBillAmt=" & HttpUtility.UrlEncode(txtContractAmt.Text) & "&CalledFrom=Project&pName=" & HttpUtility.UrlEncode(txtName.Text.Trim)

        Response.Redirect("../Billing/MemorizedInvoicesMain.aspx?" & lsTrans)

    End Sub


End Class
