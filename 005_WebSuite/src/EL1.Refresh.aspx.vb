Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class EL1
    Inherits BasePage

    ''' <summary>
    ''' Rebuilds the expense log for the employee or project in txtEmpProj. It puts the select,
    ''' where and full query text into Session, sets the grid's virtual count, loads one page into
    ''' dt and binds it. When totals are allowed, it also fills the total labels. PageNumber 0 means
    ''' the first page.
    ''' </summary>
    Private Sub fp_Refresh(Optional ByVal PageNumber As Integer = 0)
        Dim lint_NumRecs As Integer

        Dim lstr_ItemID As String 'Holds ClientID/EMPValue utilized for the selection of the EXPENSELOG table.
        Dim lstr_DateFilterSQL As String
        Dim lstr_SQL As String
        Dim lstr_SQLEmployee As String
        Dim lstr_SumWhere As String

        Dim lstr_FilterDateTo As String

        Dim lstr_NumRecs As String
        Dim lstr_DateFrom As String
        Dim lstr_InvoiceNo As String
        Dim lstr_SubmittedAdditionalWhere As String
        Dim lstr_output As String
        Dim lstr_output2 As String
        Dim lstr_where As String

        ' An empty or unparseable date box is reset to the session's locale date, so that the
        ' CDate calls further down get a date string.
        If periodIncludingDate.Text.Trim = "" OrElse IsDate(periodIncludingDate.Text.Trim) = False Then
            periodIncludingDate.Text = Session.Item("UserLocaleTodayDate")
            lstr_DateFrom = gf_ConvertDateToString(Today.Day, Today.Month, Today.Year)
        End If

        'Save the session settings for the select filter tab.
        fp_SaveDisplaySettings()
        'Clear the bufferstate and set it to default false.  This will override any changes inside the grid 
        txtBufferState.Value = "0"

        ' In New mode the method stops after saving the display settings and clearing the buffer
        ' state, so the grid keeps what it showed before.
        If Session("ViewMode") = "New" Then
            Exit Sub
        End If

        'If a referrer is being passed, the referrer was a link on an invoice.  Show only the particular selection
        If Request.QueryString("ShowExpenseEntryDetails") Is Nothing OrElse Request.QueryString("ShowExpenseEntryDetails") = "" Then
            'Otherwise, do not show record as the page is first entered.
            If Page.Request.UrlReferrer Is Nothing OrElse Page.Request.UrlReferrer.ToString.Contains("InvoiceDetails.aspx") = False Then
                ' Reached only without an invoice query string and without an InvoiceDetails
                ' referrer. With no employee or project chosen, the grid and totals are hidden and
                ' the message shown, and no query runs.
                If txtEmpProj.Text = String.Empty Then
                    gridEL.Visible = False
                    gridEL.Style.Add("display", "none")
                    gridEL.Style.Add("top", "640px")
                    txtMsg.Style.Add("display", "block")
                    pnlTotal.Style.Item("visibility") = "hidden"
                    pnlTotal.Style.Item("display") = "none"
                    chkShowTotals.Checked = False

                    Exit Sub
                End If
            End If
        End If

        ' Both branches leave CurrentPageIndex equal to PageNumber, so 0 is the first page.
        If PageNumber = 0 Then
            gridEL.CurrentPageIndex = 0
        Else
            gridEL.CurrentPageIndex = PageNumber
        End If

        ' The same dropdown value is passed as the page size to gf_GetDataTable, so the grid pager
        ' and the loaded page agree.
        gridEL.PageSize = CInt(ddRows.SelectedValue)

        ' Session ItemID holds the current selection; the invoice path overwrites it with the
        ' project from the query string.
        lstr_ItemID = txtEmpProj.Text
        Session.Item("ItemID") = lstr_ItemID

        ' The date is split into day, month and year before conversion, and GetDateFilter turns it
        ' into the date condition that ends the normal where clause.
        lstr_DateFilterSQL = gf_ConvertDateToString(CDate(periodIncludingDate.Text).Day, CDate(periodIncludingDate.Text).Month, CDate(periodIncludingDate.Text).Year)
        lstr_FilterDateTo = GetDateFilter(lstr_ItemID, lstr_DateFilterSQL, False, "", "")

        ' View-by indexes 0 and 2 filter on the employee and show column 4; every other index
        ' filters on the project and shows column 5.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            Session.Item("EL_Where") = " WHERE ExpenseLog.EmployeeID = '" & Replace(lstr_ItemID, "'", "''") & "' AND " & lstr_FilterDateTo & " "
            Session.Item("ViewBy") = Session.Item("gs_Employee_CusLabels_0")
            gridEL.Columns(4).Visible = True
            gridEL.Columns(5).Visible = False
            'Create a list of the record ids for the next/previous buttons.
            Call fp_GetCurrentIDs()

        Else
            Session.Item("ViewBy") = Session.Item("gs_Project_CusLabels_0")
            ' An invoice link passes the project in ShowExpenseEntryDetails, plus DateFrom, DateTo
            ' and InvoiceNo, and these replace the date filter built above.
            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                lstr_output = ""
                lstr_output2 = ""
                lstr_InvoiceNo = ""
                lstr_SQLEmployee = ""

                lstr_SQLEmployee = Server.UrlDecode(Request.QueryString("ShowExpenseEntryDetails"))
                Session.Item("ItemID") = lstr_SQLEmployee
                lstr_output = mdlGProc.MakeUSDATE(CDate(Request.QueryString("DateFrom")), False)
                lstr_output2 = mdlGProc.MakeUSDATE(CDate(Request.QueryString("DateTo")), False)
                lstr_InvoiceNo = Request.QueryString("InvoiceNo")
                txtEmpProj.Text = lstr_SQLEmployee
                gridEL.Columns(4).Visible = False
                gridEL.Columns(5).Visible = True
                ' Forcing Show All sets the value that gf_ApplyApprovalFiltersEL reads from this
                ' dropdown later in the same call.
                ddApplyFilters.SelectedValue = "Show All"
                Call fp_GetCurrentIDs()

                ' Only this path replaces EL_Select here; elsewhere it keeps its session value
                ' unless the submitted or Clear branches below reset it.
                Session.Item("EL_Select") = ff_GetSelectQueryPart("EXPENSEDETAILS")
                Session.Item("EL_Where") = " WHERE ExpenseLog.ProjectID = '" + Replace(lstr_SQLEmployee, "'", "''") + "'"
                ' The SQL provider takes quoted date literals, and any other provider gets the
                ' dates between # signs.
                Select Case Session.Item("gs_DataProvider").ToUpper
                    Case "SQL"
                        Session.Item("EL_Where") += " AND ExpenseLog.ELDate BETWEEN '" + lstr_output + "' AND "
                        Session.Item("EL_Where") += "'" + lstr_output2 + "'"
                    Case Else
                        Session.Item("EL_Where") += " AND ExpenseLog.ELDate BETWEEN #" + lstr_output + "# AND "
                        Session.Item("EL_Where") += "#" + lstr_output2 + "#"
                End Select

                ' The invoice number condition names TransactionTable, so every count and sum
                ' query on this path inner-joins TransactionTable as well.
                Session.Item("EL_Where") += " AND TransactionTable.TransactionInvNum='" + Replace(lstr_InvoiceNo, "'", "''") + "'"
            Else
                Session.Item("EL_Where") = " WHERE ExpenseLog.ProjectID = '" & Replace(lstr_ItemID, "'", "''") & "' AND " & lstr_FilterDateTo & " "
                gridEL.Columns(4).Visible = False
                gridEL.Columns(5).Visible = True
                'Create a list of the record ids for the next/previous buttons.
                Call fp_GetCurrentIDs()
            End If
        End If

        ' This flag decides below whether the record count comes from running the full query
        ' instead of the COUNT query.
        ViewState("CalculateVirtualCountSubmitWorkflow") = False
        ' The submitted filter is one-shot: its session values are read here and cleared at the
        ' end of this branch, so the next refresh takes the normal filter path.
        If Session.Item("ShowSubmitted") = True Then
            'This section will handle the display of records based on the submitted filter.
            Session.Item("EL_Select") = ff_GetSelectQueryPart("SUBMIT")
            lstr_SubmittedAdditionalWhere = ff_GetELSubmittalWorkflow()
            Session.Item("EL_Select") += lstr_SubmittedAdditionalWhere

            ' The ApprovedBy fragment is appended unless the user is SUPERVISOR or the filter is
            ' Rejected.
            If Session.Item("gs_UserID").ToString.ToUpper <> "SUPERVISOR" And Session.Item("SelectSubmittedFilter") <> "Rejected" Then
                Session.Item("EL_Where") += Session.Item("ApprovedBy")
            End If

            If Session.Item("ShowOnlyEmployee") <> "" Then
                Session.Item("EL_Where") += " AND (ExpenseLog.EmployeeID = '" & Session.Item("ShowOnlyEmployee") & "') "
            End If

            If Session.Item("SelectSubmittedFilter") = "Rejected" Then
                Session.Item("EL_Where") &= gf_ApplyApprovalFiltersEL(ddApplyFilters) + " "
            End If

            'Include the virtual records on the count.
            ViewState("CalculateVirtualCountSubmitWorkflow") = True

            ' Setting "True" here means the Clear branch below does not run on this call.
            hdnFromHome.Value = "True"
            Session.Item("ShowSubmitted") = False
            Session.Item("ApprovedBy") = ""
            Session.Item("ShowOnlyEmployee") = ""
            Session.Item("SelectSubmittedFilter") = Nothing
        Else
            Session.Item("EL_Where") &= gf_ApplyApprovalFiltersEL(ddApplyFilters) + " "
            fp_BuildEmpMgrFilterString()
        End If

        ' "Clear" restores the default column list and is then set to "false", so the reset
        ' happens once.
        If hdnFromHome.Value = "Clear" Then
            Session.Item("EL_Select") = "SELECT ELID, ELDate, ExpenseLog.ProjectID, ExpenseLog.EmployeeID, ExpID, ELUnits, ELCostForeign, "
            Session.Item("EL_Select") += "ELDescription, ELChgAmt, ELBillable, ELPosted, ELBilled, ExpenseLog.TransactionID, "
            Session.Item("EL_Select") += "ELMemoFlag, VendorBillID, CreatedOn,TransactionTable.TransactionInvNum AS TransactionInvNum, Classification, ExpenseLog.CurrencyID AS CurrencyID, "
            ' ForeignAmount removes purchase tax from units times foreign cost, then adds markup
            ' and the three taxes. For example, 2 units at 55 with a purchase tax of 10 gives
            ' 110/1.1 = 100. A markup of 20 raises that to 120, and taxes totalling 5 raise it to
            ' 126.
            Session.Item("EL_Select") += "((ELunits*ELCostForeign)/(1+PurchaseTaxRate/100)) * (1 + (ELMarkup/100)) * (1 + ((ELTax1 + ELTax2 + ELTax3)/100)) AS ForeignAmount, "
            ' CostAmt is rounded per row to the session's DecimalPlacesForAmounts.
            Session.Item("EL_Select") += "ROUND(CAST(ELCostForeign*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ")  AS CostAmt,"
            Session.Item("EL_Select") += " CurrencyMultiplier.CurrencySymbol,ExpenseLog.HasLinkedFiles FROM (((ExpenseLog "
            Session.Item("EL_Select") += " INNER JOIN Project ON ExpenseLog.ProjectID=Project.ProjectID) LEFT JOIN TransactionTable ON TransactionTable.TransactionID = ExpenseLog.TransactionID) LEFT JOIN CurrencyMultiplier ON ExpenseLog.CurrencyID = CurrencyMultiplier.CurrencyID) "
            hdnFromHome.Value = "false"
        End If

        ' With project manager security on, rows are limited to the user's own entries or projects
        ' the user manages. When it is off, gs_ProjManagerFilter keeps whatever the session
        ' already holds.
        If obj_GetDataTable.ProjectManagerSecurity = True Then
            Session.Item("gs_ProjManagerFilter") = " AND (Expenselog.EmployeeID='" & Session.Item("gs_UserID") & "' OR Project.EmployeeID='" & Session.Item("gs_UserID") & "')"
        End If

        ' Order matters: select, where, employee filter, project manager filter, then order by.
        ' The count and sum queries below reuse the same middle three parts so their totals match
        ' the grid.
        Session.Item("EL_sSQL") = Session.Item("EL_Select") & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & Session.Item("EL_OrderByEL") & ";"

        lstr_NumRecs = ""
        lstr_where = ""

        If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
            lstr_NumRecs = "SELECT COUNT(ExpenseLog.ExpID) FROM (ExpenseLog INNER JOIN Project ON  ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
        Else
            ' The plain count joins only Project, which is enough because the where clause here
            ' names no TransactionTable column.
            lstr_NumRecs = "SELECT COUNT(ExpID) FROM ExpenseLog INNER JOIN Project ON  ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
        End If

        'Include the virtual records on the count.
        If ViewState("CalculateVirtualCountSubmitWorkflow") = True Then
            ' The submitted workflow appends an extra part to EL_Select that the COUNT query
            ' lacks, so the full query is run and its rows are counted. A null or empty table
            ' leaves the count at 0.
            Dim ldt_Temp As DataTable = gf_GetDataTable2(Session.Item("cnGlobal"), Session.Item("EL_sSQL"), True)
            If ldt_Temp IsNot Nothing AndAlso ldt_Temp.Rows.Count > 0 Then
                lint_NumRecs = ldt_Temp.Rows.Count
            End If
            ViewState("CalculateVirtualCountSubmitWorkflow") = False
        Else

            ' The scalar is requested as Double and narrowed into the Integer count.
            lint_NumRecs = gf_ExecuteQueryScalar(lstr_NumRecs, Session.Item("cnGlobal"), "Double")

        End If
        ' The virtual count is never set below 1; an empty result is handled by the hide branch
        ' below.
        If lint_NumRecs = 0 Then
            lint_NumRecs = 1
        End If
        gridEL.VirtualItemCount = lint_NumRecs
        ' dt is shared with fp_CalculateCostAmtTotal and BindGrid, which both read this page of
        ' rows.
        dt = gf_GetDataTable(Session.Item("cnGlobal"), Session.Item("EL_sSQL"), CShort(PageNumber), CShort(ddRows.SelectedValue), Session.Item("MaximumRecords"), False)

        Call fp_CalculateCostAmtTotal(dt)

        Call BindGrid(gridEL, dt)

        fp_Bind_VendorBillImage()

        ' Only an empty table hides the grid; a Nothing dt falls into the show branch.
        If dt IsNot Nothing AndAlso dt.Rows.Count <= 0 Then
            txtMsg.Style.Add("display", "block")
            gridEL.Visible = False
            gridEL.Style.Add("display", "none")
            gridEL.Style.Add("top", "640px")
            pnlTotal.Style.Item("visibility") = "hidden"
            pnlTotal.Style.Item("display") = "none"
            chkShowTotals.Checked = False
        Else
            txtMsg.Style.Add("display", "none")
            gridEL.Visible = True
            gridEL.Style.Add("display", "block")
            gridEL.Style.Add("top", "80px")
            'Is user allowed to see totals in system settings and has it been checked in the expense log.
            If chkShowTotals.Enabled = True And chkShowTotals.Checked = True Then
                pnlTotal.Style.Item("visibility") = "visible"
                pnlTotal.Style.Item("display") = "block"
            End If
        End If

        ' From here on, any runtime error moves on to the next statement. A failing total query
        ' therefore leaves its label as it was instead of stopping the refresh.
        On Error Resume Next
        Call fp_SetSecurity()

        lstr_SumWhere = ""
        lstr_SQL = ""
        ' The totals queries run only when the system setting allows totals; otherwise every total
        ' label and the panel are hidden.
        If Session.Item("DoNotShowTotalsSys") = False Then 'Check system setting for seeing totals.
            If chkShowTotals.Checked = True Then
                pnlTotal.Style.Item("visibility") = "visible"
                pnlTotal.Style.Item("display") = "block"
            End If

            Dim strtotAmt As String = ""
            Dim strbillbAmt As String = ""
            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                ' The FROM and WHERE parts mirror the count query for the same path, and the
                ' billable condition plus the semicolon are appended afterward.
                lstr_SumWhere = ("SELECT SUM(ELChgAmt)  as Amount FROM (ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " ")
            Else
                lstr_SumWhere = "SELECT SUM(ELChgAmt)  as Amount FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " "
            End If
            ' Billable rows carry -1 and non-billable rows 0; a row holding any other value falls
            ' in neither sum.
            lstr_SQL = "AND (ELBillable = -1);"

            strbillbAmt = gf_ExecuteQueryScalar(lstr_SumWhere & lstr_SQL, Session.Item("cnGlobal"))
            ' SUM over no rows yields an empty scalar, which is shown as zero in the current
            ' culture's currency format.
            If strbillbAmt = "0" Or strbillbAmt = "" Then
                lblTotalBillableAmt.Text = FormatCurrency("0", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            Else
                lblTotalBillableAmt.Text = FormatCurrency(strbillbAmt, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            End If

            lstr_SQL = "AND (ELBillable = 0);"
            strbillbAmt = gf_ExecuteQueryScalar(lstr_SumWhere & lstr_SQL, Session.Item("cnGlobal"))
            If strbillbAmt = "0" Or strbillbAmt = "" Then
                lblTotalNonBillableAmt.Text = FormatCurrency("0", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            Else
                lblTotalNonBillableAmt.Text = FormatCurrency(strbillbAmt, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            End If

            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                ' Each row is rounded before summing. For example, with 2 places, two rows of
                ' 0.333 give 0.33 + 0.33 = 0.66 instead of 0.67.
                lstr_SumWhere = "SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ")) AS Amount FROM (ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
            Else
                lstr_SumWhere = "SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ")) AS Amount FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
            End If
            strtotAmt = gf_ExecuteQueryScalar(lstr_SumWhere, Session.Item("cnGlobal"))
            If strtotAmt = "0" Or strtotAmt = "" Then
                lblTotalCostAmt.Text = FormatCurrency("0", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            Else
                lblTotalCostAmt.Text = FormatCurrency(strtotAmt, System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalDigits, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            End If

            Dim strtotlHrs As String = ""
            Dim strBillbHrs As String = ""

            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM (ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
            Else
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & ";"
            End If
            strtotlHrs = gf_ExecuteQueryScalar(lstr_SumWhere, Session.Item("cnGlobal"))
            ' A blank sum becomes "0", so FormatNumber and the divide check below always get a
            ' number.
            If strtotlHrs = "" Then strtotlHrs = "0"
            lblTotalUnits.Visible = True
            lblTotalUnits.Text = FormatNumber(strtotlHrs, Session.Item("DecimalPlacesForUnits"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM (ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " "
            Else
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " "
            End If
            ' This reuses the unit sum text, adding the billable condition to get billable units.
            lstr_SQL = "AND (ELBillable = -1);"
            strBillbHrs = gf_ExecuteQueryScalar(lstr_SumWhere & lstr_SQL, Session.Item("cnGlobal"))
            If strBillbHrs = "" Then strBillbHrs = "0"

            lblTotalUnits.Visible = True
            lblTotalBillablePerc.Visible = True
            lblBillableUnits.Visible = True
            lblNonBillableUnits.Visible = True

            ' A zero total skips the division. Otherwise, for example, 6 billable of 8 total units
            ' gives 75, formatted with the amount decimal places and a percent sign.
            If strtotlHrs = "0" Or strtotlHrs = "" Then
                lblTotalBillablePerc.Text = CStr(0)
                lblBillableUnits.Text = CStr(0)
            Else
                lblTotalBillablePerc.Text = FormatNumber(100 * CDbl(strBillbHrs) / CDbl(strtotlHrs), HttpContext.Current.Session.Item("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "%"
                ' Billable units are shown as the raw scalar text, not run through FormatNumber.
                lblBillableUnits.Text = strBillbHrs
            End If

            If Request.QueryString("ShowExpenseEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM (ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID) INNER JOIN TransactionTable ON ExpenseLog.TransactionID=TransactionTable.TransactionID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " "
            Else
                lstr_SumWhere = "SELECT SUM(ELUnits) FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " & Session.Item("EL_Where") & Session.Item("gs_EmpFilter") & Session.Item("gs_ProjManagerFilter") & " "
            End If
            lstr_SQL = "AND (ELBillable = 0);"

            ' The non-billable units use the same base text with ELBillable = 0.
            strBillbHrs = gf_ExecuteQueryScalar(lstr_SumWhere & lstr_SQL, Session.Item("cnGlobal"))
            If strBillbHrs = "0" Or strBillbHrs = "" Then
                lblNonBillableUnits.Text = CStr(0)
            Else
                lblNonBillableUnits.Text = strBillbHrs
            End If
        Else
            ' With totals disabled, the checkbox is also cleared, so a later refresh does not show
            ' the panel.
            lblTotalUnits.Visible = False
            lblTotalBillablePerc.Visible = False
            lblBillableUnits.Visible = False
            lblNonBillableUnits.Visible = False
            lblTotalCostAmt.Visible = False
            pnlTotal.Style.Item("visibility") = "hidden"
            pnlTotal.Style.Item("display") = "none"
            chkShowTotals.Checked = False
        End If

        ' The edit panel is hidden on every refresh that gets this far; the early exits skip it.
        fp_HideEditPanel(True)
    End Sub

End Class
