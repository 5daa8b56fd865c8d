' Loads a budget's expense lines into a paged DataGrid, computes each line's amount and the
' budget's expense total, and handles the grid's command, binding and paging events.
' fp_FillExpenseGrid builds a query for the budget chosen in ddBudgetId, with SQL Server syntax or
' IIf/FORMAT syntax depending on the session's data provider. When the query string has
' ProjectToBudget=true and pType=NonMain, the query also joins actual totals from the expense log.
' After binding the rows, it calls fp_calctotalExpAmt for the footer total and
' fp_FillAmtGridColumn to fill each row's amount textbox through fp_SetTemplateCellValue. Session
' and ViewState keep the loaded table, the saved sort and the chosen row action between requests.
Imports System.Web
Imports System.Web.mail
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports BQTimeLock2017Netx64
Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Public Class Budget
    Inherits BasePage

    ''' <summary>
    ''' Holds the most recently built query text; fp_FillExpenseGrid rebuilds it from scratch on
    ''' each call.
    ''' </summary>
    Dim fs_SQL As String
    ''' <summary>
    ''' Holds the current page of expense rows, which is also copied to Session("ExpenseTb").
    ''' </summary>
    Dim f_Dt As DataTable
    Dim f_Reader As IDataReader

    ''' <summary>
    ''' Set by fp_calctotalExpAmt to the database total for the whole selected budget, not just the
    ''' visible page.
    ''' </summary>
    Dim totalExp As Double
    ''' <summary>
    ''' Running sums of the amounts computed in fp_FillAmtGridColumn, so they only cover rows on the
    ''' current grid page; each is reset to zero when its case starts.
    ''' </summary>
    Dim maintotalLab As Double
    Dim maintotalExp As Double

    Protected WithEvents ddBudgetId As Global.System.Web.UI.WebControls.DropDownList


    ''' <summary>
    ''' Handles gridtype "Services" or "Expenses"; any other value does nothing. Rows come from the
    ''' passed table if there is one, otherwise from the session table. Each grid row is matched to
    ''' a table row by the key in its first cell, and a grid row with no match keeps its old textbox
    ''' value and adds nothing to the total.
    ''' </summary>
    Private Sub fp_FillAmtGridColumn(ByVal gridtype As String, Optional ByRef budgetTableMainProject As DataTable = Nothing)
        Try
            Dim taxrate As Double
            Dim tax2rate As Double
            Dim tax3rate As Double
            Dim marginAmt As Double
            Dim amt As Double
            Dim i As Integer
            Dim rows() As DataRow
            Dim temptable As New DataTable

            ' Reset once. The Services branch reassigns all three rates for every matched row, so
            ' no rate carries over from a previous row.
            taxrate = 0 : tax2rate = 0 : tax3rate = 0
            Select Case gridtype
                Case "Services"

                    If budgetTableMainProject IsNot Nothing Then
                        temptable = budgetTableMainProject
                    Else
                        temptable = Session("ServiceTb")
                    End If

                    maintotalLab = 0
                    For i = 0 To gridService.Items.Count - 1
                        ' The key text is quoted as a string in the filter; if several rows match,
                        ' only the first is used.
                        rows = temptable.Select("BAID='" + gridService.Items(i).Cells(0).Text + "'")

                        If rows.Length > 0 Then
                            ' A null tax rate counts as zero here; the Expenses branch reads its
                            ' rates without this null check.
                            taxrate = IIf(IsDBNull(rows(0)("BATax1_Rate")), 0, rows(0)("BATax1_Rate"))
                            tax2rate = IIf(IsDBNull(rows(0)("BATax2_Rate")), 0, rows(0)("BATax2_Rate"))
                            tax3rate = IIf(IsDBNull(rows(0)("BATax3_Rate")), 0, rows(0)("BATax3_Rate"))

                            marginAmt = 0
                            marginAmt = rows(0)("BARate") * rows(0)("BAHours")
                            ' Each tax is taken on the untaxed base, not compounded. Example: rate
                            ' 50 and 4 hours give 200; taxes of 10 and 5 percent add 20 and 10,
                            ' giving 230.
                            marginAmt = marginAmt + (marginAmt * (taxrate / 100)) + (marginAmt * (tax2rate / 100)) + (marginAmt * (tax3rate / 100))
                            maintotalLab = maintotalLab + marginAmt

                            fp_SetTemplateCellValue("gridService", i, "txtAmt", marginAmt)
                        End If

                    Next
                Case "Expenses"
                    If budgetTableMainProject IsNot Nothing Then
                        temptable = budgetTableMainProject
                    Else
                        temptable = Session("ExpenseTb")
                    End If
                    maintotalExp = 0
                    For i = 0 To GridExpense.Items.Count - 1
                        rows = temptable.Select("BEID='" + GridExpense.Items(i).Cells(0).Text + "'")

                        If rows.Length > 0 Then

                            amt = 0
                            ' The base amount is units times unit amount, before markup and taxes.
                            amt = rows(0)("BEUnits") * rows(0)("BEAmt")

                            ' Markup is applied before the taxes, so the taxes apply to the
                            ' marked-up amount.
                            If rows(0)("BEMarkup") <> 0 Then
                                amt += (amt * (rows(0)("BEMarkup") / 100))
                            End If

                            ' Example: 3 units at 20 is 60; a 10 percent markup makes 66; a 5
                            ' percent tax1 with zero for the others gives 69.3. The three taxes
                            ' are each taken on the same marked-up amount and then added.
                            amt = amt + (amt * (rows(0)("BETax1_Rate") / 100)) + ((amt * (rows(0)("BETax2_Rate") / 100)) + (amt * (rows(0)("BETax3_Rate") / 100)))

                            'totaling taxes and markups for expense
                            maintotalExp = maintotalExp + amt
                            fp_SetTemplateCellValue("GridExpense", i, "txtAmountExp", amt)
                        End If
                    Next
            End Select


        Catch ex As Exception
            ' Errors are logged and the method stops; totals and textboxes already written keep
            ' their values.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the generated name of a textbox inside a DataGrid row. Row index i maps to "ctl" plus
    ''' i+3, padded to two digits. Example: row 0 gives ctl03, row 6 gives ctl09 and row 7 gives
    ''' ctl10. The code assumes data rows start at ctl03.
    ''' </summary>
    Private Sub fp_SetTemplateCellValue(ByVal gridname As String, ByVal rowID As Integer, ByVal controlName As String, ByVal value As Double)
        Dim objTotal As TextBox

        If rowID < 7 Then
            objTotal = CType(FindControl(gridname + "$ctl0" + CStr(rowID + 3) + "$" + controlName), TextBox)
        Else
            objTotal = CType(FindControl(gridname + "$ctl" + CStr(rowID + 3) + "$" + controlName), TextBox)
        End If
        ' If no control has the built name, nothing is written and no error is raised.
        If objTotal IsNot Nothing Then
            ' The value is shown as currency with the session's DecimalPlacesForAmounts.
            objTotal.Text = FormatCurrency(value, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
        End If

    End Sub
    ''' <summary>
    ''' A main project (pType=Main) loads nothing here; the paging handler loads main projects
    ''' through fp_GetBudgetDetailsForMain instead.
    ''' </summary>
    Private Sub fp_FillExpenseGrid()
        If Not Request.QueryString("pType") Is Nothing Then
            If Request.QueryString("pType") = "Main" Then
                Exit Sub
            End If
        End If

        Dim total As Integer
        Dim fs_ValExist As String = HttpContext.Current.Session("NumberFormat")
        ' The session value is turned into a FORMAT pattern for the non-SQL provider. It must be
        ' present, because it is used before the Try block.
        fs_ValExist = fs_ValExist.Replace(",", ".")
        Try
            Dim projectID As String
            ' The row count for the whole budget sets VirtualItemCount, so the pager can offer
            ' every page even though only one page of rows is fetched.
            total = gf_ExecuteQueryScalar("Select COUNT(*) FROM BudgetExpense where BudgetID ='" + ddBudgetId.SelectedValue.ToString.Replace("'", "''") + "';", HttpContext.Current.Session("cnGlobal"), "Number")

            GridExpense.VirtualItemCount = total
            Dim varFrom As String
            'If SQL
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                fs_SQL = "SELECT CASE WHEN(BudgetExpense.EmployeeID <> '') THEN BudgetExpense.EmployeeID ELSE BudgetExpense.EGID END AS Employee, "
                fs_SQL = fs_SQL & "CASE WHEN(BudgetExpense.ExpID <> '') THEN BudgetExpense.ExpID ELSE BudgetExpense.XGID END AS Expense, "
            Else
                fs_SQL = "SELECT IIf(BudgetExpense.EmployeeID <> '', BudgetExpense.EmployeeID, BudgetExpense.EGID) AS Employee,"
                fs_SQL = fs_SQL & "IIf(BudgetExpense.ExpID <> '', BudgetExpense.ExpID, BudgetExpense.XGID) AS Expense, "
            End If

            fs_SQL = fs_SQL & "BudgetExpense.EmployeeID, BudgetExpense.EGID, BudgetExpense.ExpID, BudgetExpense.XGID, BudgetExpense.BEDescription, "
            fs_SQL = fs_SQL & "BudgetExpense.BEUnits, BudgetExpense.BEAmt, BudgetExpense.BEMarkup, BudgetExpense.BETax1_Rate, BudgetExpense.BETax2_Rate, "
            fs_SQL = fs_SQL & "BudgetExpense.BETax3_Rate, BudgetExpense.BudgetID, BudgetExpense.BEID, BudgetExpense.LastUpdated, BudgetExpense.QBLinkID, "
            fs_SQL = fs_SQL & "BudgetExpense.PercentComplete, BudgetExpense.BEMemo, "
            fs_SQL = fs_SQL & "BudgetExpense.Other1, BudgetExpense.Other2, BudgetExpense.Other3 "

            varFrom = ""
            projectID = ""
            If Not Request.QueryString("budProjectID") Is Nothing Then
                If Request.QueryString("budProjectID").ToString <> "" Then
                    projectID = Request.QueryString("budProjectID").ToString.Replace("'", "''")
                End If
            End If

            If Not Request.QueryString("ProjectToBudget") Is Nothing Then
                If Request.QueryString("ProjectToBudget") = "true" Then
                    If Not Request.QueryString("pType") Is Nothing Then
                        If Request.QueryString("pType") = "NonMain" Then

                            ' Adds actual cost, charge and units from the expense log. The LEFT
                            ' JOIN keeps budget lines that have no log entries; for those lines
                            ' the actual columns are null.
                            fs_SQL = fs_SQL + ",BActual.ELChargeAmount,BActual.ELCostAmount,BActual.ActualUnits, '" + projectID + "' AS ProjectID "

                            varFrom = " FROM BudgetExpense  "
                            fs_SQL = fs_SQL & varFrom

                            fs_SQL = fs_SQL & "LEFT JOIN ("
                            ' The outer level BDF sums the per-employee and per-expense totals
                            ' into one row per BEID.
                            fs_SQL = fs_SQL & "Select  BEID,SUM(BDF.CostAmount) AS ELCostAmount,SUM(BDF.ChargeAmount) AS ELChargeAmount, SUM(BDF.ActualUnits) AS ActualUnits  "
                            fs_SQL = fs_SQL & "FROM ("

                            If Session("gs_DataProvider") = "SQL" Then
                                ' On SQL Server each cost is rounded to the session's decimal
                                ' places before summing; the other provider formats it with the
                                ' number-format pattern instead.
                                fs_SQL = fs_SQL + ("SELECT BD.EmployeeID,BD.ExpID,BD.EGID,XGID,BEID,SUM(ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS CostAmount,")
                            Else
                                fs_SQL = fs_SQL & "SELECT BD.EmployeeID,BD.ExpID,BD.EGID,XGID,BEID,SUM(FORMAT(ELCost*ELUnits,'" & fs_ValExist & "')) AS CostAmount,"
                            End If

                            fs_SQL = fs_SQL & "SUM(ELChgAmt) AS ChargeAmount,SUM(ELUnits) AS ActualUnits  FROM ExpenseLog EL INNER JOIN "
                            ' Derived table BD expands each budget line of the selected budget. A
                            ' line with a direct employee or expense ID uses that ID; otherwise
                            ' the IDs come from the group detail tables, so a group line yields
                            ' one row per group member.
                            fs_SQL = fs_SQL & "(Select "
                            If Session("gs_DataProvider").ToUpper = "SQL" Then
                                fs_SQL = fs_SQL & " CASE WHEN BA.EmployeeID='' OR BA.EmployeeID IS null THEN EGD.EmployeeID  " & "ELSE BA.EmployeeID END AS EmployeeID,"
                                fs_SQL = fs_SQL & "CASE WHEN BA.ExpID='' OR BA.ExpID IS NUll THEN XGD.ExpID ELSE BA.ExpID END AS ExpID,"
                            Else
                                fs_SQL = fs_SQL & " IIF ( BA.EmployeeID='' OR ISNULL(BA.EmployeeID ) , EGD.EmployeeID  , BA.EmployeeID ) AS EmployeeID,"
                                fs_SQL = fs_SQL & "IIF ( BA.ExpID='' OR ISNULL(BA.ExpID) , XGD.ExpID , BA.ExpID ) AS ExpID,"
                            End If

                            fs_SQL = fs_SQL & "EGD.EGID,XGD.XGID, BA.BEID "
                            fs_SQL = fs_SQL & "FROM ((BudgetExpense BA  LEFT JOIN   EmployeeGroupDetail EGD ON BA.EGID=EGD.EGID ) "
                            fs_SQL = fs_SQL & "LEFT JOIN ExpenseGroupDetail XGD ON  XGD.XGID =BA.XGID) "

                            fs_SQL = fs_SQL + "WHERE BudgetID='" + ddBudgetId.SelectedValue.Replace("'", "''") + "') BD ON EL.EmployeeID=BD.EmployeeID  AND EL.ExpID=BD.ExpID "
                            fs_SQL = fs_SQL & " WHERE EL.ProjectID='" & Request.QueryString("budProjectID").ToString().Replace("'", "''") & "' "
                            fs_SQL = fs_SQL & "Group BY BD.EmployeeID,BD.ExpID,BD.EGID,XGID,BEID) BDF  Group BY BEID "

                            fs_SQL = fs_SQL & ") BActual ON BudgetExpense.BEID=BActual.BEID "

                        Else
                            ' Every other case adds constant zero actuals, so the column set stays
                            ' the same for binding and sorting.
                            fs_SQL = fs_SQL + ",0 AS ELChargeAmount,0 AS ELCostAmount, 0 AS ActualUnits, '" + projectID + "' AS ProjectID "
                            fs_SQL = fs_SQL & "FROM BudgetExpense  "
                        End If
                    Else
                        fs_SQL = fs_SQL + ",0 AS ELChargeAmount,0 AS ELCostAmount, 0 AS ActualUnits, '" + projectID + "' AS ProjectID "
                        fs_SQL = fs_SQL & "FROM BudgetExpense  "
                    End If
                Else
                    fs_SQL = fs_SQL + ",0 AS ELChargeAmount,0 AS ELCostAmount, 0 AS ActualUnits, '" + projectID + "' AS ProjectID "
                    fs_SQL = fs_SQL & "FROM BudgetExpense  "
                End If
            Else
                fs_SQL = fs_SQL + ",0 AS ELChargeAmount,0 AS ELCostAmount, 0 AS ActualUnits, '" + projectID + "' AS ProjectID "
                fs_SQL = fs_SQL & "FROM BudgetExpense  "
            End If

            ' Every query variant is limited to the budget selected in ddBudgetId.
            fs_SQL = fs_SQL & " WHERE BudgetExpense.BudgetID = '" + ddBudgetId.SelectedValue.Replace("'", "''") + "'"


            ' The session copy is saved before ORDER BY is added, so it holds the unsorted query.
            Session("ls_BudgExpSql") = fs_SQL
            ' A saved sort is appended only when it is non-empty and fp_ValidSortExpression
            ' accepts it for the current mode; otherwise the newest rows come first.
            If Session("fs_BudgExpOrderBy") <> "" AndAlso fp_ValidSortExpression(Session("fs_BudgExpOrderBy").ToString, False) Then
                fs_SQL = fs_SQL & Session("fs_BudgExpOrderBy")
            Else
                fs_SQL = fs_SQL & " ORDER BY LastUpdated DESC"
            End If


            ' Passes the current page index, a page size of 10 and the session's MaximumRecords,
            ' so only the visible page is loaded.
            f_Dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), fs_SQL, GridExpense.CurrentPageIndex, 10, Session("MaximumRecords"), False)
            ' fp_FillAmtGridColumn reads this session copy when it gets no table argument.
            Session("ExpenseTb") = f_Dt

            gp_BindGrid(GridExpense, f_Dt)

            ' These run after binding, so the row textboxes exist before their amounts are
            ' written.
            fp_calctotalExpAmt()

            fp_FillAmtGridColumn("Expenses")
        Catch oExcept As Exception
            gp_LogExceptionHandler(oExcept, False, "")
        Finally
            gp_CloseReader(f_Reader)
        End Try


    End Sub
    ''' <summary>
    ''' Computes the total in the database over all of the budget's expense lines, using the same
    ''' formula as the row amounts: (amount × units) × (1 + markup%) × (1 + sum of the three tax%).
    ''' Example: 20 × 3 = 60, with markup 10 gives 66, and with tax 5 gives 69.3.
    ''' </summary>
    Private Sub fp_calctotalExpAmt()
        Dim lbl_Total As Double
        Dim fs_ValExist As String = HttpContext.Current.Session("NumberFormat")
        Dim fs_ParamValExist As String
        fs_ValExist = fs_ValExist.Replace(",", ".")
        'filling the Amount values
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            fs_ParamValExist = "SELECT Sum(ROUND(CAST((((BudgetExpense.BEAmt*BudgetExpense.BEUnits)+"
            fs_ParamValExist = fs_ParamValExist & " (0.01*BudgetExpense.BEMarkup*BudgetExpense.BEAmt*"
            fs_ParamValExist = fs_ParamValExist & " BudgetExpense.BEUnits))*(1+(BudgetExpense.BETax1_Rate*0.01)+"
            fs_ParamValExist = fs_ParamValExist & " (BudgetExpense.BETax2_Rate*0.01)+(BudgetExpense.BETax3_Rate*0.01))) AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) "
        Else
            fs_ParamValExist = "SELECT Sum(FORMAT((((BudgetExpense.BEAmt*BudgetExpense.BEUnits)+"
            fs_ParamValExist = fs_ParamValExist & " (0.01*BudgetExpense.BEMarkup*BudgetExpense.BEAmt*"
            fs_ParamValExist = fs_ParamValExist & " BudgetExpense.BEUnits))*(1+(BudgetExpense.BETax1_Rate*0.01)+"
            fs_ParamValExist = fs_ParamValExist & " (BudgetExpense.BETax2_Rate*0.01)+(BudgetExpense.BETax3_Rate*0.01))),'" & fs_ValExist & "')) "
        End If
        fs_ParamValExist = fs_ParamValExist & " AS ExpenseTotal From BudgetExpense"
        fs_ParamValExist = fs_ParamValExist & " GROUP BY BudgetExpense.BudgetID"
        ' After GROUP BY, the HAVING clause keeps only the group for the selected budget, so at
        ' most one value comes back.
        fs_ParamValExist = fs_ParamValExist & " HAVING (((BudgetExpense.BudgetID)='" & gf_CleanString(If(ddBudgetId.SelectedValue IsNot Nothing, ddBudgetId.SelectedValue.ToString(), "")) & "'));"

        lbl_Total = gf_ExecuteQueryScalar(fs_ParamValExist, Session("cnGlobal"), "Double")
        ' The same value is kept in totalExp and shown in txtExpTotal.
        totalExp = lbl_Total
        txtExpTotal.Text = FormatCurrency(lbl_Total, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

    End Sub
    ''' <summary>
    ''' Checks for invalid sort expression while navigating pages for service and expense grid in non-main project with later rate  
    ''' </summary>
    ''' <param name="savedSortExpression">The saved SortExpression.</param>
    ''' <returns>true or false.</returns>
    Private Function fp_ValidSortExpression(ByVal savedSortExpression As String, ByVal IsServiceGrid As Boolean) As Boolean
        ' checking for the project, non-main with later rate 
        If Not Request.QueryString("ProjectToBudget") Is Nothing Then
            ' When ProjectToBudget is true, any saved sort is accepted without checking its
            ' columns.
            If Request.QueryString("ProjectToBudget") = "true" Then
                Return True
            End If
        End If

        If IsServiceGrid Then
            ' Outside that mode, a sort naming any actuals column or ProjectID is rejected, and
            ' the caller uses its default order. Contains matches substrings, so "CostAmount" also
            ' matches "ELCostAmount".
            If (savedSortExpression.Contains("CostAmount") Or savedSortExpression.Contains("ChargeAmount") Or savedSortExpression.Contains("ActualHours") Or savedSortExpression.Contains("ProjectID")) Then
                Return False
            End If
        Else
            If (savedSortExpression.Contains("ELCostAmount") Or savedSortExpression.Contains("ELChargeAmount") Or savedSortExpression.Contains("ActualUnits") Or savedSortExpression.Contains("ProjectID")) Then
                Return False
            End If
        End If

        Return True
    End Function
    Protected Sub GridExpense_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles GridExpense.DeleteCommand
        ' Passes Nothing for both arguments, so lnkDelete_Click must not rely on its sender or
        ' event data.
        lnkDelete_Click(Nothing, Nothing)
    End Sub

    Protected Sub GridExpense_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles GridExpense.ItemCommand
        ' CommandArgument is compared exactly. SelectRow and DeleteRow only record the action in
        ' ViewState. AddExpense resets the form, opens it for a new entry, hides the grid and
        ' disables Update.
        Dim ls_Cmd As String = e.CommandArgument.ToString
        If ls_Cmd = "SelectRow" Then
            ViewState("ActionExpense") = "Select"
        ElseIf ls_Cmd = "DeleteRow" Then
            ViewState("ActionExpense") = "Delete"
        ElseIf ls_Cmd = "AddExpense" Then
            fp_CancelBud()
            fp_EnableControls()
            fp_AddExpense()
            HideControls("Hide Grid", "New")
            lnkUpdate.Enabled = False

        End If
    End Sub


    Protected Sub GridExpense_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridExpense.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim lnk As LinkButton
            Dim fs_cell As String
            ' Empty DataGrid cells render as "&nbsp;". A row with no key gets its delete link
            ' disabled.
            fs_cell = e.Item.Cells(0).Text.Replace("&nbsp;", "").Trim

            ' A row with a key asks for confirmation in the browser before the delete posts back.
            If fs_cell <> "" Then
                lnk = CType(e.Item.FindControl("imgDeleteButtonExpense"), LinkButton)
                lnk.Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete?');")
            Else
                lnk = CType(e.Item.FindControl("imgDeleteButtonExpense"), LinkButton)
                lnk.Enabled = False
            End If

            ' The permission check runs last, so it disables delete even on rows that have a key.
            If Not Session("DeleteRow_Budget") Then
                lnk = CType(e.Item.FindControl("imgDeleteButtonExpense"), LinkButton)
                lnk.Enabled = False
                lnk.ToolTip = "Delete disabled due to security reason, please contact system administrator!!."
            End If

        End If


        If e.Item.ItemType = ListItemType.Footer Then
            ' For a main project in ProjectToBudget mode, the footer add link is hidden and the
            ' permission checks are skipped.
            If Not Request.QueryString("ProjectToBudget") Is Nothing Then
                If Request.QueryString("ProjectToBudget") = "true" Then
                    If Not Request.QueryString("pType") Is Nothing Then
                        If Request.QueryString("pType") = "Main" Then
                            Dim btnExpFoot As LinkButton
                            btnExpFoot = CType(e.Item.FindControl("lnkAddNewExp"), LinkButton)
                            btnExpFoot.Visible = False
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If Session("AllowUpdate_Budget") = True Then
                CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).Enabled = True
                CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).ToolTip = "Add new " & Session("EC_CustomLabel")
            Else
                CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).Enabled = False
                CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).ToolTip = "Add is disabled due to security reason"
            End If

            ' The add link in the edit panel is shown only when the footer add link is enabled.
            lnkAddNewExpPnlEdit.Visible = CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).Enabled
            ' The footer link is made visible only when btnService is enabled as well; otherwise
            ' its visibility is left as it was.
            If btnService.Enabled And CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).Enabled Then
                CType(e.Item.FindControl("lnkAddNewExp"), LinkButton).Visible = True
            End If


        End If
    End Sub
    Protected Sub GridExpense_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles GridExpense.PageIndexChanged
        Try
            ' The new page index is set before reloading, so the fetch returns the requested page.
            GridExpense.CurrentPageIndex = e.NewPageIndex
            If Not Request.QueryString("ProjectToBudget") Is Nothing Then
                If Request.QueryString("ProjectToBudget") = "true" Then
                    If Not Request.QueryString("budProjectID") Is Nothing Then
                        If Request.QueryString("budProjectID") <> "" Then
                            ' For a main project, the data is reloaded through
                            ' fp_GetBudgetDetailsForMain with the dropdowns disabled, and
                            ' fp_FillExpenseGrid is not called.
                            fp_GetBudgetDetailsForMain(Request.QueryString("budProjectID").ToString, "", "")
                            fp_disableDDsforMain(False)
                            Exit Sub
                        End If
                    End If
                End If
            End If
            ' Any exception from the reload is caught here and discarded without being logged.
            fp_FillExpenseGrid()
        Catch ex As Exception

        End Try
    End Sub


End Class
