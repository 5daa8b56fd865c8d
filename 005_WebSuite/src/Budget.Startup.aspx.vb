Imports System.Data.OleDb

''' <summary>
''' The budget page's start-up and the fill and show/hide steps its handlers call: the budget,
''' fee schedule and group lists, the selected budget's header and totals, the services grid.
''' </summary>
Partial Public Class Budget
    Inherits BasePage

    Private objCustomUIBudget As clsCustomFields

    ''' <summary>The custom fields Other1 to Other3 of a budget line, set up anew on every request.</summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        objCustomUIBudget = New clsCustomFields
        objCustomUIBudget.CustomTextBoxes = New TextBox() {TxtOther1, TxtOther2, TxtOther3}
        objCustomUIBudget.CustomModuleID = "Budget"
        objCustomUIBudget.IsPagePostBack = Page.IsPostBack
    End Sub

    ''' <summary>
    ''' An expired session ends the request. On first load the lists are filled and the first
    ''' budget is shown; PreRender then opens the services tab.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Not IsPostBack Then
            ' The budget module's rights are numbered in the order fp_KillSessionVariables clears
            ' them (use 0, update 1, delete 2, add new 3 as the project page reads it, delete row 4,
            ' ... update approved 7); submit sits beside approve, 10, which the submit form reads.
            Session("AllowUpdate_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 1)
            Session("AllowAddNew_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 3)
            Session("DeleteRow_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 4)
            Session("AllowUpdateApproved_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 7)
            Session("AllowSubmit_Budget") = gf_GetSingleSecuritySetting(SecurityModuleID.Budget, 9)
            Session("BudgetMode") = ""
            fp_FillCombos()
            fp_SelectBudgetDetails()
        End If
    End Sub

    ''' <summary>
    ''' Budgets (approved ones only when ChkApprovedOnly is ticked), service and expense fee
    ''' schedules, employee, activity and expense groups. The selected budget stays selected
    ''' while it is still listed.
    ''' </summary>
    Private Sub fp_FillCombos()
        Dim lsSelected As String = ddBudgetId.SelectedValue
        Dim lsJoin As String = If(UCase(Session("gs_DataProvider")) = "SQL", " + ' |. ' + ", " & ' |. ' & ")

        fp_FillCombo(ddBudgetId, "SELECT BudgetID, BudgetID" & lsJoin & "BudgetGroupDesc AS myText FROM Budget WHERE IsEstimate = 0" & If(ChkApprovedOnly.Checked, " AND IsLocked <> 0", "") & " ORDER BY BudgetID;", False)
        If ddBudgetId.Items.FindByValue(lsSelected) IsNot Nothing Then ddBudgetId.SelectedValue = lsSelected
        fp_FillCombo(ddSFS, "SELECT FSID, FSID" & lsJoin & "FSName AS myText FROM FeeSchedule WHERE (status IS NULL OR status = 'Active') ORDER BY FSID;", True)
        fp_FillCombo(ddEFS, "SELECT FSExpID, FSExpID" & lsJoin & "FSName AS myText FROM FeeScheduleExp WHERE (status IS NULL OR status = 'Active') ORDER BY FSExpID;", True)
        fp_FillCombo(ddAGID, "SELECT AGID, AGID" & lsJoin & "AGDesc AS myText FROM ActivityGroup WHERE IsInActive <> -1 ORDER BY AGID;", True)
        fp_FillCombo(ddXGID, "SELECT XGID, XGID" & lsJoin & "XGName AS myText FROM ExpenseGroup WHERE IsInActive <> -1 ORDER BY XGID;", True)
        fp_FillEmpCombo()
    End Sub

    ''' <summary>Employee groups; vendor groups too when chkShowVendors is ticked.</summary>
    Private Sub fp_FillEmpCombo()
        Dim lsJoin As String = If(UCase(Session("gs_DataProvider")) = "SQL", " + ' |. ' + ", " & ' |. ' & ")
        fp_FillCombo(ddEmpGroupId, "SELECT EGID, EGID" & lsJoin & "EGName AS myText FROM EmployeeGroup WHERE IsInActive <> -1" & If(chkShowVendors.Checked, "", " AND IsVendorGroup = 0") & " ORDER BY EGID;", True)
    End Sub

    ''' <summary>
    ''' Lists the query's rows (first column the value, myText the text). With pBlank an empty
    ''' first item is added, also when the query fails, as the page selects "" in these lists.
    ''' </summary>
    Private Sub fp_FillCombo(ByVal pCombo As DropDownList, ByVal pSQL As String, ByVal pBlank As Boolean)
        pCombo.Items.Clear()
        Try
            Dim ldt As DataTable = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), pSQL, 0, 10, CInt(Session("MaximumRecords")), True)
            If ldt IsNot Nothing Then
                pCombo.DataValueField = ldt.Columns(0).ColumnName
                pCombo.DataTextField = "myText"
                pCombo.DataSource = ldt
                pCombo.DataBind()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        If pBlank Then pCombo.Items.Insert(0, New ListItem("", ""))
    End Sub

    ''' <summary>
    ''' Shows the selected budget's header (description, owner, status, fee schedules, approval,
    ''' misc. amount), its lines in both grids and the grand total.
    ''' </summary>
    Private Sub fp_SelectBudgetDetails()
        txtBudgetDesc.Text = ""
        txtCreatedby.Text = ""
        txtMiscAmt.Text = 0
        chkApprove.Checked = False
        Try
            Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "SELECT BudgetGroupDesc, EmployeeID, Status, FSID, FSExpID, IsLocked, BudgetMiscAmt FROM Budget WHERE BudgetID = ?;", ddBudgetId.SelectedValue)
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        txtBudgetDesc.Text = dr("BudgetGroupDesc") & ""
                        txtCreatedby.Text = dr("EmployeeID") & ""
                        fp_SelectItem(ddStatus, dr("Status") & "")
                        fp_SelectItem(ddSFS, dr("FSID") & "")
                        fp_SelectItem(ddEFS, dr("FSExpID") & "")
                        chkApprove.Checked = Not IsDBNull(dr("IsLocked")) AndAlso CBool(dr("IsLocked"))
                        If Not IsDBNull(dr("BudgetMiscAmt")) Then txtMiscAmt.Text = dr("BudgetMiscAmt")
                    End If
                End Using
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Session("chkApproveChkd") = chkApprove.Checked

        fp_FillServiceGrid()
        fp_FillExpenseGrid()
        txtTotal.Text = FormatCurrency(totalLab + CDbl(txtMiscAmt.Text) + totalExp, CInt(Session("DecimalPlacesForAmounts")))
    End Sub

    Private Sub fp_SelectItem(ByVal pCombo As DropDownList, ByVal pValue As String)
        If pCombo.Items.FindByValue(pValue) IsNot Nothing Then pCombo.SelectedValue = pValue
    End Sub

    ''' <summary>
    ''' The selected budget's activity lines, a page at a time (newest first unless a sort is
    ''' saved), with the actual hours, cost and charge of the project's time entries when opened
    ''' from a non-main project; then the labour total and each row's amount. Lines of a main
    ''' project are filled by fp_GetBudgetDetailsForMain.
    ''' </summary>
    Private Sub fp_FillServiceGrid()
        If Request.QueryString("pType") = "Main" Then Exit Sub

        Dim lsBudgetID As String = ddBudgetId.SelectedValue.Replace("'", "''")
        Dim lsProjectID As String = (Request.QueryString("budProjectID") & "").Replace("'", "''")
        Dim lbSQL As Boolean = UCase(Session("gs_DataProvider")) = "SQL"
        Dim lsDecimals As String = Session("DecimalPlacesForAmounts") & ""
        Try
            Using cmd As OleDbCommand = lf_Command(Session("cnGlobal"), "SELECT COUNT(*), SUM(BARate*BAHours*(1+(BATax1_Rate+BATax2_Rate+BATax3_Rate)/100)) FROM BudgetActivity WHERE BudgetID = ?;", ddBudgetId.SelectedValue)
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        gridService.VirtualItemCount = dr(0)
                        totalLab = If(IsDBNull(dr(1)), 0, dr(1))
                    End If
                End Using
            End Using
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        txtLabTotal.Text = FormatCurrency(totalLab, CInt(Session("DecimalPlacesForAmounts")))

        Try
            If lbSQL Then
                fs_SQL = "SELECT CASE WHEN(BudgetActivity.EmployeeID <> '') THEN BudgetActivity.EmployeeID ELSE BudgetActivity.EGID END AS Employee, "
                fs_SQL &= "CASE WHEN(BudgetActivity.ActivityID <> '') THEN BudgetActivity.ActivityID ELSE BudgetActivity.AGID END AS Activity, "
            Else
                fs_SQL = "SELECT IIf(BudgetActivity.EmployeeID <> '', BudgetActivity.EmployeeID, BudgetActivity.EGID) AS Employee, "
                fs_SQL &= "IIf(BudgetActivity.ActivityID <> '', BudgetActivity.ActivityID, BudgetActivity.AGID) AS Activity, "
            End If
            fs_SQL &= "BudgetActivity.EmployeeID, BudgetActivity.EGID, BudgetActivity.ActivityID, BudgetActivity.AGID, BudgetActivity.BADescription, "
            fs_SQL &= "BudgetActivity.BAHours, BudgetActivity.BARate, BudgetActivity.BACostRate, BudgetActivity.BATax1_Rate, BudgetActivity.BATax2_Rate, "
            fs_SQL &= "BudgetActivity.BATax3_Rate, BudgetActivity.BudgetID, BudgetActivity.BAID, BudgetActivity.LastUpdated, BudgetActivity.QBLinkID, "
            fs_SQL &= "BudgetActivity.PercentComplete, BudgetActivity.BAMemo, BudgetActivity.Other1, BudgetActivity.Other2, BudgetActivity.Other3 "

            If Request.QueryString("ProjectToBudget") = "true" AndAlso Request.QueryString("pType") = "NonMain" Then
                ' Each line is resolved to its employees and activities (groups through their
                ' details); the project's time entries that match are summed per line.
                fs_SQL &= ",BActual.ChargeAmount,BActual.CostAmount,BActual.ActualHours, '" & lsProjectID & "' AS ProjectID FROM BudgetActivity LEFT JOIN ("
                If lbSQL Then
                    fs_SQL &= "SELECT BD.BAID, SUM(ROUND(CAST(TE.TECostRate*TE.aHours AS DECIMAL(32,4))," & lsDecimals & ")) AS CostAmount, "
                    fs_SQL &= "SUM(ROUND(CAST((TE.TEBillRate*(1+((TE.TETax1+TE.TETax2+TE.TETax3)/100)))*TE.TEHours AS DECIMAL(32,4))," & lsDecimals & ")) AS ChargeAmount, "
                    fs_SQL &= "SUM(TE.aHours) AS ActualHours FROM TimeEntry TE INNER JOIN (SELECT "
                    fs_SQL &= "CASE WHEN BA.EmployeeID='' OR BA.EmployeeID IS NULL THEN EGD.EmployeeID ELSE BA.EmployeeID END AS EmployeeID, "
                    fs_SQL &= "CASE WHEN BA.ActivityID='' OR BA.ActivityID IS NULL THEN AGD.ActivityID ELSE BA.ActivityID END AS ActivityID, "
                Else
                    Dim lsFormat As String = (Session("NumberFormat") & "").Replace(",", ".")
                    fs_SQL &= "SELECT BD.BAID, SUM(FORMAT(TE.TECostRate*TE.aHours,'" & lsFormat & "')) AS CostAmount, "
                    fs_SQL &= "SUM(FORMAT((TE.TEBillRate*(1+((TE.TETax1+TE.TETax2+TE.TETax3)/100)))*TE.TEHours,'" & lsFormat & "')) AS ChargeAmount, "
                    fs_SQL &= "SUM(TE.aHours) AS ActualHours FROM TimeEntry TE INNER JOIN (SELECT "
                    fs_SQL &= "IIF(BA.EmployeeID='' OR ISNULL(BA.EmployeeID), EGD.EmployeeID, BA.EmployeeID) AS EmployeeID, "
                    fs_SQL &= "IIF(BA.ActivityID='' OR ISNULL(BA.ActivityID), AGD.ActivityID, BA.ActivityID) AS ActivityID, "
                End If
                fs_SQL &= "BA.BAID FROM ((BudgetActivity BA LEFT JOIN EmployeeGroupDetail EGD ON BA.EGID=EGD.EGID) "
                fs_SQL &= "LEFT JOIN ActivityGroupDetail AGD ON AGD.AGID=BA.AGID) WHERE BA.BudgetID='" & lsBudgetID & "') BD "
                fs_SQL &= "ON TE.EmployeeID=BD.EmployeeID AND TE.ActivityID=BD.ActivityID WHERE TE.ProjectID='" & lsProjectID & "' "
                fs_SQL &= "GROUP BY BD.BAID) BActual ON BudgetActivity.BAID=BActual.BAID "
            Else
                fs_SQL &= ",0 AS ChargeAmount,0 AS CostAmount, 0 AS ActualHours, '" & lsProjectID & "' AS ProjectID FROM BudgetActivity "
            End If
            fs_SQL &= " WHERE BudgetActivity.BudgetID = '" & lsBudgetID & "'"

            ' Kept without its ORDER BY, which gridService_SortCommand appends.
            Session("ls_BudgServSql") = fs_SQL
            If Session("fs_BudgServOrderBy") <> "" AndAlso fp_ValidSortExpression(Session("fs_BudgServOrderBy").ToString, True) Then
                fs_SQL &= Session("fs_BudgServOrderBy")
            Else
                fs_SQL &= " ORDER BY LastUpdated DESC"
            End If

            f_Dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), fs_SQL, gridService.CurrentPageIndex, 10, Session("MaximumRecords"), False)
            Session("ServiceTb") = f_Dt
            gp_BindGrid(gridService, f_Dt)
            fp_FillAmtGridColumn("Services")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>On the services tab the activity code and group show, on the expenses tab the expense ones.</summary>
    Private Sub HideShowCombos()
        fp_SetVisible(gridService.Visible, lblAC, txtact, lnkactList, lblAGID, ddAGID)
        fp_SetVisible(Not gridService.Visible, lblEC, txtExp, lnkExpList, lblXGID, ddXGID)
    End Sub

    ''' <summary>On the services tab hours and rates show, on the expenses tab units, cost and markup.</summary>
    Private Sub fp_ShowHideControls()
        fp_SetVisible(gridService.Visible, lblHrs, txtHrs, lblRate, txtRate, lblCostRate, TxtCostRate)
        fp_SetVisible(Not gridService.Visible, lblUnit, txtUnit, lblCost, txtCost, txtMU)
    End Sub

    Private Sub fp_SetVisible(ByVal pVisible As Boolean, ByVal ParamArray pControls() As WebControl)
        For Each c As WebControl In pControls
            c.Visible = pVisible
        Next
    End Sub
End Class
