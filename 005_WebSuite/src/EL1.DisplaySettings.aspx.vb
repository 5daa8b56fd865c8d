' This partial class supports an expense log grid page. It decides whether cost amounts can be
' totalled in one currency, builds SQL fragments (a select list, a workflow join and an employee
' filter) that are joined into queries kept in Session, and saves and restores each user's display
' settings as one string delimited by " .| ". fp_SaveDisplaySettings and fp_GetLastUserInfo must
' keep the same field order: 0 view index, 1 employee or project text, 2 period index, 3
' period-including date, 4 rows index, 5 to 9 check boxes, 10 apply-filters index, 11 and 12
' custom dates. State shared between calls lives in Session (cnGlobal, EL_Where, gs_EmpFilter,
' EL_sSQL) and in ViewState (CalculateCostAmountTotals, sumCostAmt). fp_Close either closes a
' popup window opened from invoice details or goes through fp_NavigateToHome, which clears session
' keys, saves the settings and runs client-side navigation.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.Data.OleDb.OleDbCommand

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Working tables that fp_NavigateToHome sets to Nothing when leaving the page.
    ''' </summary>
    Dim dt_Emp As DataTable
    Dim dt_Proj As DataTable
    Dim dt_Expense As DataTable

    ''' <summary>
    ''' Its checked state is stored as field 9 of the display settings string.
    ''' </summary>
    Protected WithEvents chkCostIncludesPurchaseTax As Global.System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Sets ViewState("CalculateCostAmountTotals") from the distinct non-null CurrencySymbol values
    ''' in pDT. More than one symbol gives False. Exactly one symbol that matches gs_decCurrSym
    ''' gives True, and so does no symbol at all. One different symbol gives False. For example,
    ''' symbols "$", null, "$" leave one distinct "$", so the result is True when gs_decCurrSym is
    ''' "$". An empty or Nothing table leaves both ViewState values untouched.
    ''' </summary>
    Private Sub fp_CalculateCostAmtTotal(pDT As DataTable)
        Dim vSQL As String
        Dim decSumFAmt As Double = 0
        If pDT IsNot Nothing AndAlso pDT.Rows.Count > 0 Then
            Dim vDV As New DataView(pDT)
            Dim vCountCur As Int16 = 0
            ' Null symbols are filtered out so rows without a currency are not counted as a
            ' separate currency.
            vDV.RowFilter = "CurrencySymbol IS NOT NULL"
            vCountCur = vDV.ToTable(True, "CurrencySymbol").Rows.Count
            If vCountCur > 1 Then
                ViewState("CalculateCostAmountTotals") = False
            ElseIf vDV.ToTable(True, "CurrencySymbol").Select("CurrencySymbol='" & gs_decCurrSym & "'").Length > 0 OrElse vCountCur = 0 Then
                ViewState("CalculateCostAmountTotals") = True
            Else
                ViewState("CalculateCostAmountTotals") = False
            End If
            If ViewState("CalculateCostAmountTotals") = True Then 'Calculate the Sum Directly
                ' Each row's cost is cast to DECIMAL(32,4) and rounded to the session's
                ' DecimalPlacesForAmounts before summing, so the total matches the rounded row
                ' amounts. For example, 3 units at 0.3333 gives 0.9999, which rounds to 1.00 with
                ' 2 places. The same EL_Where and gs_EmpFilter strings used elsewhere restrict the
                ' sum, so they must already be set before this runs.
                vSQL = "SELECT SUM(ROUND(CAST(ELCostForeign*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & "))  AS CostAmt FROM (ExpenseLog INNER JOIN Project ON " & _
                            " ExpenseLog.ProjectID = Project.ProjectID) LEFT JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session("EL_Where") & Session("gs_EmpFilter")
                decSumFAmt = gf_ExecuteQueryScalar(vSQL, Session("cnGlobal"), "Double")
                ViewState("sumCostAmt") = 0
                ViewState("sumCostAmt") = decSumFAmt
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores a UNION of check numbers per expense log row in Session("dtCheckNumbers"). Payment
    ''' rows take APTransactionTable.Ref through ApTransactionID. Invoice rows go from VendorBillID
    ''' through APTransactionDetails and APTransactionTable to CheckDetails. Exceptions are logged
    ''' and not rethrown.
    ''' </summary>
    Private Function fillCheckNumbers()
        Try
            Dim sSql As String = " SELECT Ref as CheckNumber,ExpenseLog.ApTransactionID,ExpenseLog.VendorBillID,ExpenseLog.ELID FROM APTransactionTable INNER Join ExpenseLog on APTransactionTable.APTransactionID = ExpenseLog.ApTransactionID "
            sSql = sSql & " WHERE TransactionType = " & TransactionType.Payment & " UNION "
            sSql = sSql & " SELECT  CheckNumber,ExpenseLog.ApTransactionID,ExpenseLog.VendorBillID,ExpenseLog.ELID FROM ((( ExpenseLog "
            sSql = sSql & " INNER JOIN APTransactionDetails on ExpenseLog.VendorBillID = APTransactionDetails.VendorBillID )"
            sSql = sSql & " INNER JOIN APTransactionTable on APTransactionDetails.ApTransactionID = APTransactionTable.APTransactionID ) "
            sSql = sSql & " INNER JOIN CheckDetails on APTransactionTable.CheckID = CheckDetails.CheckID ) "
            sSql = sSql & " where APTransactionDetails.TransactionType = " & TransactionType.Invoice
            ' This GROUP BY belongs only to the second SELECT and collapses repeated rows when a
            ' bill matches several detail lines. The UNION itself removes duplicates between the
            ' two halves.
            sSql = sSql & " GROUP By CheckNumber,ExpenseLog.EmployeeID,	ExpenseLog.ApTransactionID,	ExpenseLog.VendorBillID,ExpenseLog.ELID  "
            Session("dtCheckNumbers") = gf_GetDataTable2(Session("cnGlobal"), sSql, True)
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' LOAD, REFRESH and unknown keys return an empty string. SUBMIT opens three parentheses in
    ''' FROM but closes only two, so the caller must append a join that closes the last one, as the
    ''' fragment from ff_GetELSubmittalWorkflow does. EXPENSEDETAILS closes all three and
    ''' inner-joins TransactionTable, so rows without a transaction are dropped.
    ''' </summary>
    Private Function ff_GetSelectQueryPart(ByVal pSelectStatementFor As String) As String
        Dim vSelectSQL As String = ""
        Select Case pSelectStatementFor.ToUpper
            Case "LOAD"
            Case "REFRESH"
            Case "SUBMIT"
                vSelectSQL = "SELECT ELID, ELDate, ExpenseLog.ProjectID, ExpenseLog.EmployeeID, ExpID, ELUnits, ELCostForeign, ELDescription, ELChgAmt, ELBillable, ELPosted, ELBilled, "
                ' SUBMIT has no TransactionTable join, so TransactionInvNum is returned as an
                ' empty literal.
                vSelectSQL = vSelectSQL & " ELMemoFlag, VendorBillID, CreatedOn,'' AS TransactionInvNum, Classification, ExpenseLog.CurrencyID AS CurrencyID, ExpenseLog.TransactionID AS TransactionID,"
                ' ForeignAmount removes purchase tax from the gross cost, then adds markup and the
                ' three taxes. For example, 2 units at 55 gives 110. Dividing by 1.10 for a 10
                ' rate gives 100, a 20 markup gives 120, and taxes of 5, 0 and 0 give 126. CostAmt
                ' stays the gross 110.
                vSelectSQL = vSelectSQL & " ((ELunits*ELCostForeign)/(1+PurchaseTaxRate/100)) * (1 + (ELMarkup/100)) * (1 + ((ELTax1 + ELTax2 + ELTax3)/100)) AS ForeignAmount,(ELunits*ELCostForeign) AS CostAmt, " _
                    & " CurrencyMultiplier.CurrencySymbol,ExpenseLog.HasLinkedFiles  FROM (((ExpenseLog "
                vSelectSQL = vSelectSQL & " INNER JOIN Project ON ExpenseLog.ProjectID=Project.ProjectID) LEFT JOIN CurrencyMultiplier ON ExpenseLog.CurrencyID = CurrencyMultiplier.CurrencyID )"
            Case "EXPENSEDETAILS"
                vSelectSQL = "SELECT ELID,ELDate,ExpenseLog.ProjectID, ExpenseLog.EmployeeID,  ExpID,ELUnits, ELCostForeign, ELDescription, "
                vSelectSQL = vSelectSQL & " ELChgAmt, ELBillable, ELPosted,  ELBilled,  ELMemoFlag,  VendorBillID, "
                vSelectSQL = vSelectSQL & " CreatedOn, TransactionTable.TransactionInvNum AS TransactionInvNum, Classification, ExpenseLog.CurrencyID AS CurrencyID,"
                vSelectSQL = vSelectSQL & " ((ELunits*ELCostForeign)/(1+PurchaseTaxRate/100)) * (1 + (ELMarkup/100)) * (1 + ((ELTax1 + ELTax2 + ELTax3)/100)) AS ForeignAmount,(ELunits*ELCostForeign) AS CostAmt, " _
                    & " CurrencyMultiplier.CurrencySymbol,ExpenseLog.HasLinkedFiles,  "
                vSelectSQL = vSelectSQL & " TransactionTable.TransactionID AS TransactionID  "
                vSelectSQL = vSelectSQL & " FROM (((ExpenseLog "
                vSelectSQL = vSelectSQL & " INNER JOIN Project ON ExpenseLog.ProjectID=Project.ProjectID)"
                vSelectSQL = vSelectSQL & " LEFT JOIN CurrencyMultiplier ON ExpenseLog.CurrencyID = CurrencyMultiplier.CurrencyID) "
                vSelectSQL = vSelectSQL & " INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID ) "
        End Select
        Return vSelectSQL
    End Function

    ''' <summary>
    ''' Builds an INNER JOIN to a derived table holding each record's latest workflow row, the one
    ''' whose LastUpdated equals the maximum for its LinkedRecordID and WorkFlowType. Rows are kept
    ''' only for EntryType 7 and WorkFlowAction 3. SelectSubmittedFilter "Submitted" also allows
    ''' action 1, and "Rejected" also allows action 4.
    ''' </summary>
    Private Function ff_GetELSubmittalWorkflow() As String
        Dim vSQLText As String = ""
        Dim vINVApp As Boolean = False
        Dim vINVRej As Boolean = False
        vSQLText = " INNER JOIN "

        vSQLText = vSQLText & " (SELECT WorkFlow.LinkedRecordID, "
        vSQLText = vSQLText & " Workflow.WorkFlowType "
        vSQLText = vSQLText & " FROM WorkFlow "
        vSQLText = vSQLText & " INNER JOIN"
        vSQLText = vSQLText & " (SELECT WorkFlow.LinkedRecordID, "
        vSQLText = vSQLText & " WorkFlow.WorkFlowType, "
        vSQLText = vSQLText & " MAX(WorkFlow.LastUpdated) AS MaxOfLastUpdated "
        vSQLText = vSQLText & " FROM WorkFlow "
        vSQLText = vSQLText & " GROUP BY WorkFlow.LinkedRecordID, "
        vSQLText = vSQLText & " WorkFlow.WorkFlowType) LastWFItems ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID "
        vSQLText = vSQLText & " AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType "
        vSQLText = vSQLText & " AND WorkFlow.LastUpdated = LastWFItems.MaxofLastUpdated) "
        vSQLText = vSQLText & " WHERE(WorkFlow.EntryType = 7) "
        vSQLText = vSQLText & " AND "

        ' vINVApp and vINVRej only record that an opening "((" group was added, which the OR
        ' clause below must close.
        If Session("SelectSubmittedFilter") = "Submitted" Then
            vSQLText = vSQLText & " ((WorkFlow.WorkFlowAction=1) "
            vINVApp = True
        End If
        If Session("SelectSubmittedFilter") = "Rejected" Then
            vSQLText = vSQLText & " ((WorkFlow.WorkFlowAction=4)"
            vINVRej = True
        End If
        If vINVApp Or vINVRej Then
            ' The last closing parenthesis ends the derived table opened after INNER JOIN.
            vSQLText = vSQLText & " OR (WorkFlow.WorkFlowAction=3))) "
        Else
            vSQLText = vSQLText & " (WorkFlow.WorkFlowAction=3)) "
        End If
        ' The derived table is aliased WorkFlow, the same name as the base table, so the ON clause
        ' refers to the alias.
        vSQLText = vSQLText & " WorkFlow ON "
        ' With the SQL provider, ELID is cast to text to compare with LinkedRecordID. Otherwise
        ' LinkedRecordID is wrapped in braces before comparing, so it must be stored without them.
        ' In both cases the final parenthesis closes the one left open by the SUBMIT select part.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            vSQLText = vSQLText & " WorkFlow.LinkedRecordID = CAST(ExpenseLog.ELID AS Varchar(255))) "
        Else 'CA Provider
            vSQLText = vSQLText & " ('{' + WorkFlow.LinkedRecordID + '}') = ExpenseLog.ELID )"
        End If
        Return vSQLText
    End Function

    ''' <summary>
    ''' Writes Session("gs_EmpFilter"), an " AND ..." clause appended after EL_Where. If
    ''' giELReadAllEmpData is missing or True, the filter is empty. Managers allowed by
    ''' gi_ELAllow_RUD_EmpMNGR see their own rows plus those of employees whose EmpManager is the
    ''' user. Everyone else sees only their own rows. Single quotes in the IDs are doubled.
    ''' </summary>
    Private Sub fp_BuildEmpMgrFilterString()
        If Not Session("giELReadAllEmpData") Is Nothing AndAlso Session("giELReadAllEmpData") = False Then
            If Not Session("gi_ELAllow_RUD_EmpMNGR") Is Nothing AndAlso Session("gi_ELAllow_RUD_EmpMNGR") = True Then
                ' In the ShowSubmitted case, ShowOnlyEmployee replaces the user's own ID in the
                ' first condition. DashBoard_ShowSubmittedTime is set only here and never cleared
                ' by this method.
                If Session("ShowSubmitted") = True AndAlso Session("ShowOnlyEmployee") <> "" Then
                    ViewState("DashBoard_ShowSubmittedTime") = "True"
                    Session("gs_EmpFilter") = " AND ((ExpenseLog.EmployeeID='" & Replace(CStr(Session("ShowOnlyEmployee")), "'", "''") & "') OR (ExpenseLog.EmployeeID IN ( SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')) )"
                Else
                    Session("gs_EmpFilter") = " AND ((ExpenseLog.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') OR (ExpenseLog.EmployeeID IN ( SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')) )"
                End If
            Else
                Session("gs_EmpFilter") = " AND (ExpenseLog.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
            End If
        Else
            Session("gs_EmpFilter") = ""
        End If
    End Sub

    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        ' The page index is reset first so it cannot point past the last page after resizing. For
        ' example, page 5 at 10 rows with 120 records is invalid once 50 rows gives only 3 pages.
        gridEL.CurrentPageIndex = 0
        gridEL.PageSize = ddRows.SelectedValue
        ' Reloads the saved query Session("EL_sSQL") with the new page size and MaximumRecords,
        ' then rebinds and refreshes.
        dt = gf_GetDataTable(Session("cnGlobal"), Session("EL_sSQL"), 0, ddRows.SelectedValue, Session("MaximumRecords"), False)
        BindGrid(gridEL, dt)
        Me.fp_Refresh(0)
    End Sub

    ''' <summary>
    ''' Saves the user's display settings under EL_DisplaySettings. Any exception is swallowed, so a
    ''' failed save never blocks closing the page.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim sSearchString As String
        Dim vCurrentUser As String

        Try
            vCurrentUser = Session("gs_UserID").ToUpper
            sSearchString = cmbViewBy.SelectedIndex
            sSearchString = sSearchString & " .| " & txtEmpProj.Text.Trim
            sSearchString = sSearchString & " .| " & cmbPeriod.SelectedIndex
            sSearchString = sSearchString & " .| " & periodIncludingDate.Text.Trim
            sSearchString = sSearchString & " .| " & ddRows.SelectedIndex
            ' CInt gives -1 for True and 0 for False. fp_GetLastUserInfo converts these strings
            ' back to Boolean when it loads them.
            sSearchString = sSearchString & " .| " & CInt(chkFilters.Checked)
            sSearchString = sSearchString & " .| " & CInt(chkMatchByName.Checked)
            sSearchString = sSearchString & " .| " & CInt(chkShowTotals.Checked)
            sSearchString = sSearchString & " .| " & CInt(chkShowControlUnits.Checked)
            sSearchString = sSearchString & " .| " & CInt(chkCostIncludesPurchaseTax.Checked)
            sSearchString = sSearchString & " .| " & ddApplyFilters.SelectedIndex

            ' A "Custom" period adds fields 11 and 12, giving 13 fields instead of 11. The loader
            ' checks the array length before reading them.
            If cmbPeriod.SelectedValue = "Custom" Then      'Update Date range
                sSearchString = sSearchString & " .| " & txtDateFromEL.Text
                sSearchString = sSearchString & " .| " & txtDateToEL.Text
            End If

            Call gf_WriteSettings(Session("cnGlobal"), "EL_DisplaySettings", sSearchString, True, vCurrentUser, False)
        Catch Ex As Exception
        End Try

    End Sub

    Private Sub fp_NavigateToHome()
        ' On Error Resume Next lets every later step run even if an earlier one throws, so the
        ' settings are still saved and the script is still registered.
        On Error Resume Next
        dt = Nothing
        dt_Emp = Nothing
        dt_Proj = Nothing
        dt_Expense = Nothing
        Session.Remove("giELAllowUpdate")
        Session.Remove("giELAllowDelete")
        Session.Remove("giELReadAllEmpData")
        Session.Remove("giELAccesTopEval")
        Session.Remove("giELAllowPrint")
        Session.Remove("giELAccesBillCol")
        Session.Remove("giELAllowRemb")
        Session.Remove("giELAllowMarkPaid")
        Session.Remove("giELAllowPost")
        Session.Remove("giELAllowMemo")
        Session.Remove("gi_ELAllowBilledEdit")
        Session.Remove("gi_ELAllowPostedEdit")
        Session.Remove("giELAllowAddNew")
        Session.Remove("giELPostWhenEmpIsMgr")
        Session.Remove("gi_ELAllowDescriptionEdit")
        Session.Remove("HideTaxFieldforExpE")
        Session.Remove("gs_ELFocusID")
        Session.Remove("gi_AllowEditSubmittedEL")
        ' Settings are saved after the keys are removed. Only page controls are read, so the order
        ' does not affect what is saved.
        Call fp_SaveDisplaySettings()
        MaintainScrollPositionOnPostBack = False
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "Alert Message", "<script language=Javascript> LogoutNavigator(); </script>")
    End Sub

    ''' <summary>
    ''' Restores controls from the saved EL_DisplaySettings string. The default "0" has a single
    ''' field, so it fails the UBound check and only the period-including date is set. Most field
    ''' reads are wrapped in Try so a stale or invalid saved value leaves the control as it was.
    ''' Missing trailing check-box fields fall back to False.
    ''' </summary>
    Private Sub fp_GetLastUserInfo()
        Dim vRes As String
        Dim vField() As String
        Dim vCurrentUser As String
        Dim vProjStat As String

        vCurrentUser = UCase(Session("gs_UserID"))
        vRes = gf_GetSettings(Session("cnGlobal"), "EL_DisplaySettings", "0", True, vCurrentUser, False)
        vField = Split(vRes, " .| ")
        If UBound(vField) > 2 Then
            ' The view index is restored first because every later branch depends on it.
            cmbViewBy.SelectedIndex = vField(0)
            ' Users who cannot read all employee data get no restored text here. The block below
            ' decides their value.
            If Session("giELReadAllEmpData") = False Then
            Else
                Try
                    txtEmpProj.Text = gf_ValidateLastUserInfo(vField(1), cmbViewBy.SelectedIndex, False)
                Catch
                End Try
            End If
            ' For restricted non-supervisor users without manager rights, view index 0 or 2 forces
            ' the text to their own validated ID and locks it. Vendors in view 0 and non-vendors
            ' in view 2 get an empty value instead.
            If Session("gs_UserID") <> "" And Not Session("gs_UserID").ToString().ToUpper() = "SUPERVISOR" Then
                If Session("giELReadAllEmpData") = False Then
                    If Session("gi_ELAllow_RUD_EmpMNGR") = True Then
                    ElseIf cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                        txtEmpProj.Text = gf_ValidateLastUserInfo(Session("gs_UserID"), cmbViewBy.SelectedIndex, False)
                        If (cmbViewBy.SelectedIndex = 0 And Session("gs_IsLoggedInUserVendor") = True) Then
                            txtEmpProj.Text = ""
                        ElseIf (cmbViewBy.SelectedIndex = 2 And Session("gs_IsLoggedInUserVendor") = False) Then
                            txtEmpProj.Text = ""
                        End If

                        txtEmpProj.ReadOnly = True
                        txtEmpProj2.ReadOnly = False
                    Else
                        txtEmpProj.Text = gf_ValidateLastUserInfo(vField(1), cmbViewBy.SelectedIndex, False)
                        txtEmpProj2.ReadOnly = True
                        txtEmpProj.ReadOnly = False
                    End If
                Else
                    txtEmpProj.Text = gf_ValidateLastUserInfo(vField(1), cmbViewBy.SelectedIndex, False)
                End If
            End If

            ' For view index 1, a project whose status is empty or unknown (the & "" turns Nothing
            ' into "") or whose status is "MAIN" is not restored.
            If cmbViewBy.SelectedIndex = 1 And vField(1) <> "" Then
                vProjStat = gf_ExecuteQueryScalar("SELECT ProjectStatus FROM Project WHERE ProjectID = '" & Replace(vField(1), "'", "''") & "';", Session("cnGlobal")) & ""
                If vProjStat = "" Or vProjStat.ToUpper() = "MAIN" Then
                    txtEmpProj.Text = ""
                End If
            End If
            Try
                cmbPeriod.SelectedIndex = vField(2)
            Catch
            End Try
            periodIncludingDate.Text = vField(3)

            ' An empty or invalid saved date falls back to the user's locale date for today.
            If IsDate(periodIncludingDate.Text.Trim) = False Then
                periodIncludingDate.Text = Session("UserLocaleTodayDate")
            End If

            Try
                ddRows.SelectedIndex = vField(4)
            Catch
            End Try

            Try
                chkFilters.Checked = vField(5)
            Catch ex As Exception
            End Try

            Try
                chkMatchByName.Checked = vField(6)
            Catch Ex As Exception
                chkMatchByName.Checked = False    'The new setting may affect new users
            End Try

            Try
                chkShowTotals.Checked = vField(7)
            Catch Ex As Exception
                chkShowTotals.Checked = False    'The new setting may affect new users
            End Try

            Try
                chkShowControlUnits.Checked = vField(8)
            Catch Ex As Exception
                chkShowControlUnits.Checked = False ' The new setting may affect new users
            End Try

            Try
                chkCostIncludesPurchaseTax.Checked = vField(9)
            Catch Ex As Exception
                chkCostIncludesPurchaseTax.Checked = False ' The new setting may affect new users
            End Try

            ' Fields 10 to 12 are read only when the saved string is long enough to contain them.
            If vField.Length > 10 Then
                ddApplyFilters.SelectedIndex = vField(10)
            End If

            If vField.Length > 11 Then
                txtDateFromEL.Text = vField(11)
            End If

            If vField.Length > 12 Then
                txtDateToEL.Text = vField(12)
            End If
        Else
            Try
                periodIncludingDate.Text = Session("UserLocaleTodayDate")
            Catch Ex As Exception
            End Try
        End If

    End Sub

    Private Sub fp_Close()
        ' The invoice-details path closes the popup window and asks the opener to refresh. If the
        ' opener call throws, the script tries to close the window again. The flag is cleared so
        ' the next close takes the home path.
        If Not Session("CalledFromInvoiceDetails") Is Nothing AndAlso Session("CalledFromInvoiceDetails") = True Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EL1), "MyWin", _
                            "<script language=Javascript>window.close(); try{window.opener.RefreshOpener()}catch(e){window.close();};</script>")
            Session("CalledFromInvoiceDetails") = Nothing
        Else
            Call fp_NavigateToHome()
        End If

    End Sub

    ''' <summary>
    ''' Returns False only in views 0 and 2, when the project uses budget employees only and has a
    ''' BudgetID, the employee is not listed directly on the budget, and the employee is in no
    ''' employee group on the budget. Every other path returns True.
    ''' </summary>
    Private Function ff_CheckBudgetedEmpsOnly(ByVal pProjectID As String, ByVal pEmployeeID As String) As Boolean
        Dim vSqlStr As String = ""
        Dim dtrt As IDataReader
        Dim dRow As DataRow
        Dim vProjBudgetID As String = String.Empty
        Dim vUseEmpBudg As Short

        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then 'If view by employee of employee manager 
            vSqlStr = "SELECT BudgetID,Use_EmpfromBudgetOnly FROM Project WHERE ProjectID='" & Replace(pProjectID, "'", "''") & "'"
            ' A null BudgetID becomes "" through & "", which skips the budget checks below.
            dRow = gf_GetDataTable(Session("cnGlobal"), vSqlStr, 1, 10, 10, True).Rows(0)
            vProjBudgetID = dRow("BudgetID") & ""
            vUseEmpBudg = dRow("Use_EmpfromBudgetOnly") & ""
            dRow = Nothing
            If vUseEmpBudg = True And vProjBudgetID <> "" Then
                vSqlStr = "SELECT EmployeeID FROM BudgetExpense WHERE "
                vSqlStr = vSqlStr & "BudgetID = '" & Replace(vProjBudgetID, "'", "''") & "' AND "
                vSqlStr = vSqlStr & "EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "';"
                dtrt = Nothing
                ' The direct BudgetExpense lookup runs first. The group lookup runs only when no
                ' direct row is found. Any exception is logged and the method falls through to
                ' Return True. Finally closes the reader again on every path.
                Try
                    dtrt = gf_ExecuteReader(vSqlStr, Session("cnGlobal"))
                    If dtrt.Read Then
                        gp_CloseReader(dtrt)
                    Else
                        gp_CloseReader(dtrt)
                        ' This query looks for pEmployeeID in the employee groups on the
                        ' budget.
                        vSqlStr = "SELECT EmployeeGroupDetail.EmployeeID FROM BudgetExpense INNER JOIN EmployeeGroupDetail "
                        vSqlStr = vSqlStr & "ON BudgetExpense.EGID = EmployeeGroupDetail.EGID WHERE "
                        vSqlStr = vSqlStr & "((BudgetExpense.BudgetID = '" & Replace(vProjBudgetID, "'", "''") & "') AND (EmployeeGroupDetail.EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "'));"
                        dtrt = gf_ExecuteReader(vSqlStr, Session("cnGlobal"))
                        If dtrt.Read Then
                        Else
                            gp_CloseReader(dtrt)
                            Return False
                        End If
                        gp_CloseReader(dtrt)
                    End If
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                Finally
                    gp_CloseReader(dtrt)
                End Try
            End If
        End If
        Return True
    End Function

End Class
