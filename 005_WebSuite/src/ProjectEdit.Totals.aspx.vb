' Recomputes a project's money and hour totals for the date window in the From and To boxes. When
' the cumulative box is checked, the totals cover the project's child nodes as well. The main
' routine builds one IN-list of quoted project IDs. It then runs a long series of aggregate
' queries over TimeEntry, ExpenseLog, TransactionTable, Payment and TimeExpense, with SQL-provider
' or Jet-style syntax chosen from the session. Each figure is written to the project's row in
' f_dtProject, appended to a single UPDATE for the Project table, and formatted into the page's
' labels. fp_PopulateProjectDataTable must load the row before it is selected.
' fp_CopySessionVariables must run last, after the labels hold their final text.
Imports System.Data.OleDb
Imports System.Object
Imports System.Math
Imports System.Web
Imports Jayrock.Json
Imports BQTimeLock2017Netx64

Partial Public Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Computes every total in one pass, in this order: labor, expense cost and billing from the
    ''' detail tables; invoice, payment and retainer sums from TransactionTable and Payment; derived
    ''' totals; the split of extras from base amounts; then unbilled work. Each calc_ column
    ''' assignment on the DataRow is paired with a fragment appended to strSQLUpdate. That statement
    ''' is executed only once, near the end, so an exception anywhere in the outer Try means nothing
    ''' is saved. Labels set along the way still keep whatever they were given.
    ''' </summary>
    Private Sub fp_RefreshProjectTotals()
        Dim strProjectID As String
        Dim rsTemp As IDataReader
        Dim strSQL As String
        Dim strSQLUpdate As String
        Dim dblTotLaborCostExtra As Double
        Dim dblTotLaborCostWOExtra As Double
        Dim dblServiceAmtBilled As Double
        Dim dblTotExpCostWOExtra As Double
        Dim dblQueryResult As Double
        Dim dblNetAmtBilledToDt As Double
        Dim dblAmtBilledToDt As Double
        Dim dblAmtPaidToDt As Double
        Dim ServiceAmtBilledtoDate As Double
        Dim strExpenseAmtBilledtoDate As Double
        Dim decimal_places As Short
        Dim dblRetainerPaid As Double
        Dim dblRetainerUsed As Double
        Dim rowsProjects() As DataRow
        Dim TotalAHours As Double
        Dim TotalBHours As Double
        Dim dblTotalLaborCostAmt As Double
        Dim dblNetLaborBillAmt As Double
        Dim dblNetExtraLaborAmt As Double
        Dim dblTotalLaborBillAmt As Double
        Dim dblNetNonReimbExpCost As Double
        Dim dblNetReimbExpCost As Double
        Dim dblTotalExpCostAmt As Double
        Dim dblProjectCost As Double
        Dim dblTotalExpBillAmt As Double
        Dim dblTotalAmtBillable As Double
        Dim dblNetConsultantFees As Double
        Dim dblTotRetainerUsedWithLastBilling As Double
        Dim dblCliRetainerAvl As Double
        Dim dblCliRetainerUsed As Double
        Dim dblCliRetainerAmt As Double
        Dim dblTEExpBillAmt As Double
        Dim intRetainerDefault As Short
        Dim intCliRetainerDefault As Short
        Dim intProjRetainerDefault As Short
        Dim intRecordsAffected As Integer
        Dim intRowCount As Integer
        Dim strCliRetAmtApplied As String
        Dim strProjRetAmtApplied As String
        Dim strDecimalPlaces As String
        Dim strUnbilledData As String
        Dim strCliRetainerData As String
        Dim strUserCode As String
        Dim objRetAmtApplied As Object
        Dim objCliRetAmtApplied As Object
        Dim objNetLaborCost As Object
        Dim objExtraServices As Object
        Dim objExtraExp As Object
        Dim objUnbilledServices As Object
        Dim objUnbilledExpenses As Object
        ' The figures from the extras section onward are kept in Decimal, while the first half of
        ' the routine works in Double and converts with CDec when it stores or formats.
        Dim dblTotExpBillAmt As Decimal
        Dim dblExpBilled As Decimal
        Dim dblNonReimbExpCost As Decimal
        Dim dblExpensesUnBilled As Decimal
        Dim dblExtraExpensesBilled As Decimal
        Dim dblExtraExpensesUnBilled As Decimal
        Dim dblExtraServicesBilled As Decimal
        Dim dblUnBilledServicesExtra As Decimal
        Dim dblNetServiceAmtBilledToDt As Decimal
        Dim dblUnBilledServices As Decimal
        Dim dblTotalExpensesBilled As Decimal
        Dim dblTotServiceAmtBilled As Decimal
        ' CDate raises if the box does not hold a date. These two conversions sit before the Try,
        ' so such an error is not handled by this routine's Catch.
        Dim strFromDate As String = mdlGProc.MakeUSDATE(CDate(Me.txtFromDate.Text), False)
        Dim strToDate As String = mdlGProc.MakeUSDATE(CDate(Me.txtToDate.Text), False)
        strProjectID = lblID.Text

        ' Get the Decimal Places from Settings [default to 2 places if not defined]
        decimal_places = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MODULE_MISC_DECIMAL_PLACES", "2", False, "", False)
        ' A setting of zero falls back to two places. For example, a stored "3" puts 3 in
        ' Session("Decimal_Places"), while "0" puts 2. Most labels below are formatted with this
        ' value. Amounts sent to the database and rounded in SQL use
        ' Session("DecimalPlacesForAmounts") instead.
        If decimal_places <> 0 Then
            Session("Decimal_Places") = decimal_places
        Else
            Session("Decimal_Places") = 2
        End If
        ' Every comma in the session number format is replaced by a period. The result is embedded
        ' as the FORMAT pattern in the Jet-style branches of the queries below.
        strDecimalPlaces = CStr(Session("NumberFormat")).Replace(",", ".")
        ' With no project ID the routine stops before the Try. No label changes and
        ' fp_ImplementProjectSecurity is not reached, but the decimal-place session value above
        ' has already been set.
        If strProjectID = "" Then Exit Sub

        strCliRetAmtApplied = ""

        rsTemp = Nothing
        strProjRetAmtApplied = String.Empty

        ' Failures inside individual reader blocks are logged and leave that figure at zero.
        ' Anything else thrown in this block skips the remaining steps, including the UPDATE, and
        ' is logged by the outer Catch.
        Try

            'check to see if included subprojects
            If chkCumulativeData.Checked Then
                ' The returned text is pasted unchanged inside IN(...) in every query below. It
                ' must therefore already be a comma-separated list of quoted IDs.
                strProjRetAmtApplied = ff_GetAllChildNodes(strProjectID)
            Else
                ' A single project is quoted with embedded quotes doubled, so an ID O'Neil becomes
                ' 'O''Neil' and the IN-list holds one item.
                strProjRetAmtApplied = "'" & strProjectID.Replace("'", "''") & "'"
            End If

            ' String.Format with no arguments returns the literal, so the label shows the word
            ' Currency. It receives the real labor cost later, but keeps this text if the routine
            ' fails before then.
            lblNetLaborCost.Text = String.Format("Currency")

            ' Loads the Project row only when the table is still empty, so repeated refreshes in
            ' one request reuse the same DataRow.
            fp_PopulateProjectDataTable(False)
            'OK, was not in the select, so singular select does not work
            rowsProjects = f_dtProject.Select("ProjectID = '" & strProjectID.Replace("'", "''") & "'")
            ' If the row is missing, the Finally still runs, but nothing is written and the
            ' security call after the Try is skipped.
            If rowsProjects.Length < 1 Then Exit Sub
            strSQLUpdate = ""

            'Retrieve total cost for the project that is not extra work.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' On the SQL provider each entry's cost rate times aHours is cast to DECIMAL(14,4)
                ' and rounded before summing. For example, two entries of 10.005 at two places
                ' give 10.01 + 10.01 = 20.02, not a rounded 20.01 sum. Cost uses aHours, while the
                ' billable queries below multiply by TEHours.
                strSQL = "SELECT Sum(ROUND(CAST(TimeEntry.TECostRate*TimeEntry.aHours AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult, "
            Else
                ' The Jet-style branch applies the session FORMAT pattern to each row's product
                ' before SUM adds them up.
                strSQL = "SELECT Sum(FORMAT(TimeEntry.TECostRate*TimeEntry.aHours,'" & strDecimalPlaces & "')) AS qResult, "
            End If
            ' Both hour columns are collected in the same pass. TEHours feeds TotalBHours and
            ' aHours feeds TotalAHours; the extra-work query below adds to both.
            strSQL = strSQL & "Sum(TimeEntry.TEHours) as qTEHours, Sum(TimeEntry.aHours) as qaHours "
            strSQL = strSQL & "FROM timeentry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID)IN(" & strProjRetAmtApplied & ") "
            ' TEXtraWork 0 marks regular work and -1 marks extra work, the boolean True value in
            ' Jet. A row holding any other value is counted in neither cost total.
            strSQL = strSQL & ")AND ((TimeEntry.TEXtraWork)=0)) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    ' SQL receives the dates as quoted strings, while the Jet-style branch uses #
                    ' delimiters. Both ends of the range are inclusive.
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    ' A SUM over no rows returns NULL, so each field is checked first. The
                    ' variables keep their default of zero when no entries fall in the range.
                    If Not IsDBNull(rsTemp("qResult")) Then dblTotLaborCostWOExtra = CDbl(rsTemp("qResult"))
                    If Not IsDBNull(rsTemp("qTEHours")) Then TotalBHours = CDbl(rsTemp("qTEHours"))
                    If Not IsDBNull(rsTemp("qaHours")) Then TotalAHours = CDbl(rsTemp("qaHours"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                ' The error is logged with False and execution continues. The cost stays zero and
                ' the zero is still written to the row and the UPDATE.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try

            ' This is the first SET item, so it carries no leading comma. Every later fragment
            ' starts with a comma, which means this one must stay first.
            rowsProjects(0)("calc_TotLaborCostWOExtra") = CDec(dblTotLaborCostWOExtra)
            strSQLUpdate = "UPDATE Project SET "
            ' This value is passed to gf_ConvertNumToUSDecimal unrounded, unlike the later
            ' fragments that go through FormatNumber first.
            strSQLUpdate = strSQLUpdate & "calc_TotLaborCostWOExtra=" & gf_ConvertNumToUSDecimal(dblTotLaborCostWOExtra)

            'Retrieve Labor cost for the project that is extra work.
            If Session("gs_DataProvider") = "SQL" Then
                strSQL = "SELECT Sum(ROUND(CAST(TimeEntry.TECostRate*TimeEntry.aHours AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult, "
            Else
                strSQL = "SELECT Sum(FORMAT(TimeEntry.TECostRate*TimeEntry.aHours,'" & strDecimalPlaces & "')) AS qResult, "
            End If
            strSQL = strSQL & "Sum(TimeEntry.TEHours) as qTEHours, Sum(TimeEntry.aHours) as qaHours "
            strSQL = strSQL & "From TimeEntry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID) IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((TimeEntry.TEXtraWork)=-1)) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("qResult")) Then dblTotLaborCostExtra = CType(rsTemp("qResult"), Double)
                    ' The += adds extra-work hours to the regular hours already read, so both hour
                    ' totals cover all work in the range.
                    If Not IsDBNull(rsTemp("qTEHours")) Then TotalBHours += CDbl(rsTemp("qTEHours"))
                    If Not IsDBNull(rsTemp("qaHours")) Then TotalAHours += CDbl(rsTemp("qaHours"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try
            rowsProjects(0)("calc_TotLaborCostExtra") = CDec(dblTotLaborCostExtra)
            ' FormatNumber rounds to the amount decimal places before the value is turned into SQL
            ' text. For example, 12.3456 at two places becomes 12.35.
            strSQLUpdate = strSQLUpdate & ",calc_TotLaborCostExtra=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotLaborCostExtra), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' Hours are stored with the amount decimal places here, while their labels further
            ' down use gs_DecimalPlacesForUnits.
            rowsProjects(0)("Calc_Total_BHours") = CDec(TotalBHours)
            strSQLUpdate = strSQLUpdate & ",Calc_Total_BHours=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(TotalBHours), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            rowsProjects(0)("Calc_Total_AHours") = CDec(TotalAHours)
            strSQLUpdate = strSQLUpdate & ",Calc_Total_AHours=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(TotalAHours), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            'Modified this to base calcs directly in the timentry table
            'Retrieve total billable amount for the project that is not extra work.
            If Session("gs_DataProvider") = "SQL" Then
                ' Billable labor is the bill rate raised by the three tax percentages, times
                ' TEHours. For example, a rate of 100 with taxes 5, 2 and 0 gives 107 per hour,
                ' and 3 hours give 321. Only rows with TEBill = -1 count.
                strSQL = "SELECT Sum(ROUND(CAST((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT Sum(FORMAT((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "FROM TimeEntry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((TimeEntry.TEXtraWork)=0)) AND (TimeEntry.TEBill=-1) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("qResult")) Then dblNetLaborBillAmt = CDbl(rsTemp("qResult"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try

            rowsProjects(0)("calc_TotalLaborBillAmtWOExtra") = CDec(dblNetLaborBillAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalLaborBillAmtWOExtra=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblNetLaborBillAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            'Modified this to base calcs directly in the timentry table
            If Session("gs_DataProvider") = "SQL" Then
                strSQL = "SELECT Sum(ROUND(CAST((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours AS DECIMAL(14,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT Sum(FORMAT((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "From TimeEntry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID)IN(" & strProjRetAmtApplied & ") "
            ' This is the same billable formula restricted to extra work, so the two billable
            ' labor totals split billable entries by TEXtraWork.
            strSQL = strSQL & ") AND ((TimeEntry.TEXtraWork)=-1) AND ((TimeEntry.TEBill)=-1)) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            dblQueryResult = 0
            ' The scalar helper is asked for a Double, and its result becomes the extra labor
            ' billable total.
            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            If Not IsDBNull(dblQueryResult) Then
                dblNetExtraLaborAmt = CDbl(dblQueryResult)
            End If
            rowsProjects(0)("calc_TotalExtraLaborBillAmt") = CDec(dblNetExtraLaborAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalExtraLaborBillAmt=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblNetExtraLaborAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))


            dblNetNonReimbExpCost = 0
            dblNetReimbExpCost = 0
            dblTotalExpBillAmt = 0
            'gather basic expense details with markups and taxes included
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Expense cost is ELCOST times ELUnits per row. The two cost queries split rows by
                ' ELXtra: 0 goes to dblNetNonReimbExpCost and -1 to dblNetReimbExpCost.
                strSQL = "SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT SUM(FORMAT(ELCOST*ELUnits,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "From ExpenseLog "
            strSQL = strSQL & "WHERE (((ExpenseLog.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((ExpenseLog.ELXtra)=0)) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select


            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection), "Double")
            If Not IsDBNull(dblQueryResult) Then
                dblNetNonReimbExpCost = CDbl(dblQueryResult)
            End If
            rowsProjects(0)("calc_TotNonReimbExpCost") = CDec(dblNetNonReimbExpCost)
            strSQLUpdate = strSQLUpdate & ",calc_TotNonReimbExpCost=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblNetNonReimbExpCost), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                strSQL = "SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT SUM(FORMAT(ELCOST*ELUnits,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "FROM ExpenseLog "
            strSQL = strSQL & "WHERE (((ExpenseLog.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((ExpenseLog.ELXtra)=-1)) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            If Not IsDBNull(dblQueryResult) Then
                dblNetReimbExpCost = CDbl(dblQueryResult)
            End If

            rowsProjects(0)("calc_TotReimbExpCost") = CDec(dblNetReimbExpCost)
            strSQLUpdate = strSQLUpdate & ",calc_TotReimbExpCost=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblNetReimbExpCost), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' Billable expenses sum the charge amount, not the cost, for every row flagged
            ' ELBillable = -1, whatever its ELXtra value.
            strSQL = "SELECT Sum(ExpenseLog.ELChgAmt) AS qResult "
            strSQL = strSQL & "From ExpenseLog "
            strSQL = strSQL & "WHERE (((ExpenseLog.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((ExpenseLog.ELBillable)=-1)) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            ' The scalar result is used directly, so whatever the helper returns for an empty
            ' range becomes the stored billable expense total.
            dblTotalExpBillAmt = dblQueryResult
            rowsProjects(0)("calc_TotalExpBillAmt") = CDec(dblTotalExpBillAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalExpBillAmt=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotalExpBillAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            strUnbilledData = ""
            dblServiceAmtBilled = 0
            dblAmtBilledToDt = 0
            dblAmtPaidToDt = 0

            'Part 2:
            'Starting with the first project, Get the total sum of all Payments Applied to Invoices.
            'Starting with the first project, Get the total sum of all invoices Billed.
            strSQL = "SELECT Sum(TransactionTable.TransactionPayAmtApplied) AS amtPaid, "
            ' NetBillAmt is invoiced amount minus service and expense tax. For example, 1100
            ' billed with 60 and 40 tax gives 1000. Under SQL semantics a NULL in any of the three
            ' sums makes the whole expression NULL, and the value then stays zero.
            strSQL = strSQL & "Sum(TransactionTable.TransactionInvBillAmt) AS amtBilled, Sum(TransactionInvBillAmt) -(Sum(MainServiceTaxAmt) + Sum(MainExpenseTaxAmt)) AS NetBillAmt, "
            strSQL = strSQL & "Sum(TransactionTable.ServiceAmt) AS ServiceAmtBilledtoDate, Sum(TransactionTable.ExpAmt) AS ExpAmtBilledtoDate "
            strSQL = strSQL & "From TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID)IN (" & strProjRetAmtApplied & ") "
            ' Rows whose invoice number is '0' or empty, and late-fee invoices, are excluded. A
            ' NULL IsLateFeeInvoice counts as not a late fee.
            strSQL = strSQL & ") AND ((TransactionTable.TransactionInvNum)<>'0'AND (TransactionTable.IsLateFeeInvoice IS NULL Or TransactionTable.IsLateFeeInvoice=0) "
            strSQL = strSQL & "And (TransactionTable.TransactionInvNum)<>'')" '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            'Modified 5/11/06 to append null qResult values to 0.0
            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("amtBilled")) Then dblAmtBilledToDt = CDbl(rsTemp("amtBilled"))
                    If Not IsDBNull(rsTemp("amtPaid")) Then dblAmtPaidToDt = CDbl(rsTemp("amtPaid"))
                    If Not IsDBNull(rsTemp("NetBillAmt")) Then dblNetAmtBilledToDt = Convert.ToDouble(rsTemp("NetBillAmt"))
                    If Not IsDBNull(rsTemp("ServiceAmtBilledtoDate")) Then ServiceAmtBilledtoDate = Convert.ToDouble(rsTemp("ServiceAmtBilledtoDate"))
                    If Not IsDBNull(rsTemp("ExpAmtBilledtoDate")) Then strExpenseAmtBilledtoDate = Convert.ToDouble(rsTemp("ExpAmtBilledtoDate"))

                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try

            ' These three labels get provisional values here. The service and expense labels are
            ' overwritten in the extras section with figures that include tax.
            Me.lblBillAmt.Text = FormatCurrency(dblNetAmtBilledToDt, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            Me.lblServiceAmtBilledToDt.Text = FormatCurrency(ServiceAmtBilledtoDate, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            Me.lblExpenseAmtBilledToDt.Text = FormatCurrency(strExpenseAmtBilledtoDate, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            rowsProjects(0)("calc_TotalAmtBilled") = CDec(dblAmtBilledToDt)

            strSQLUpdate = strSQLUpdate & ",calc_TotalAmtBilled=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblAmtBilledToDt), HttpContext.Current.Session("DecimalPlacesForAmounts")))
            rowsProjects(0)("calc_TotalAmtPaid") = CDec(dblAmtPaidToDt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalAmtPaid=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblAmtPaidToDt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' Retainer payments are Payment rows flagged PayRetainer = -1, reached through the
            ' TransactionTable rows that reference them by PayID. They are filtered by payment
            ' date rather than invoice date.
            strSQL = "SELECT Sum(Payment.PayAmt) AS SumOfPayAmt "
            strSQL = strSQL & "FROM [TransactionTable] INNER JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strSQL = strSQL & "WHERE (((TransactionTable.ProjectID)IN (" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((Payment.PayRetainer)=-1)) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (Payment.PayDate >= '" & strFromDate & "' AND Payment.PayDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (Payment.PayDate >= #" & strFromDate & "# AND Payment.PayDate <=#" & strToDate & "#)"
            End Select

            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            If dblQueryResult <> 0 Then
                dblRetainerPaid = CDbl(dblQueryResult)
            End If
            rowsProjects(0)("calc_RetainerPaid") = CDec(dblRetainerPaid)
            strSQLUpdate = strSQLUpdate & ",calc_RetainerPaid=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblRetainerPaid), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            'Starting with the first project, get the total sum of  Retainer  Used.
            'Part 3:
            'First, get the total sum of  all Prepaid Retainer  Used.
            strSQL = "SELECT Sum(TransactionTable.PRA) AS RetAmtApplied "
            strSQL = strSQL & "From TransactionTable "
            strSQL = strSQL & "Where (TransactionTable.InvRetainerAmtApplied <> 0) "
            strSQL = strSQL & "AND (TransactionTable.ProjectID IN (" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ") " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            If dblQueryResult <> 0 Then dblRetainerUsed = CDbl(dblQueryResult)
            Me.lblRetUsed.Text = FormatCurrency(CDec(dblRetainerUsed), Session("Decimal_Places"))
            ' Available project retainer is paid minus used minus gf_GetPPRetainerApplied. That
            ' helper is given Session("ProjectID") rather than strProjectID.
            Me.lblProjRetainerAvl.Text = FormatCurrency(CDec(dblRetainerPaid) - CDec(dblRetainerUsed) - gf_GetPPRetainerApplied(Session("ProjectID")), Session("Decimal_Places"))
            ' The label ends up as paid minus the available figure, which equals used plus the
            ' pre-applied amount. For example, paid 500, used 200 and pre-applied 50 give 250
            ' available and 250 shown as used.
            Me.lblRetUsed.Text = FormatCurrency(CDec(dblRetainerPaid) - (CDec(dblRetainerPaid) - CDec(dblRetainerUsed) - gf_GetPPRetainerApplied(Session("ProjectID"))), Session("Decimal_Places"))

            dblTotRetainerUsedWithLastBilling = 0
            'Next, get the total sum of  all un-invoiced Retainer  Used applied to the last billing.
            strSQL = "SELECT Sum(TransactionTable.InvRetainerAmtApplied) AS RetAmtApplied "
            ' Only payments with PayMethod 'A' that carried a retainer application are summed. The
            ' result is subtracted when gross billed is built further down.
            strSQL = strSQL & "FROM Payment INNER JOIN TransactionTable ON Payment.PayID = TransactionTable.PayID "
            strSQL = strSQL & "WHERE (((TransactionTable.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & ")AND ((Payment.PayMethod)='A') "
            strSQL = strSQL & "AND ((TransactionTable.InvRetainerAmtApplied)<>0)) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (Payment.PayDate >= '" & strFromDate & "' AND Payment.PayDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (Payment.PayDate >= #" & strFromDate & "# AND Payment.PayDate <=#" & strToDate & "#)"
            End Select
            ' Not grouped by project, so with cumulative data the query yields one sum over
            ' all listed projects, which the scalar value holds.
            strSQL = strSQL & ";"

            dblQueryResult = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double")
            If dblQueryResult <> 0 Then dblTotRetainerUsedWithLastBilling = CDbl(dblQueryResult)

            strSQL = "SELECT SUM(Payment.PayAmt) as qResult "
            strSQL = strSQL & "FROM TransactionTable INNER JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            ' Client retainer deposits are stored under the literal project ID {CLIENT RETAINER}
            ' for the client typed in txtClientAjax. That client text is trimmed and quote-doubled
            ' before it is inserted.
            strSQL = strSQL & "WHERE (TransactionTable.ClientID = '" & txtClientAjax.Text.Trim().Replace("'", "''") & "' AND " &
                "TransactionTable.ProjectID = '{CLIENT RETAINER}') "
            strSQL = strSQL & "AND (Payment.PayRetainer=-1) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (Payment.PayDate >= '" & strFromDate & "' AND Payment.PayDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (Payment.PayDate >= #" & strFromDate & "# AND Payment.PayDate <=#" & strToDate & "#)"
            End Select


            dblCliRetainerAmt = 0
            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("qResult")) Then dblCliRetainerAmt = CDbl(rsTemp("qResult"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try

            ' Client retainer used covers every transaction of the client that applied a retainer,
            ' in any project. It is not limited to the project list.
            strSQL = "SELECT SUM(TransactionTable.CRA) as qResult "
            strSQL = strSQL & "From TransactionTable "
            strSQL = strSQL & "WHERE (TransactionTable.ClientID = '" & txtClientAjax.Text.Trim().Replace("'", "''") & "') "
            strSQL = strSQL & "AND (TransactionTable.InvRetainerAmtApplied <> 0) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select


            dblCliRetainerUsed = 0
            Try
                rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("qResult")) Then dblCliRetainerUsed = CDbl(rsTemp("qResult"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try

            ' The same CRA sum restricted to the listed projects gives the client-retainer share
            ' attributed to this project. It is used only in the gross billed figure.
            strSQL = "SELECT SUM(TransactionTable.CRA) as qResult "
            strSQL = strSQL & "From TransactionTable "
            strSQL = strSQL & "WHERE (TransactionTable.ProjectID)IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & "AND (TransactionTable.InvRetainerAmtApplied <> 0) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            Dim dblProjCliRetainerUsed As Double = 0
            ' This reader is opened before its Try, so a failing query here goes to the outer
            ' Catch and skips every later step, including the UPDATE.
            rsTemp = gf_ExecuteReader(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            Try
                If rsTemp.Read Then
                    If Not IsDBNull(rsTemp("qResult")) Then dblProjCliRetainerUsed = CDbl(rsTemp("qResult"))
                End If
                gp_CloseReader(rsTemp)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(rsTemp)
            End Try


            ' Available client retainer is deposits minus client-wide usage. For example, 1000
            ' deposited and 350 used shows 650.
            dblCliRetainerAvl = CDbl(dblCliRetainerAmt - dblCliRetainerUsed)
            Me.lblCliRetainerAvl.Text = FormatCurrency(CDec(dblCliRetainerAvl), Session("Decimal_Places"))

            'Part 4:
            'Next, set the Total Cost amount
            'For this project, Get the labor cost($), expense cost($) and total cost($).
            dblTotalLaborCostAmt = CDbl(dblTotLaborCostWOExtra) + CDbl(dblTotLaborCostExtra)
            rowsProjects(0)("calc_TotalLaborCostAmt") = CDec(dblTotalLaborCostAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalLaborCostAmt=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotalLaborCostAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            dblTotalExpCostAmt = CDbl(dblNetNonReimbExpCost) + CDbl(dblNetReimbExpCost)
            rowsProjects(0)("calc_TotalExpCostAmt") = CDec(dblTotalExpCostAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalExpCostAmt=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotalExpCostAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            dblProjectCost = CType(dblTotalLaborCostAmt + dblTotalExpCostAmt, Double)
            rowsProjects(0)("ProjectCost") = CDec(dblProjectCost)
            strSQLUpdate = strSQLUpdate & ",ProjectCost=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblProjectCost), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            'Part 5:
            'Next, set the Total Billable Amount.
            'For this project, Get the total labor bill amount($), expenses($), and total billable amount($).
            dblTotalLaborBillAmt = CDbl(dblNetExtraLaborAmt) + CDbl(dblNetLaborBillAmt)
            rowsProjects(0)("calc_TotalLaborBillAmt") = CDec(dblTotalLaborBillAmt)
            strSQLUpdate = strSQLUpdate & ",calc_TotalLaborBillAmt=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotalLaborBillAmt), HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' Total billable is labor billable plus all billable expense charges. Both the earned
            ' value and total billable labels show this figure.
            dblTotalAmtBillable = CDbl(dblTotalLaborBillAmt) + CDbl(dblTotalExpBillAmt)
            rowsProjects(0)("calc_TotalAmtBillable") = CDec(dblTotalAmtBillable)
            strSQLUpdate = strSQLUpdate & ",calc_TotalAmtBillable=" & gf_ConvertNumToUSDecimal(FormatNumber(CDec(dblTotalAmtBillable), HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblEarnedValue.Text = FormatCurrency(CDec(dblTotalAmtBillable), Session("Decimal_Places"))
            lblTotalBillable.Text = FormatCurrency(CDec(dblTotalAmtBillable), Session("Decimal_Places"))

            ' Earned value percent is billable times 100 over the contract amount. For example,
            ' 2500 against 10000 gives 25%. A contract of zero or less shows 0%, and a NULL
            ' contract leaves the label as it was.
            If Not IsDBNull(rowsProjects(0)("ProjectConAmt")) Then
                If rowsProjects(0)("ProjectConAmt") > 0 Then
                    lblEarnedValuePercent.Text = FormatNumber(CDec(dblTotalAmtBillable * 100) / rowsProjects(0)("ProjectConAmt"), Session("Decimal_Places")) & "%"
                Else
                    lblEarnedValuePercent.Text = FormatNumber(CDec(0), Session("Decimal_Places")) & "%"
                End If
            End If

            ' Gross billed adds back retainer amounts to invoiced totals. For example, 1000 billed
            ' + 200 project retainer used + 100 client retainer used - 50 applied through method
            ' 'A' gives 1250.
            Me.lblGrossBilled.Text = FormatCurrency(CDec(dblAmtBilledToDt + dblRetainerUsed + dblProjCliRetainerUsed - dblTotRetainerUsedWithLastBilling), Session("Decimal_Places"))
            Me.lblTotAmtBilled.Text = FormatCurrency(CDec(dblAmtBilledToDt), Session("Decimal_Places"))
            ' Amount owed is set on the in-memory row and shown in a label, but no fragment for it
            ' is added to the UPDATE.
            rowsProjects(0)("calc_TotalAmtOwed") = CDec(dblAmtBilledToDt) - CDec(dblAmtPaidToDt)

            'Part 6:
            'Next, get the netLaborCost.
            'Get the total labor cost.
            Me.lblNetLaborCost.Text = FormatCurrency(CDec(dblTotLaborCostWOExtra), Session("Decimal_Places"))
            Me.lblExtraLaborCost.Text = FormatCurrency(CDec(dblTotLaborCostExtra), Session("Decimal_Places"))
            Me.lblTotLbrCostAmt.Text = FormatCurrency(CDec(dblTotalLaborCostAmt), Session("Decimal_Places"))
            Me.lblNetLaborBillAmt.Text = FormatCurrency(CDec(dblNetLaborBillAmt), Session("Decimal_Places"))
            Me.lblExtraLaborAmt.Text = FormatCurrency(CDec(dblNetExtraLaborAmt), Session("Decimal_Places"))
            Me.lblTotLbrBillAmt.Text = FormatCurrency(CDec(dblTotalLaborBillAmt), Session("Decimal_Places"))
            Me.lblNonReimbExpCost.Text = FormatCurrency(CDec(dblNetNonReimbExpCost), Session("Decimal_Places"))
            Me.lblReimbExpCost.Text = FormatCurrency(CDec(dblNetReimbExpCost), Session("Decimal_Places"))
            Me.lblTotExpCostAmt.Text = FormatCurrency(CDec(dblTotalExpCostAmt), Session("Decimal_Places"))
            Me.lblTotalCost.Text = FormatCurrency(CDec(dblProjectCost), Session("Decimal_Places"))
            Me.lblTotExpBillAmt.Text = FormatCurrency(CDec(dblTotalExpBillAmt), Session("Decimal_Places"))
            Me.lblTotAmtBillable.Text = FormatCurrency(CDec(dblTotalAmtBillable), Session("Decimal_Places"))

            Me.lblTotAmtBilled.Text = FormatCurrency(CDec(dblAmtBilledToDt), Session("Decimal_Places"))
            ' Hours are formatted with the units precision rather than the currency precision used
            ' for amounts.
            Me.LblTotalAHours.Text = FormatNumber(CDec(TotalAHours), gs_DecimalPlacesForUnits)
            Me.LblTotalBHours.Text = FormatNumber(CDec(TotalBHours), gs_DecimalPlacesForUnits)
            Me.lblTotAmtPaid.Text = FormatCurrency(CDec(dblAmtPaidToDt), Session("Decimal_Places"))
            Me.lblRetainerPaid.Text = FormatCurrency(CDec(dblRetainerPaid), Session("Decimal_Places"))
            Me.lblTotalAmtOwed.Text = FormatCurrency(CDec(dblAmtBilledToDt) - CDec(dblAmtPaidToDt), Session("Decimal_Places"))

            '*************** NEW AS PER 'EXTRAS' Modifications *********
            'Next collect total ServiceAmt and ExpAmt from transaction table.
            'This will be used to separate exta billed services and expenses to
            'portray them on reports in a meaningful way.
            'Get ExtraAmount from Transaction Table.
            strSQL = "SELECT SUM(ExtraAmount) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            dblExtraServicesBilled = CDec(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), "Double"))
            'Get ExtraTaxAmount from Transaction Table.
            strSQL = "SELECT SUM(ExtraTaxAmount) FROM TRansactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            ' Called without a type, the scalar result lands in a string. An empty result, as when
            ' no row matches, is replaced by "0" so CDec does not fail.
            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"      ' added for no data scenario projectwise report
            dblExtraServicesBilled += CDec(strUnbilledData)
            Me.lblExtraServicesBilled.Text = FormatCurrency(dblExtraServicesBilled, Session("Decimal_Places"))
            'Net Service Amount Billed
            strSQL = "SELECT SUM(ServiceAmt) FROM TransactionTable "
            strSQL = strSQL & "WHERE (TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ") "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            dblNetServiceAmtBilledToDt = CDec(strUnbilledData)

            'Get ServiceTaxAmt from Transaction Table.
            strSQL = "SELECT SUM(ServiceTaxAmt) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            ' Net services billed is ServiceAmt plus ServiceTaxAmt minus the extras. For example,
            ' 5000 + 300 - 800 gives 4500, and the total on the next lines adds the 800 back to
            ' get 5300.
            dblNetServiceAmtBilledToDt = dblNetServiceAmtBilledToDt + CDec(strUnbilledData) - dblExtraServicesBilled

            ' The three TriState arguments add a leading zero, show negatives in parentheses and
            ' group digits, so a negative net appears as a bracketed amount.
            Me.lblServiceAmtBilledToDt.Text = FormatCurrency(dblNetServiceAmtBilledToDt, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            dblTotServiceAmtBilled = CDec(dblNetServiceAmtBilledToDt) + CDec(dblExtraServicesBilled)
            Me.lblTotalServicesBilled.Text = FormatCurrency(dblTotServiceAmtBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            'Gather basic expense details with markups and taxes included
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Runs the same ELXtra = 0 cost query as above, this time as a Decimal. Its result
                ' replaces the non-reimbursable cost label.
                strSQL = "SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT SUM(FORMAT(ELCOST*ELUnits,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "FROM ExpenseLog "
            strSQL = strSQL & "WHERE (((ExpenseLog.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (ELXtra = 0)) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            dblNonReimbExpCost = CDec(strUnbilledData)
            Me.lblNonReimbExpCost.Text = FormatCurrency(dblNonReimbExpCost, Session("Decimal_Places"))

            '******** Start Modifications for Extra Expense Categories *************
            'Get total of ChgAmt costs from ExpenseLog Table.
            strSQL = "SELECT SUM( (ELChgAmt)) AS qResult "
            strSQL = strSQL & "FROM ExpenseLog "
            strSQL = strSQL & "WHERE (((ExpenseLog.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND ((ExpenseLog.ELBillable)=-1) AND (ELXtra = 0)) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            dblTotExpBillAmt = CDec(strUnbilledData)
            Me.lblTotExpBillAmt.Text = FormatCurrency(dblTotExpBillAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            '******* End Modifications ************

            Me.lblExtraExpBillable.Text = FormatCurrency(dblTotalExpBillAmt - CDbl(dblTotExpBillAmt), HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            Me.lblTotalExpBillable.Text = FormatCurrency(dblTotalExpBillAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            'Get ExtraExpAmount from Transaction Table.
            strSQL = "SELECT SUM(ExtraExpAmount) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "

            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            ' Extra expenses billed is ExtraExpAmount plus its tax column ExtraExpTaxAmount, built
            ' the same way as the extra services figure.
            dblExtraExpensesBilled = CDec(strUnbilledData)

            'Get ExtraExpTaxAmount from Transaction Table.
            strSQL = "SELECT SUM(ExtraExpTaxAmount) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            dblExtraExpensesBilled += CDec(strUnbilledData)
            Me.lblExtraExpBIlled.Text = FormatCurrency(dblExtraExpensesBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            'NET EXPENSE AMOUNT BILLED
            strSQL = "SELECT SUM(ExpAmt) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            dblExpBilled = CDec(strUnbilledData)
            'Get ExpTaxAmt from Transaction Table.
            strSQL = "SELECT SUM(ExpTaxAmt) FROM TransactionTable "
            strSQL = strSQL & "WHERE ((TransactionTable.ProjectID) IN (" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TransactionTable.PayID IS NULL) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= '" & strFromDate & "' AND TransactionTable.InvoiceDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TransactionTable.InvoiceDate >= #" & strFromDate & "# AND TransactionTable.InvoiceDate <=#" & strToDate & "#)"
            End Select

            strUnbilledData = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If strUnbilledData = "" Then strUnbilledData = "0"
            ' Net expenses billed is ExpAmt plus ExpTaxAmt minus the extra expenses, and the total
            ' on the next line adds the extras back.
            dblExpBilled = dblExpBilled + CDec(strUnbilledData) - dblExtraExpensesBilled
            Me.lblExpBilled.Text = FormatCurrency(dblExpBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            dblTotalExpensesBilled = dblExpBilled + dblExtraExpensesBilled

            Me.lblExpenseAmtBilledToDt.Text = FormatCurrency(dblTotalExpensesBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            'Set Total Billable amount
            Me.lblTotAmtBillable.Text = FormatCurrency(dblTotServiceAmtBilled + dblTotalExpensesBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            ' The cost totals are rebuilt by parsing label text back with CDec and CDbl. Parsing
            ' works only if the currency text FormatCurrency produced can be read back under the
            ' same culture.
            Me.lblTotExpCostAmt.Text = FormatCurrency(CDec(Me.lblNonReimbExpCost.Text) + CDec(Me.lblReimbExpCost.Text), HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            Dim decTotExpCostAmt As Double = CDbl(lblTotExpCostAmt.Text)
            Dim decTotLbrCostAmt As Double = CDbl(lblTotLbrCostAmt.Text)
            lblTotalCost.Text = FormatCurrency(decTotExpCostAmt + decTotLbrCostAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

            'UNBILLED DATA
            'Get Unbilled Services Total by summing up TEHOURS*TEBILLRATE amounts for un billed items
            If Session("gs_DataProvider") = "SQL" Then
                strSQL = "SELECT Sum(ROUND(CAST((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT Sum(FORMAT((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "From TimeEntry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TEBillStatus IS NULL OR TEBillStatus = 'N') "
            strSQL = strSQL & "AND ((TimeEntry.TEXtraWork)<>-1)) AND (TimeEntry.TEBill=-1) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            ' The helper's third argument here is True rather than a type name, and its result is
            ' passed straight to CDec.
            dblUnBilledServices = CDec(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), True))
            Me.lblServicesUnBilled.Text = FormatCurrency(dblUnBilledServices, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            If Session("gs_DataProvider") = "SQL" Then
                strSQL = "SELECT Sum(ROUND(CAST((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) AS qResult "
            Else
                strSQL = "SELECT Sum(FORMAT((TEBillRate*(1+((TETax1+TETax2+TETax3)/100)))*TEHours,'" & strDecimalPlaces & "')) AS qResult "
            End If
            strSQL = strSQL & "From TimeEntry "
            strSQL = strSQL & "WHERE (((TimeEntry.ProjectID) IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (TEBillStatus IS NULL OR TEBillStatus = 'N') "
            strSQL = strSQL & "AND ((TimeEntry.TEXtraWork)=-1)) AND (TimeEntry.TEBill=-1) " '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & strFromDate & "' AND TimeEntry.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & strFromDate & "# AND TimeEntry.TEDate <=#" & strToDate & "#)"
            End Select

            dblUnBilledServicesExtra = CDec(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), True))
            Me.lblExtraServicesUnBilled.Text = FormatCurrency(dblUnBilledServicesExtra, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            ' Total unbilled services are the regular and extra figures added together.
            Me.lblTotalServicesUnBilled.Text = FormatCurrency(dblUnBilledServices + dblUnBilledServicesExtra, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            'Get Unbilled Reimb Expenses by summing up the exp.amount for un billed expenses
            strSQL = "SELECT Sum(ELChgAmt) AS qResult "
            strSQL = strSQL & "From ExpenseLog "
            strSQL = strSQL & "WHERE (ExpenseLog.ProjectID IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (ELBilled IS NULL OR ELBilled = 'N' )"
            strSQL = strSQL & "AND (ELBillable = -1) "
            strSQL = strSQL & "AND (ELXtra <> -1) "
            '62954
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            dblExpensesUnBilled = CDec(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), True))
            Me.lblExpUnBilled.Text = FormatCurrency(dblExpensesUnBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            strSQL = "SELECT Sum(ELChgAmt) AS qResult "
            strSQL = strSQL & "From ExpenseLog "
            strSQL = strSQL & "WHERE (ExpenseLog.ProjectID IN(" & strProjRetAmtApplied & ")) "
            strSQL = strSQL & "AND (ELBilled IS NULL OR ELBilled = 'N' )"
            strSQL = strSQL & "AND (ELBillable = -1) "
            strSQL = strSQL & "AND (ELXtra = -1) "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & strFromDate & "' AND ExpenseLog.ELDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & strFromDate & "# AND ExpenseLog.ELDate <=#" & strToDate & "#)"
            End Select

            dblExtraExpensesUnBilled = CDec(gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), True))
            Me.lblExtraExpUnBilled.Text = FormatCurrency(dblExtraExpensesUnBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            Me.lblTotalExpUnBilled.Text = FormatCurrency(dblExpensesUnBilled + dblExtraExpensesUnBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            ' Total unbilled is the four unbilled figures added together: services, extra
            ' services, expenses and extra expenses.
            Me.lblTotalUnBilled.Text = FormatCurrency(dblUnBilledServices + dblUnBilledServicesExtra + dblExpensesUnBilled + dblExtraExpensesUnBilled, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)

            'Create Basic Expense Total
            If Session("gs_DataProvider").ToUpper = "JET" Then
                ' Only the provider value JET takes the IIF/FORMAT form. Any other value, SQL
                ' included, gets CASE/ROUND, the reverse of the SQL test used elsewhere.
                strSQL = "SELECT SUM(IIF(DataTbl='TE',FORMAT(TEHours*TEBillRate,'" & strDecimalPlaces & "'),IIF(TEBill=0, FORMAT(TEHours*TECostRate,'" & strDecimalPlaces & "')  , Amount) ))"
            Else
                ' For each TimeExpense row: TE rows count hours times bill rate; other rows with
                ' TEBILL = 0 count hours times cost rate; the rest count Amount. For example, 2h
                ' at 90, 1h at cost 40 and an Amount of 25 give 245. No tax factor is applied.
                strSQL = "SELECT SUM(CASE WHEN DataTbl='TE' THEN ROUND(TEHours*TEBillRate," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") ELSE  CASE WHEN TEBILL=0 THEN ROUND(TEHours*TECostRate," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") ELSE  ROUND(Amount," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") END END) "
            End If
            ' Only rows with TExtraWork = 0 are included in the total spent.
            strSQL = strSQL & "FROM TimeExpense WHERE ProjectID IN(" & strProjRetAmtApplied & ") AND TExtraWork=0 "
            Select Case Session("gs_DataProvider").ToUpper
                Case "SQL"
                    strSQL = strSQL & "AND (TimeExpense.TEDate >= '" & strFromDate & "' AND TimeExpense.TEDate <='" & strToDate & "')"
                Case Else
                    strSQL = strSQL & "AND (TimeExpense.TEDate >= #" & strFromDate & "# AND TimeExpense.TEDate <=#" & strToDate & "#)"
            End Select


            dblTEExpBillAmt = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection), True)
            Me.txtTotalSpent.Text = FormatCurrency(dblTEExpBillAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), TriState.True, TriState.True, TriState.True)
            ' The WHERE uses only the edited project's ID. In cumulative mode the child projects'
            ' sums are stored on this one project row.
            strSQLUpdate = strSQLUpdate & " WHERE ProjectID='" & strProjectID.Replace("'", "''") & "';"
            ' This is the only database write in the routine. It is reached only if nothing above
            ' threw past its own handler.
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), strSQLUpdate)
            ' Runs after every label has its final text, so the session copies reflect the
            ' replaced values from the extras section.
            fp_CopySessionVariables()
        Catch ex As Exception
            ' Logged with True, unlike the per-query handlers. Labels already set keep their
            ' values, and the UPDATE is not executed.
            gp_LogExceptionHandler(ex, True, "")
        Finally
            ' The Finally runs on every exit from the Try, including the early exit when the
            ' project row is not found.
            gp_CloseReader(rsTemp)
            strProjectID = Nothing
            strSQL = Nothing
            strCliRetAmtApplied = Nothing
            dblServiceAmtBilled = 0
            dblTotExpCostWOExtra = 0
            objRetAmtApplied = Nothing
            strCliRetainerData = Nothing
            strUnbilledData = Nothing
            dblTotLaborCostWOExtra = 0
            dblTotLaborCostExtra = 0
            dblTotalLaborCostAmt = 0
            dblNetLaborBillAmt = 0
            dblNetExtraLaborAmt = 0
            dblTotalLaborBillAmt = 0
            dblNetNonReimbExpCost = 0
            dblNetReimbExpCost = 0
            dblTotalExpCostAmt = 0
            dblProjectCost = 0
            dblTotalExpBillAmt = 0
            dblTotalAmtBillable = 0
            dblAmtPaidToDt = 0
            dblRetainerPaid = 0
            dblAmtBilledToDt = 0
            TotalBHours = 0
            TotalAHours = 0
            dblRetainerUsed = 0
            dblNetAmtBilledToDt = 0
            ServiceAmtBilledtoDate = 0
            strExpenseAmtBilledtoDate = 0
            dblTotRetainerUsedWithLastBilling = 0
            intRetainerDefault = 0
            objCliRetAmtApplied = Nothing
            intProjRetainerDefault = 0
            intCliRetainerDefault = 0
            dblNetConsultantFees = 0
            intRecordsAffected = 0
            intRowCount = 0
            objNetLaborCost = Nothing
            objUnbilledExpenses = Nothing
            objExtraExp = Nothing
            objUnbilledServices = Nothing
            objExtraServices = Nothing
            strUserCode = Nothing
        End Try
        ' Reached after the Try completes or its Catch handles an error, but not after either
        ' early Exit Sub.
        fp_ImplementProjectSecurity()
    End Sub

    ''' <summary>Fills f_dtProject with the project's row, once per request unless FillTable.</summary>
    Private Sub fp_PopulateProjectDataTable(Optional ByVal FillTable As Boolean = False)
        ' The table is filled when it holds no rows or when the caller forces it. Or evaluates
        ' both operands, which is harmless here.
        If f_dtProject.Rows.Count < 1 Or FillTable Then
            ' The positional ? placeholder is bound by order, so the single parameter added next
            ' supplies the project ID.
            Using objAdapter As New OleDbDataAdapter("SELECT Project.* FROM Project WHERE ProjectID = ?", CType(Session("cnGlobal"), OleDbConnection))
                ' The ID is trimmed here, while the caller filters the table with lblID.Text
                ' unchanged. The two match only when the label has no surrounding spaces.
                objAdapter.SelectCommand.Parameters.AddWithValue("?", lblID.Text.Trim)
                objAdapter.Fill(f_dtProject)
            End Using
        End If
    End Sub

    ''' <summary>Copies the displayed account totals into session, as the client page does.</summary>
    Private Sub fp_CopySessionVariables()
        ' Each listed control is treated as a TextBox by the loop variable. The list holds sixteen
        ' controls, and each must be a TextBox for the cast to succeed.
        For Each objBox As TextBox In {lblNetLaborCost, lblExtraLaborCost, lblTotLbrCostAmt, lblNetLaborBillAmt, lblExtraLaborAmt, lblTotLbrBillAmt, lblNonReimbExpCost, lblReimbExpCost, lblTotExpCostAmt, lblTotalCost, lblTotExpBillAmt, lblTotAmtBillable, lblTotAmtBilled, lblTotAmtPaid, lblRetainerPaid, lblTotalAmtOwed}
            ' The session key is the control's ID, so each value can be read back later under the
            ' same name as its control.
            Session(objBox.ID) = objBox.Text
        Next
    End Sub

End Class
