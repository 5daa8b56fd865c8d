#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
#End Region

Partial Public Class Budget
    Inherits BasePage

    ''' <summary>
    ''' Label for the project dropdown ddCProjectID; every handler in this file sets the label's
    ''' Visible flag together with the dropdown's.
    ''' </summary>
    Protected WithEvents lblCProjectID As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Builds the service and expense grids for a project together with all of its sub-levels, then
    ''' fills the labor, expense and grand totals. Each grid reads the same query twice: an unpaged
    ''' table kept in ViewState for the row count and totals, and a paged table for display. A
    ''' non-empty sort part is appended after the whole query, so it must be a complete clause. Any
    ''' exception stops the remaining steps and is shown as an alert.
    ''' </summary>
    Public Sub fp_GetBudgetDetailsForMain(ByVal pProjectID As String, Optional ByVal sortQueryPartService As String = "", Optional ByVal sortQueryPartExpense As String = "")
        Try
            Dim strSubLevelProj As String
            Dim strSqlOriginal As String
            Dim dblTotalLaborAmt As Double
            Dim dblTotalExpAmt As Double
            Dim strBudType As String

            ' The number format is used only by the FORMAT calls of the non-SQL provider below.
            ' Commas are turned into dots first, so "0,00" becomes "0.00".
            Dim numberFormat As String = CStr(HttpContext.Current.Session("NumberFormat"))
            numberFormat = numberFormat.Replace(",", ".")
            'Get All the Projects and subprojects under the parent. 
            strSubLevelProj = gf_GetSubLevelsOfProject(pProjectID, "", Nothing)
            ' An empty condition leaves no projects to query, so the grids and totals keep
            ' whatever they showed before.
            If strSubLevelProj = "" Then Exit Sub


            '************************************************************
            '******************   BugetBaseline  ************************
            '************************************************************
            'Build Query to display Budget Activity


            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                ' Every provider branch in this method compares Session("gs_DataProvider"),
                ' upper-cased, with "SQL". That value gets CASE and CONVERT syntax, and any other
                ' value gets IIf, CSTR and ISNULL(x). A budget line names either one employee or
                ' an employee group, and either one activity or an activity group, so Employee and
                ' Activity fall back to the group IDs when the individual ID is empty.
                strSqlOriginal = "SELECT  CASE WHEN(BA.EmployeeID <> '') THEN BA.EmployeeID ELSE BA.EGID END AS Employee, "
                strSqlOriginal += "CASE WHEN(BA.ActivityID <> '') THEN BA.ActivityID ELSE BA.AGID END AS Activity, "
                ' Memo and ID are turned into strings, with null as empty, so that MAX can
                ' aggregate them within each group.
                strSqlOriginal += "MAX(Convert(varchar(max), ISNULL(BA.BAMemo,''))) AS BAMemo,"
                strSqlOriginal += "MAX(Convert(varchar(max), ISNULL(BA.BAID,''))) AS BAID,"
            Else
                strSqlOriginal = "SELECT  IIf(BA.EmployeeID <> '', BA.EmployeeID, BA.EGID) AS Employee, "
                strSqlOriginal += "IIf(BA.ActivityID <> '', BA.ActivityID, BA.AGID) AS Activity, "
                strSqlOriginal += "MAX(CSTR(IIF(ISNULL(BA.BAMemo),'',BA.BAMemo))) AS BAMemo,"
                strSqlOriginal += "MAX(Cstr(IIF(ISNULL(BA.BAID),'',BA.BAID))) AS BAID,"
            End If
            ' These unaggregated columns, together with the rate and the three tax rates, are the
            ' GROUP BY keys at the end of the query. Budget lines from different phases that share
            ' all of these keys merge into one row, and their hours are summed.
            strSqlOriginal += "BA.EmployeeID, BA.EGID, BA.ActivityID, BA.AGID, MAX(BA.BADescription) AS BADescription, "
            strSqlOriginal += "SUM(BA.BAHours) AS BAHours, BA.BARate AS BARate, MAX(BA.BudgetID) AS BudgetID ,MAX( BA.LastUpdated) AS LastUpdated,"
            strSqlOriginal += "MAX(BA.QBLinkID) AS QBLinkID, MAX(BA.PercentComplete) AS PercentComplete,"
            strSqlOriginal += " AVG( BA.BACostRate) AS BACostRate, "
            strSqlOriginal += "  BA.BATax1_Rate AS BATax1_Rate, BA.BATax2_Rate AS BATax2_Rate, BA.BATax3_Rate AS BATax3_Rate, "
            strSqlOriginal += "MAX(BA.Other1) AS Other1, MAX(BA.Other2) AS Other2, MAX(BA.Other3) AS Other3 "
            strBudType = ""
            ' ChargeAmount, CostAmount and THours come from the BudgetCharge subquery that is
            ' joined onto each budget line below, so they hold actuals from time entries.
            ' fp_VisibleColumns looks up these names, with ActualHours, in gridService.
            strSqlOriginal += ",MAX(BA.ChargeAmount) AS ChargeAmount ,MAX(BA.CostAmount)  AS CostAmount,MAX(BA.THours) AS ActualHours "

            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                ' COUNT counts the budget lines merged into the row. When it counts more than one
                ' line, the row shows the literal 'Multiple Phases', and fp_disableDDsforMain
                ' hides the row's edit link when the cell text matches this exact string. For
                ' example, lines in phases A and B with the same employee, activity, rate and
                ' taxes give a single row marked 'Multiple Phases'.
                strSqlOriginal += " , CASE WHEN COUNT(BA.ProjectID)>1 THEN 'Multiple Phases' ELSE MAX(BA.ProjectID) END AS ProjectID "
            Else
                strSqlOriginal += " , IIF ( COUNT(BA.ProjectID)>1 , 'Multiple Phases' , MAX(BA.ProjectID) ) AS ProjectID "
            End If

            ' strBudType holds the opening of the FROM clause, which is appended to the select
            ' list on the next line.
            strBudType += " FROM (SELECT * FROM (SELECT  * FROM BudgetActivity BTemp INNER JOIN "
            strSqlOriginal += strBudType
            ' The sub-level condition is spliced in as SQL text after WHERE 1=1 AND, so only
            ' budget lines whose budget belongs to one of the selected projects are read. The same
            ' condition is reused in each subquery below.
            strSqlOriginal = strSqlOriginal & " (SELECT ProjectID,BudgetID AS BID From Project WHERE 1=1 AND " & strSubLevelProj & ") P ON P.BID=BTemp.BudgetID) BAC "


            strSqlOriginal += "LEFT JOIN ("
            ' BudgetCharge totals cost, charge and hours for each budget line (BAID). It keeps the
            ' highest project ID among that line's time entries as PID, which is used by the join
            ' at the end.
            strSqlOriginal += "Select  BAID AS BudgetDetailID,SUM(BDF.CostAmount) AS CostAmount,SUM(BDF.ChargeAmount) AS ChargeAmount,SUM(BDF.THours) AS THours, MAX(ProjectID) AS PID  "
            strSqlOriginal += "FROM ("
            strSqlOriginal += "Select BD.EmployeeID,BD.ActivityID,BD.EGID,AGID,BAID,"

            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                ' With the SQL provider, each time entry's cost and charge are cast to
                ' DECIMAL(32,4) and rounded to the session's DecimalPlacesForAmounts before they
                ' are summed. Charge is the bill rate, times one plus the summed tax percents over
                ' 100, times the hours: rate 100, taxes 5, 0 and 0, and 2 hours give 100 × 1.05 ×
                ' 2 = 210. Cost uses aHours, while charge uses TEHours.
                strSqlOriginal += " Sum(ROUND(CAST(TE.TECostRate*TE.aHours AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS CostAmount, "
                strSqlOriginal += " Sum(ROUND(CAST((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS ChargeAmount, "
            Else
                ' The other provider formats each product with the converted number format, and
                ' Sum then adds the results.
                strSqlOriginal = strSqlOriginal & " Sum(FORMAT(TE.TECostRate*TE.aHours,'" & numberFormat & "')) AS CostAmount, "
                strSqlOriginal = strSqlOriginal & " Sum(FORMAT((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours,'" & numberFormat & "')) AS ChargeAmount, "
            End If

            strSqlOriginal += " Sum(aHours) AS THours, "
            strSqlOriginal += "MAX(TE.ProjectID) AS ProjectID FROM "
            ' Project's key is renamed ProjID here, so TE.ProjectID is the only ProjectID column
            ' seen by the unqualified condition added in the WHERE below.
            strSqlOriginal = strSqlOriginal & " (TimeEntry TE INNER JOIN (SELECT ProjectID As ProjID ,BudgetID FROM Project WHERE 1=1 AND " & strSubLevelProj & ") P "
            strSqlOriginal += " ON P.ProjID=TE.ProjectID) "
            strSqlOriginal += " INNER JOIN "
            ' BD expands each budget line into individual employee and activity pairs. A line with
            ' an empty or null EmployeeID gets one row for each member of its employee group, and
            ' activity groups work the same way, so time logged by any group member counts toward
            ' the group line.
            strSqlOriginal += "(Select BA.BudgetID,"
            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                strSqlOriginal += " CASE WHEN BA.EmployeeID='' OR BA.EmployeeID IS null THEN EGD.EmployeeID  ELSE BA.EmployeeID END AS EmployeeID,"
                strSqlOriginal += "CASE WHEN BA.ActivityID='' OR BA.ActivityID IS NUll THEN AGD.ActivityID ELSE BA.ActivityID END AS ActivityID,"
            Else
                strSqlOriginal += " IIF ( BA.EmployeeID='' OR ISNULL(BA.EmployeeID ) , EGD.EmployeeID  , BA.EmployeeID ) AS EmployeeID,"
                strSqlOriginal += "IIF ( BA.ActivityID='' OR ISNULL(BA.ActivityID) , AGD.ActivityID , BA.ActivityID ) AS ActivityID,"
            End If


            strSqlOriginal += "EGD.EGID,AGD.AGID, BA.BAID "
            strSqlOriginal += "FROM ((BudgetActivity BA  LEFT JOIN   EmployeeGroupDetail EGD ON BA.EGID=EGD.EGID ) "
            strSqlOriginal += "LEFT JOIN ActivityGroupDetail AGD ON  AGD.AGID =BA.AGID) "

            ' A time entry counts toward a budget line only when the employee, the activity and
            ' the project's budget all match. Entries that match no line are dropped by the inner
            ' join.
            strSqlOriginal += ") BD ON TE.EmployeeID=BD.EmployeeID  AND TE.ActivityID=BD.ActivityID "
            strSqlOriginal += " AND P.BudgetID=BD.BudgetID "

            'This is a view which joins all the data for Cost-Amount calculation.
            strSqlOriginal = strSqlOriginal & " WHERE 1=1 AND " & strSubLevelProj
            ' The inner grouping uses the expanded keys, and the outer grouping by BAID then
            ' leaves one row per budget line for the left join.
            strSqlOriginal += " Group BY BD.EmployeeID,BD.ActivityID,BD.EGID,AGID,BAID) BDF  Group BY BAID ) BudgetCharge "
            ' The left join keeps budget lines that have no matching time, and their actual
            ' columns stay null. Actuals attach only when BudgetCharge's PID equals the line's
            ' project.
            strSqlOriginal += "ON BudgetCharge.BudgetDetailID=BAC.BAID AND BudgetCharge.PID=BAC.ProjectID "

            If strBudType = "" Then
                strSqlOriginal += ",0 AS ChargeAmount,0 AS CostAmount,0.0 As Balance , 0 AS ActualHours"
                If Session("gs_DataProvider").ToUpper() = "SQL" Then
                    strSqlOriginal += " , CASE WHEN COUNT(BA.ProjectID)>1 THEN 'Multiple Phases' ELSE MAX(BA.ProjectID) END AS ProjectID "
                Else
                    strSqlOriginal += " , IIF ( COUNT(BA.ProjectID)>1 , 'Multiple Phases' , MAX(BA.ProjectID) ) AS ProjectID "
                End If
                strSqlOriginal += " FROM (SELECT *  FROM BudgetActivity BTemp INNER JOIN "
                strSqlOriginal = strSqlOriginal & " (SELECT ProjectID,BudgetID AS BID From Project WHERE 1=1 AND " & strSubLevelProj & ") P ON P.BID=BTemp.BudgetID "
            End If
            strSqlOriginal += " ) BA "
            ' Lines with the same employee and activity but a different rate or tax rate stay
            ' separate rows.
            strSqlOriginal += " GROUP BY BA.EmployeeID,EGID,ActivityID,AGID,BA.BARate ,BATax1_Rate,BATax2_Rate,BATax3_Rate"
            ' The sort part is appended exactly as given after the wrapped query, for example "
            ' ORDER BY Employee". The wrapper lets the sort part refer to the output aliases.
            If sortQueryPartService <> "" Then
                strSqlOriginal = "SELECT * FROM ( " & strSqlOriginal & " ) CumulativeService " & sortQueryPartService
            End If

            'Need to fill an extra datagrid with the original data, w/o paging for proper totals!!!

            'Set the datasource to Nothing to ensure proper cleanup
            gridService.DataSource = Nothing
            ' The unpaged table is kept in ViewState because the totals below and the row count
            ' need every row, while the grid receives only one page.
            ViewState("BudgetServices_Main") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSqlOriginal, True)

            ' VirtualItemCount gives the grid the overall row count, so its pager offers every
            ' page even though only the current page is bound.
            gridService.VirtualItemCount = CType(ViewState("BudgetServices_Main"), DataTable).Rows.Count
            gridService.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSqlOriginal, CShort(gridService.CurrentPageIndex), 10, CInt(Session("MaximumRecords")), False)
            gp_BindGrid(gridService, gridService.DataSource)
            ' fp_FillAmtGridColumn receives the full unpaged table, not the displayed page.
            fp_FillAmtGridColumn("Services", ViewState("BudgetServices_Main"))

            '****************************************************************************************
            '***************************  End of Budget Activity  ****************************************
            '****************************************************************************************

            '************************************************************
            '******************   Budget Expense ***********************
            '************************************************************

            ''''''''''''''''''' Expense Code ''''''''''''''''''''''''''

            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                ' These are the same fallbacks as for services: the employee or the employee
                ' group, and the expense or the expense group (XGID).
                strSqlOriginal = "SELECT CASE WHEN(BE.EmployeeID <> '') THEN BE.EmployeeID ELSE BE.EGID END AS Employee, "
                strSqlOriginal += "CASE WHEN(BE.ExpID <> '') THEN BE.ExpID ELSE BE.XGID END AS Expense, "
                strSqlOriginal += "MAX(Convert(varchar(max), ISNULL(BE.BEMemo,''))) AS BEMemo,"
                strSqlOriginal += "MAX(Convert(varchar(max), ISNULL(BE.BEID,''))) AS BEID,"
            Else
                strSqlOriginal = "SELECT IIf(BE.EmployeeID <> '', BE.EmployeeID, BE.EGID) AS Employee,"
                strSqlOriginal += "IIf(BE.ExpID <> '', BE.ExpID, BE.XGID) AS Expense, "
                strSqlOriginal += "MAX(CSTR(IIF(ISNULL(BE.BEMemo),'',BE.BEMemo))) AS BEMemo,"
                strSqlOriginal += "MAX(Cstr(IIF(ISNULL(BE.BEID),'',BE.BEID))) AS BEID,"
            End If

            strSqlOriginal += "BE.EmployeeID, BE.EGID, BE.ExpID, BE.XGID, MAX(BE.BEDescription) AS BEDescription, "
            ' Across merged lines, units are summed and the unit amount is averaged. Markup and
            ' the three tax rates are group keys, so lines that differ in any of them stay apart.
            strSqlOriginal += "SUM(BE.BEUnits) AS BEUnits, AVG(BE.BEAmt) AS BEAmt, BE.BEMarkup, BE.BETax1_Rate, BE.BETax2_Rate, "
            strSqlOriginal += "BE.BETax3_Rate, MAX(BE.BudgetID) AS BudgetID,  MAX(BE.LastUpdated) AS LastUpdated, MAX(BE.QBLinkID) AS QBLinkID, "
            strSqlOriginal += "AVG(BE.PercentComplete) AS PercentComplete,"
            strSqlOriginal += " MAX(BE.Other1) AS Other1, MAX(BE.Other2) AS Other2, MAX(BE.Other3) AS Other3 "
            strBudType = ""

            ' fp_VisibleColumns looks up these alias names in GridExpense, so they must keep
            ' matching the grid's bound columns.
            strSqlOriginal += ",MAX(BE.ChargeAmount) AS ELChargeAmount ,MAX(BE.CostAmount)  AS ELCostAmount,MAX(BE.ELUnits) AS ActualUnits"
            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                strSqlOriginal += " , CASE WHEN COUNT(BE.ProjectID)>1 THEN 'Multiple Phases' ELSE MAX(BE.ProjectID) END AS ProjectID "
            Else
                strSqlOriginal += " , IIF ( COUNT(BE.ProjectID)>1 , 'Multiple Phases' , MAX(BE.ProjectID) ) AS ProjectID "
            End If
            strBudType += " FROM (SELECT *  FROM (SELECT * FROM BudgetExpense  BTemp INNER JOIN "
            strSqlOriginal += strBudType
            strSqlOriginal = strSqlOriginal & " (SELECT ProjectID,BudgetID AS BID From Project WHERE 1=1 AND " & strSubLevelProj & ") P ON P.BID=BTemp.BudgetID) BAC "

            strSqlOriginal += "LEFT JOIN ("
            strSqlOriginal += "Select  BEID AS BudgetDetailID,SUM(BDF.CostAmount) AS CostAmount,SUM(BDF.ChargeAmount) AS ChargeAmount,SUM(BDF.ELUnits) AS ELUnits,MAX(ProjectID) AS PID  "
            strSqlOriginal += "FROM ("
            ' The actual cost of each expense log row is ELCost × ELunits. The charge is the
            ' stored ElChgAmt, summed as it is.
            strSqlOriginal += "Select BD.EmployeeID,BD.ExpID,BD.EGID,XGID,BEID,SUM(EL.ELCost*EL.ELunits) as CostAmount,"
            strSqlOriginal += "Sum(EL.ElChgAmt) AS ChargeAmount, SUM(EL.ELUnits) as ELUnits, MAX(EL.ProjectID) AS ProjectID  FROM"

            ' As with time entries, the project's key is renamed ProjID, so EL.ProjectID is the
            ' only ProjectID column seen by the condition in the WHERE below.
            strSqlOriginal = strSqlOriginal & "  (ExpenseLog EL  INNER JOIN (SELECT ProjectID As ProjID ,BudgetID FROM Project WHERE 1=1 AND " & strSubLevelProj & ") Prj "
            strSqlOriginal += " ON Prj.ProjID=EL.ProjectID) "
            strSqlOriginal += " INNER JOIN "
            strSqlOriginal += "(Select BE.BudgetID,"
            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                strSqlOriginal += " CASE WHEN BE.EmployeeID='' OR BE.EmployeeID IS null THEN EGD.EmployeeID  ELSE BE.EmployeeID END AS EmployeeID,"
                ' An empty or null expense ID expands to every member of the expense group, just
                ' as activity groups do above.
                strSqlOriginal += "CASE WHEN BE.ExpID='' OR BE.ExpID IS NUll THEN XGD.ExpID ELSE BE.ExpID END AS ExpID,"
            Else
                strSqlOriginal += " IIF ( BE.EmployeeID='' OR ISNULL(BE.EmployeeID) , EGD.EmployeeID  , BE.EmployeeID ) AS EmployeeID,"
                strSqlOriginal += "IIF ( BE.ExpID='' OR ISNULL(BE.ExpID) , XGD.ExpID , BE.ExpID ) AS ExpID,"
            End If

            strSqlOriginal += "EGD.EGID,XGD.XGID, BE.BEID "
            strSqlOriginal += "FROM ((BudgetExpense BE  LEFT JOIN   EmployeeGroupDetail EGD ON BE.EGID=EGD.EGID ) "
            strSqlOriginal += "LEFT JOIN ExpenseGroupDetail XGD ON  XGD.XGID =BE.XGID) "

            ' Expense log rows match a budget expense line on employee, expense and the project's
            ' budget.
            strSqlOriginal += ") BD ON EL.EmployeeID=BD.EmployeeID  AND EL.ExpID=BD.ExpID "
            strSqlOriginal += " AND Prj.BudgetID=BD.BudgetID"

            'This is a view which joins all the data for Cost-Amount calculation.
            strSqlOriginal = strSqlOriginal & " WHERE 1=1 AND " & strSubLevelProj
            strSqlOriginal += " Group BY BD.EmployeeID,BD.ExpID,BD.EGID,XGID,BEID) BDF  Group BY BEID ) BudgetCharge "
            ' This left join works as it does for services. Budget expense lines without log rows
            ' still appear, and actuals attach only when PID matches the line's project.
            strSqlOriginal += "ON BudgetCharge.BudgetDetailID=BAC.BEID  AND BudgetCharge.PID=BAC.ProjectID "


            If strBudType = "" Then
                strSqlOriginal += ",0 AS ELChargeAmount,0 AS ELCostAmount,0 AS ActualUnits"
                If Session("gs_DataProvider").ToUpper() = "SQL" Then
                    strSqlOriginal += " , CASE WHEN COUNT(BE.ProjectID)>1 THEN 'Multiple Phases' ELSE MAX(BE.ProjectID) END AS ProjectID "
                Else
                    strSqlOriginal += " , IIF ( COUNT(BE.ProjectID)>1 , 'Multiple Phases' , MAX(BE.ProjectID) ) AS ProjectID "
                End If
                strSqlOriginal += " FROM (SELECT *  FROM BudgetExpense BTemp INNER JOIN "
                strSqlOriginal = strSqlOriginal & " (SELECT ProjectID,BudgetID AS BID From Project WHERE 1=1 AND " & strSubLevelProj & ") P ON P.BID=BTemp.BudgetID "
            End If
            strSqlOriginal += " ) BE "
            strSqlOriginal += " GROUP BY BE.EmployeeID,EGID,ExpID,XGID ,BE.BEMarkup,BETax1_Rate,BETax2_Rate,BETax3_Rate"


            ' The expense sort part is appended exactly as given, in the same way as the service
            ' sort part.
            If sortQueryPartExpense <> "" Then
                strSqlOriginal = "SELECT * FROM ( " & strSqlOriginal & " ) CumulativeExpense " & sortQueryPartExpense
            End If



            'Need to fill an extra datagrid with the original data, w/o paging for proper totals!!!

            GridExpense.DataSource = Nothing
            ' As with services, the unpaged table is kept for the totals and for VirtualItemCount.
            ViewState("BudgetExpenses_Main") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSqlOriginal, True)

            GridExpense.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSqlOriginal, CShort(GridExpense.CurrentPageIndex), 10, CInt(Session("MaximumRecords")), False)
            GridExpense.VirtualItemCount = CType(ViewState("BudgetExpenses_Main"), DataTable).Rows.Count
            gp_BindGrid(GridExpense, GridExpense.DataSource)
            fp_FillAmtGridColumn("Expenses", ViewState("BudgetExpenses_Main"))

            '''''''''''''''''''''''''''''''''''''''''''''''''''

            '' Calculate Budget Total

            CType(ViewState("BudgetServices_Main"), DataTable).Columns.Add(New DataColumn("TotalLaborAmt", GetType(System.Decimal)))
            ' The DataTable computes this expression column as hours × rate × (1 + summed tax
            ' percents/100). For example, 10 hours at 50 with taxes 8, 0 and 0 give 500 × 1.08 =
            ' 540. The column is added to the table held in ViewState, so it is stored with that
            ' table.
            CType(ViewState("BudgetServices_Main"), DataTable).Columns("TotalLaborAmt").Expression = "(BAHours * BARate) * (1 + BATax1_Rate/100 + BATax2_Rate/100 + BATax3_Rate/100)"
            'Need to calculate labor, expense, and miscellaneous

            dblTotalLaborAmt = IIf(CType(ViewState("BudgetServices_Main"), DataTable).Rows.Count > 0, CType(ViewState("BudgetServices_Main"), DataTable).Compute("SUM(TotalLaborAmt)", ""), 0)
            ' The labor total is shown as currency with the session's number of decimal places.
            txtLabTotal.Text = FormatCurrency(dblTotalLaborAmt, CType(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer))

            CType(ViewState("BudgetExpenses_Main"), DataTable).Columns.Add(New DataColumn("TotalExpAmt", GetType(System.Decimal)))
            ' The total for each expense row is units × amount × (1 + markup/100) × (1 + summed
            ' tax percents/100). For example, 4 units at 25 with markup 10 and tax 5 give 100 ×
            ' 1.10 × 1.05 = 115.5.
            CType(ViewState("BudgetExpenses_Main"), DataTable).Columns("TotalExpAmt").Expression = "(BEUnits*BEAmt *(1+BEMarkup/100))*(1+ BETax1_Rate/100 + BETax2_Rate/100 + BETax3_Rate/100)"
            ' IIf evaluates both of its arguments, so Compute runs even on an empty table. The row
            ' count check makes the result 0 in that case.
            dblTotalExpAmt = IIf(CType(ViewState("BudgetExpenses_Main"), DataTable).Rows.Count > 0, CType(ViewState("BudgetExpenses_Main"), DataTable).Compute("SUM(TotalExpAmt)", ""), 0)
            txtExpTotal.Text = FormatCurrency(dblTotalExpAmt, CType(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer))

            ' An empty misc amount counts as 0, and the box is refilled with a formatted zero.
            If String.IsNullOrEmpty(txtMiscAmt.Text) Then
                ' For example, labor of 540 and expenses of 115.5 give a total of 655.5, shown as
                ' currency.
                txtTotal.Text = Format(dblTotalLaborAmt + dblTotalExpAmt, "currency")
                txtMiscAmt.Text = Format("0", "currency")
            Else
                ' CDbl reads the misc text back. Text it cannot convert throws, and the Catch
                ' below shows the error while the total keeps its old value.
                txtTotal.Text = Format(dblTotalLaborAmt + CDbl(txtMiscAmt.Text) + dblTotalExpAmt, "currency")
                txtMiscAmt.Text = Format(txtMiscAmt.Text, "currency")
            End If
        Catch ex As Exception
            ' Grids and labels that were set before the error stay as they are.
            Alert.Show(ex.Message, "", False, "", Me.Page.Title)
        End Try

    End Sub

#Region " Buttons "

    Private Sub lnkSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        ' A user without submit permission gets an alert and is not redirected.
        If Session("AllowSubmit_Budget") = False Then
            Alert.Show("You do not have permission to submit the budget for approval.", "", False, "", Me.Page.Title)
            Exit Sub
        End If

        Session("FROM_BUDGET") = True
        Dim url As String
        ' The budget ID comes from the selected dropdown value. The Created-by text is trimmed and
        ' URL-encoded as the employee ID.
        url = "..\TimeExpense\SubmitForm.aspx?budgetID=" & ddBudgetId.SelectedValue.ToString() & "&employeeID=" & HttpUtility.UrlEncode(txtCreatedby.Text.Trim)
        Dim ajaxStr As String = ""

        ' Each approval field is added to the URL, encoded, only when the page has stored it in
        ' ViewState.
        If ViewState("ApprovalStatus") IsNot Nothing Then
            ajaxStr = "&approvalstatus=" + HttpUtility.UrlEncode(CStr(ViewState("ApprovalStatus")))
        End If

        If ViewState("SubmittedBy") IsNot Nothing Then
            ajaxStr += "&submittedby=" + HttpUtility.UrlEncode(CStr(ViewState("SubmittedBy")))
        End If

        If ViewState("ApprovedBy") IsNot Nothing Then
            ajaxStr += "&approvedBy=" + HttpUtility.UrlEncode(CStr(ViewState("ApprovedBy")))
        End If
        url += ajaxStr

        ' Response.Redirect with one argument ends the current response, so nothing after it runs.
        Response.Redirect(url)


    End Sub

#End Region

    ''' <summary>
    ''' With update permission, the project dropdown is shown and filled first, and then the normal
    ''' add-activity flow runs with Nothing for sender and e. The cumulative link is hidden
    ''' afterwards, so it cannot be clicked again while the new line is being added.
    ''' </summary>
    Private Sub lnkAddActivityCumulative_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkAddActivityCumulative.Click
        If Session("AllowUpdate_Budget") = True Then
            lblCProjectID.Visible = True
            ddCProjectID.Visible = True
            fp_GetProjectForCumulativeNew()
            lnkAddNewAct_Click(Nothing, Nothing)
            lnkAddActivityCumulative.Visible = False
        Else
            Alert.Show("You do not have permission to update the Budget.", "", False, "", Me.Page.Title)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' This handler mirrors the activity version, but starts the add-expense flow and hides the
    ''' cumulative expense link.
    ''' </summary>
    Private Sub lnkAddExpenseCumulative_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkAddExpenseCumulative.Click
        If Session("AllowUpdate_Budget") = True Then
            lblCProjectID.Visible = True
            ddCProjectID.Visible = True
            fp_GetProjectForCumulativeNew()
            lnkAddNewExp_Click(Nothing, Nothing)
            lnkAddExpenseCumulative.Visible = False
        Else
            Alert.Show("You do not have permission to update the budget.", "", False, "", Me.Page.Title)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Fills ddCProjectID with the project and its sub-levels that have a budget. Each item's text
    ''' is the ProjectID and its value is the BudgetID, so the selected value is a budget ID.
    ''' </summary>
    Private Sub fp_GetProjectForCumulativeNew()
        Dim lvSqlSubLevelProj As String
        Dim strSql As String
        Dim dtProject As DataTable = Nothing
        Dim pPID As String
        ' The query string must contain budProjectID. A missing key gives Nothing, ToString then
        ' throws, and this method has no handler of its own.
        pPID = Request.QueryString("budProjectID").ToString()
        Dim pSubLevel = ""
        lvSqlSubLevelProj = gf_GetSubLevelsOfProject(pPID, pSubLevel, Nothing)
        ' Rows without a BudgetID are excluded, so every dropdown item has a value.
        strSql = "SELECT ProjectID,BudgetID FROM PROJECT WHERE " & lvSqlSubLevelProj & " AND BudgetID IS NOT NULL;"

        dtProject = Nothing
        dtProject = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSql, True)
        ' If no table comes back, the dropdown keeps whatever items it already had.
        If Not dtProject Is Nothing Then
            ddCProjectID.DataSource = dtProject
            ddCProjectID.DataTextField = "ProjectID"
            ddCProjectID.DataValueField = "BudgetID"
            ddCProjectID.DataBind()
        End If


    End Sub
    ''' <summary>
    ''' The project dropdown is shown only when ProjectToBudget is "true" and pType is "Main", and
    ''' both checks are exact, case-sensitive matches. In every other case the label and dropdown
    ''' are hidden.
    ''' </summary>
    Private Sub fp_ProjectInCumulative()

        If Not Request.QueryString("ProjectToBudget") Is Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then
            If Not Request.QueryString("pType") Is Nothing AndAlso Request.QueryString("pType") = "Main" Then
                lblCProjectID.Visible = True
                ddCProjectID.Visible = True
                fp_GetProjectForCumulativeNew()
            Else
                lblCProjectID.Visible = False
                ddCProjectID.Visible = False
            End If

        Else
            lblCProjectID.Visible = False
            ddCProjectID.Visible = False
        End If

        ' Both cumulative links are hidden on every path. fp_disableDDsforMain later shows exactly
        ' one of them again.
        lnkAddExpenseCumulative.Visible = False
        lnkAddActivityCumulative.Visible = False

    End Sub
End Class
