Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports BQTimeLock2017Netx64
Imports System.Web
Imports BQAccounting2017
Imports System.Web.DataVisualization.Charting

Partial Public Class Client_Edit
    Inherits BasePage

#Region " FindPanel Procedures "

    ''' <summary>
    ''' Works out a client's money summary for the date range in txtDateFrom and txtDateTo and
    ''' writes it into the page labels. It runs a fixed sequence of queries, each filtered by the
    ''' client ID in txtCliID: a scalar sum over TimeExpense, time entries, expense log rows,
    ''' non-draft invoices, retainer payments, retainer amounts applied on invoices, and deposits
    ''' with PayMethod 'A'. Each reader loop has its own Try that logs the error and carries on. A
    ''' failed query therefore leaves its totals at whatever was summed before the failure, and the
    ''' later steps still run.
    ''' </summary>
    Private Sub fp_CalcClientTotals()
        Dim lsSQL As String
        Dim lrReader As IDataReader = Nothing
        Dim lsDate1 As String
        Dim lsDate2 As String
        Dim ldAmtLeft As Double = 0.0
        Dim lbRetainerFound As Boolean = False
        Dim ldTmpRetainer As Double
        Dim lsMode As String = ""
        Dim lsInvNum As String
        Dim ldNetLaborCostAmt As Double
        Dim ldExtraLaborCostAmt As Double
        Dim ldTotalSpents As Double = 0
        Dim lsTotalSpents As String
        Dim ldNetLaborBillAmt As Double
        Dim ldExtraLaborAmt As Double
        Dim ldNetExpCostAmt As Double
        Dim ldReimbExpCostAmt As Double
        Dim ldNonReimbExpCostAmt As Double
        Dim ldReimbExpBillAmt As Double
        Dim ldUnitCost As Double
        Dim ldExtraExpBillAmt As Double
        Dim ldaHours As Double
        Dim ldPayAmt As Double = 0
        Dim ldtmpAmtPaid As Double = 0
        Dim ldtmpPayID As Double = 0
        Dim ldServiceAmt As Decimal = 0
        Dim ldExpAmt As Decimal = 0
        Dim ldExtraInvAmt As Decimal = 0
        Dim ldExtraExpAmt As Decimal = 0
        Dim ldtotTax As Double
        Dim ldExptotTax As Double
        Dim lsAmt As String = "0"
        Dim ldTotalHours As Double
        Dim ldAmtUnbilled As Decimal = 0
        Dim ldTotalExpUnbilled As Decimal = 0
        Dim ldGrandTotalUnbilled As Decimal = 0
        Dim ldAmtBilled As Double = 0
        Dim ldTotalClientDeposits As Decimal = 0
        Dim ldServicesUnbilled As Decimal = 0
        Dim ldExtraServicesUnbilled As Decimal = 0
        Dim ldExpUnbilled As Decimal = 0
        Dim ldExtraExpUnbilled As Decimal = 0
        Dim ldTotExpCostAmt As Double
        Dim ldTotalUnbillableCost As Double
        Dim ldTotalCostAmt As Double
        Dim ldTotalBillable As Double
        Dim ldTotalAmountBillable As Double

        ' Both bounds are used with BETWEEN in every query below, so rows dated on either bound
        ' are included.
        lsDate1 = MakeUSDate(txtDateFrom.Text, False)
        lsDate2 = MakeUSDate(txtDateTo.Text, False)

        '**Summary
        ldAmtLeft = 0.0
        ldTmpRetainer = 0.0
        ldTotalSpents = 0.0

        '**Initialize Fields
        lbl_TotalSpents.Text = Format("0", "Currency")
        ' The summary labels are reset to a zero amount first, so any label the calculation does
        ' not reach still shows zero.
        lblRetainerAvail.Text = Format("0", "Currency")
        lblPreTaxBilled.Text = Format("0", "Currency")
        lblNetLaborCost.Text = Format("0", "Currency")
        lblExtraLaborCost.Text = Format("0", "Currency")
        lblTotLbrCostAmt.Text = Format("0", "Currency")
        lblNonReimbExpCost.Text = Format("0", "Currency")
        lblReimbExpCost.Text = Format("0", "Currency")
        lblTotExpCostAmt.Text = Format("0", "Currency")
        lblTotalCost.Text = Format("0", "Currency")
        lblNetLaborBillAmt.Text = Format("0", "Currency")
        lblExtraLaborAmt.Text = Format("0", "Currency")
        lblTotLbrBillAmt.Text = Format("0", "Currency")
        lblTotExpBillAmt.Text = Format("0", "Currency")
        lblTotAmtBillable.Text = Format("0", "Currency")
        lblNetAmtBilled.Text = Format("0", "Currency")
        lblRetainerPaid.Text = Format("0", "Currency")
        lblTotAmtPaid.Text = Format("0", "Currency")
        lblTotalAmtOwed.Text = Format("0", "Currency")
        ' Hours are shown as a plain number, not as currency; the value is replaced only when the
        ' summed aHours is positive.
        lblaHours.Text = "0.00"
        lblServicesBilled.Text = Format("0", "Currency")
        lblExtraServicesBilled.Text = Format("0", "Currency")
        lblTotalServicesBilled.Text = Format("0", "Currency")
        lblExpBilled.Text = Format("0", "Currency")
        lblExtraExpBilled.Text = Format("0", "Currency")
        lblTotalExpBilled.Text = Format("0", "Currency")
        lblTotalBilled.Text = Format("0", "Currency")

        ' Alter SQL Query to support case insensitive (for backward compatibility)
        If Session("gs_DataProvider").ToUpper = "JET" Then
            '*Original Code
            lsSQL = "SELECT SUM(IIF(DataTbl='TE',TEHours*TEBillRate,TEHours*TECostRate))"
        Else
            ' Providers other than Jet use a standard CASE expression. Both forms multiply hours
            ' by the bill rate for rows whose DataTbl is 'TE' and by the cost rate for all other
            ' rows.
            lsSQL = "SELECT SUM(CASE WHEN DataTbl='TE' THEN TEHours*TEBillRate ELSE  TEHours*TECostRate END) "
        End If
        ' The client ID is trimmed and each single quote is doubled so it fits inside the quoted
        ' SQL literal. TExtraWork=0 keeps only rows not flagged as extra work.
        lsSQL = lsSQL & "FROM TimeExpense INNER JOIN Project ON TimeExpense.ProjectID=Project.ProjectID WHERE Project.ClientID='" & txtCliID.Text.Trim.Replace("'", "''") & "' AND TExtraWork=0 "
        If Session("gs_DataProvider").ToUpper = "JET" Then
            '*Original Code
            lsSQL = "SELECT SUM(IIF(DataTbl='TE',TEHours*TEBillRate,TEHours*TECostRate))"
        Else
            lsSQL = "SELECT SUM(CASE WHEN DataTbl='TE' THEN TEHours*TEBillRate ELSE  TEHours*TECostRate END) "
        End If
        ' This assignment rebuilds the statement from the SELECT chosen just above, and this text
        ' is the one that receives the date filter and is executed.
        lsSQL = lsSQL & "FROM TimeExpense INNER JOIN Project ON TimeExpense.ProjectID=Project.ProjectID WHERE Project.ClientID='" & Trim(txtCliID.Text).Replace("'", "''") & "' AND TExtraWork=0 "
        ' SQL Server receives dates as quoted strings; any provider value other than SQL, Jet
        ' included, gets the #-delimited form.
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            lsSQL = lsSQL & "AND TimeExpense.TEDate BETWEEN '" & lsDate1 & "' AND "
            lsSQL = lsSQL & "'" & lsDate2 & "';"
        Else
            lsSQL = lsSQL & "AND TimeExpense.TEDate BETWEEN #" & lsDate1 & "# AND "
            lsSQL = lsSQL & "#" & lsDate2 & "#;"
        End If
        ' The scalar result is handled as a string; the empty case below covers a SUM that matched
        ' no rows.
        lsTotalSpents = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '1. Summary
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        If lsTotalSpents = "" Then
            ' An empty result means there was nothing to sum, so the figure is 0; otherwise the
            ' string is converted implicitly to Double.
            ldTotalSpents = 0
        Else
            ldTotalSpents = lsTotalSpents
        End If

        '*BQ.208 Add TEBillStatus
        lsSQL = "SELECT TimeEntry.TEXtraWork,TimeEntry.TEBillRate,"
        ' All three tax percentages are fetched because each billable labor amount below is
        ' grossed up by their sum.
        lsSQL = lsSQL & "TimeEntry.TETax1,TimeEntry.TETax2,TimeEntry.TETax3,"     ' Added TimeEntry.TETax2, TimeEntry.TETax3
        lsSQL = lsSQL & "TimeEntry.TEBillRate,TEHours,aHours, "
        ' TEBillStatus decides whether a row also counts toward the unbilled service totals.
        lsSQL = lsSQL & "TECostRate, TEBill,TEBillStatus FROM TimeEntry"
        lsSQL = lsSQL & " INNER JOIN Project ON TimeEntry.ProjectID = Project.ProjectID"
        lsSQL = lsSQL & " WHERE (Project.ClientID = '" & Trim(txtCliID.Text).Replace("'", "''") & "') "
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            lsSQL = lsSQL & "AND TimeEntry.TEDate BETWEEN '" & lsDate1 & "' AND "
            lsSQL = lsSQL & "'" & lsDate2 & "';"
        Else
            lsSQL = lsSQL & "AND TimeEntry.TEDate BETWEEN #" & lsDate1 & "# AND "
            lsSQL = lsSQL & "#" & lsDate2 & "#;"
        End If
        ' The labor accumulators are zeroed before the loop adds to them; the unbilled sums rely
        ' on their declarations starting at 0.
        ldNetLaborCostAmt = 0
        ldExtraLaborCostAmt = 0
        ldNetLaborBillAmt = 0
        ldExtraLaborAmt = 0
        ldNetExpCostAmt = 0
        ldReimbExpCostAmt = 0
        ldTotExpCostAmt = 0
        ldTotalCostAmt = 0
        ldExtraExpBillAmt = 0
        ldTotalAmountBillable = 0
        ldtmpAmtPaid = 0
        ldtmpPayID = 0
        ldTotalHours = 0
        ldaHours = 0

        ' The outer Try covers the whole calculation and the label output. Each query inside has
        ' its own Try, so only failures outside those blocks, such as in the deposits scalar query
        ' or in the label formatting, reach the outer Catch.
        Try
            Try
                ' lrReader is reused for every query; each inner Finally closes it before the next
                ' gf_ExecuteReader call replaces it.
                lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                Do While lrReader.Read
                    ' TEXtraWork holds 0 for regular work and -1, the VB value of True, for extra
                    ' work. Cost uses aHours rather than TEHours, and rows with a null aHours add
                    ' no cost.
                    If lrReader("TEXtraWork") = 0 AndAlso Not IsDBNull(lrReader("aHours")) Then  ' $XTR
                        ldNetLaborCostAmt = ldNetLaborCostAmt + (CDbl(lrReader("TECostRate")) * CDbl(lrReader("aHours")))
                    End If

                    If lrReader("TEXtraWork") = -1 AndAlso Not IsDBNull(lrReader("aHours")) Then ' $XTR
                        ldExtraLaborCostAmt = ldExtraLaborCostAmt + (CDbl(lrReader("TECostRate")) * CDbl(lrReader("aHours")))
                    End If


                    ' Billed labor counts only rows with TEBill = -1 and applies all three tax
                    ' percentages. For example, rate 100, 2 hours and taxes of 5, 2 and 0 give 200
                    ' × (1 + 7/100) = 214.
                    If lrReader("TEXtraWork") = 0 AndAlso lrReader("TEBill") = -1 Then
                        ldNetLaborBillAmt = ldNetLaborBillAmt + ((CDbl(lrReader("TEBillRate")) * CDbl(lrReader("TEHours"))) * (1 + (lrReader("TETax1") + lrReader("TETax2") + lrReader("TETax3")) / 100))
                    End If

                    If lrReader("TEXtraWork") = -1 AndAlso lrReader("TEBill") = -1 Then
                        ldExtraLaborAmt = ldExtraLaborAmt + ((CDbl(lrReader("TEBillRate")) * CDbl(lrReader("TEHours"))) * (1 + (lrReader("TETax1") + lrReader("TETax2") + lrReader("TETax3")) / 100))
                    End If


                    If Not IsDBNull(lrReader("TEHours")) Then
                        ldTotalHours = ldTotalHours + CDbl(lrReader("TEHours"))
                    End If

                    ' aHours is summed over all rows, whatever their extra-work or bill flags, and
                    ' this sum is what lblaHours shows.
                    If Not IsDBNull(lrReader("aHours")) Then
                        ldaHours = ldaHours + CDbl(lrReader("aHours"))
                    End If
                    '*BQ.208 Add TEBillStatus
                    lbRetainerFound = False
                    'Revised Logic for IsDBNull TEBillStatus
                    If IsDBNull(lrReader("TEBillStatus")) Then
                        ' The flag is cleared for each row, then set when TEBillStatus is null or
                        ' equal to "N"; any other status keeps the row out of the unbilled sums.
                        ' Flagged rows add their taxed billable amount, split by TEXtraWork, to
                        ' the regular or extra unbilled services, using the same formula as billed
                        ' labor.
                        lbRetainerFound = True
                    End If
                    If Not IsDBNull(lrReader("TEBillStatus")) Then
                        If lrReader("TEBillStatus") = "N" Then
                            lbRetainerFound = True
                        End If
                    End If
                    '------------------------------

                    If lbRetainerFound = True Then

                        '*Get NetLbrAmtUnBilled
                        '*Net Non-Billed Labor Cost  $XTR
                        If lrReader("TEXtraWork") = 0 AndAlso lrReader("TEBill") = -1 Then
                            'Added Tax Rates
                            ldServicesUnbilled = ldServicesUnbilled + ((CDbl(lrReader("TEBillRate")) * CDbl(lrReader("TEHours"))) * (1 + (lrReader("TETax1") + lrReader("TETax2") + lrReader("TETax3")) / 100))
                        End If

                        '*Extra Non-Billed Labor Cost $XTR
                        If lrReader("TEXtraWork") = -1 AndAlso lrReader("TEBill") = -1 Then
                            'Added Tax Rates
                            ldExtraServicesUnbilled = ldExtraServicesUnbilled + ((CDbl(lrReader("TEBillRate")) * CDbl(lrReader("TEHours"))) * (1 + (lrReader("TETax1") + lrReader("TETax2") + lrReader("TETax3")) / 100))
                        End If
                    End If


                Loop


            Catch ex As Exception
                ' The error is logged and the method carries on, so the labor totals keep whatever
                ' rows were summed before the failure.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrReader)
            End Try

            ' ldAmtUnbilled combines regular and extra unbilled services; it feeds the
            ' services-unbilled total and the grand unbilled total.
            ldAmtUnbilled = ldServicesUnbilled + ldExtraServicesUnbilled
            lsSQL = "SELECT ExpenseLog.ELBillable,ExpenseLog.ELUnits,"
            ' ELBilled plays the same role for expenses that TEBillStatus plays for time entries.
            lsSQL = lsSQL & " ExpenseLog.ELCost,ExpenseLog.ELChgAmt,ExpenseLog.ELXtra,ELBilled"
            lsSQL = lsSQL & " FROM ExpenseLog"
            lsSQL = lsSQL & " INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID"
            lsSQL = lsSQL & " WHERE (Project.ClientID = '" & Trim(txtCliID.Text).Replace("'", "''") & "') "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "AND ExpenseLog.ELDate BETWEEN '" & lsDate1 & "' AND "
                lsSQL = lsSQL & "'" & lsDate2 & "';"
            Else
                lsSQL = lsSQL & "AND ExpenseLog.ELDate BETWEEN #" & lsDate1 & "# AND "
                lsSQL = lsSQL & "#" & lsDate2 & "#;"
            End If
            ldNetExpCostAmt = 0
            ldReimbExpCostAmt = 0
            ldExtraExpBillAmt = 0
            Try
                lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                Do While lrReader.Read
                    lsMode = ""
                    ldUnitCost = 0
                    ' ELXtra 0 rows add cost to ldNetExpCostAmt and ELXtra -1 rows add cost to
                    ' ldReimbExpCostAmt; a row with any other value adds no cost.
                    If lrReader("ELXtra") = 0 Then
                        ' Appending "" turns a DBNull ELUnits into an empty string, which is then
                        ' treated as one unit. ELCost 25 with ELUnits 3 adds 75; with null units
                        ' it adds 25.
                        lsMode = lrReader("ELUnits") & ""
                        If lsMode = "" Then
                            ldUnitCost = 1
                        Else
                            ldUnitCost = lrReader("ELUnits")
                        End If

                        ' A null ELCost adds nothing, even though the unit count has already been
                        ' set.
                        If Not IsDBNull(lrReader("ELCost")) Then
                            ldNetExpCostAmt = ldNetExpCostAmt + (CDbl(lrReader("ELCost")) * ldUnitCost)
                        End If

                    End If


                    ' The mode and unit cost are cleared again before the ELXtra = -1 branch,
                    ' which works out its units the same way.
                    lsMode = ""
                    ldUnitCost = 0
                    If lrReader("ELXtra") = -1 Then
                        lsMode = lrReader("ELUnits") & ""
                        If lsMode = "" Then
                            ldUnitCost = 1
                        Else
                            ldUnitCost = lrReader("ELUnits")
                        End If
                        If Not IsDBNull(lrReader("ELCost")) Then
                            ldReimbExpCostAmt = ldReimbExpCostAmt + (CDbl(lrReader("ELCost")) * ldUnitCost)
                        End If

                    End If

                    ' Each billable row, regular or extra, adds its ELChgAmt to ldExtraExpBillAmt.
                    ' That sum becomes the billable expense figure in lblTotExpBillAmt and part of
                    ' the total billable amount.
                    If lrReader("ELBillable") = -1 Then
                        ldExtraExpBillAmt = ldExtraExpBillAmt + CDbl(lrReader("ELChgAmt"))
                    End If

                    ' The same billable charges are also split by ELXtra: -1 goes into
                    ' ldReimbExpBillAmt and any other value into ldNonReimbExpCostAmt. These two
                    ' values feed lblReimbExpCost and lblNonReimbExpCost.
                    If lrReader("ELBillable") = -1 Then
                        If lrReader("ELXtra") = -1 Then
                            ldReimbExpBillAmt = ldReimbExpBillAmt + lrReader("ELChgAmt")
                        Else
                            ldNonReimbExpCostAmt = ldNonReimbExpCostAmt + lrReader("ELChgAmt")
                        End If


                    End If

                    ' As with time entries, a null or "N" ELBilled marks the expense as unbilled.
                    ' Only billable rows then add their charge to the unbilled expense sums, split
                    ' by ELXtra.
                    lbRetainerFound = False
                    If IsDBNull(lrReader("ELBilled")) Then
                        lbRetainerFound = True
                    End If
                    If Not IsDBNull(lrReader("ELBilled")) Then
                        If lrReader("ELBilled") = "N" Then
                            lbRetainerFound = True
                        End If
                    End If

                    If lbRetainerFound = True Then
                        If lrReader("ELBillable") = -1 Then
                            If lrReader("ELXtra") = -1 Then
                                ldExtraExpUnbilled = ldExtraExpUnbilled + lrReader("ELChgAmt")
                            Else
                                ldExpUnbilled = ldExpUnbilled + lrReader("ELChgAmt")
                            End If


                        End If

                    End If
                Loop
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrReader)
            End Try

            ldTotalExpUnbilled = ldExpUnbilled + ldExtraExpUnbilled

            ' Grand unbilled is the taxed unbilled labor plus the unbilled expense charges; for
            ' example, 214 + 60 = 274.
            ldGrandTotalUnbilled = ldAmtUnbilled + ldTotalExpUnbilled
            ' Invoice rows supply the billed amount, its main service and expense tax, the
            ' component amounts with their tax, and the payment applied.
            lsSQL = "SELECT TransactionInvNum, TransactionInvBillAmt, MainServiceTaxAmt, MainExpenseTaxAmt,"
            lsSQL = lsSQL & " ServiceAmt, ServiceTaxAmt, ExpAmt, ExpTaxAmt, ExtraAmount, ExtraTaxAmount, ExtraExpAmount, ExtraExpTaxAmount,"
            lsSQL = lsSQL & " PayID, TransactionPayAmtApplied"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & " FROM TransactionTable"
            Else
                ' Providers other than SQL get the table name in brackets.
                lsSQL = lsSQL & " FROM [TransactionTable]"
            End If
            lsSQL = lsSQL & " INNER JOIN Project ON TransactionTable.ProjectID = Project.ProjectID WHERE ("
            ' Draft invoices are excluded, with a null isDraft counting as not draft, and so are
            ' late-fee invoices; the date filter for this query is on InvoiceDate.
            lsSQL = lsSQL & " Project.ClientID = '" & Trim(txtCliID.Text).Replace("'", "''") & "') AND (TransactionTable.isDraft IS NULL Or TransactionTable.isDraft = 0) "
            lsSQL = lsSQL & "AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "AND TransactionTable.InvoiceDate BETWEEN '" & lsDate1 & "' AND "
                lsSQL = lsSQL & "'" & lsDate2 & "';"
            Else
                lsSQL = lsSQL & "AND TransactionTable.InvoiceDate BETWEEN #" & lsDate1 & "# AND "
                lsSQL = lsSQL & "#" & lsDate2 & "#;"
            End If
            lsMode = ""
            ldUnitCost = 0
            ldAmtBilled = 0
            ldTmpRetainer = 0

            Try
                lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                Do While lrReader.Read
                    ' Concatenating "" turns a DBNull invoice number into an empty string, so
                    ' missing numbers fall into the blank case below.
                    lsInvNum = lrReader("TransactionInvNum") & ""
                    ' Only rows with a real invoice number, neither blank nor "0", add to the
                    ' billed total; a null TransactionInvBillAmt adds 0.
                    If lsInvNum.Trim <> "" And lsInvNum <> "0" Then
                        ldAmtBilled = ldAmtBilled + Convert.ToDouble(IIf(IsDBNull(lrReader("TransactionInvBillAmt")), 0, lrReader("TransactionInvBillAmt")))
                        If IsDBNull(lrReader("TransactionInvBillAmt")) Then
                            ldTmpRetainer = ldTmpRetainer + 0.00
                        Else
                            ' ldTmpRetainer adds each invoice's amount less its main service and
                            ' expense tax. A bill of 1070 with service tax 50 and expense tax 20
                            ' adds 1000; a null tax column counts as 0.
                            If IsDBNull(lrReader("MainServiceTaxAmt")) Then
                                ldtotTax = 0
                            Else
                                ldtotTax = CDbl(lrReader("MainServiceTaxAmt"))
                            End If
                            If IsDBNull(lrReader("MainExpenseTaxAmt")) Then
                                ldExptotTax = 0
                            Else
                                ldExptotTax = CDbl(lrReader("MainExpenseTaxAmt"))
                            End If
                            ldTmpRetainer = ldTmpRetainer + Convert.ToDouble(lrReader("TransactionInvBillAmt") - (ldtotTax + ldExptotTax))
                        End If
                    End If

                    ' Payments applied are counted only for the same numbered invoices; rows whose
                    ' number is blank or "0" are skipped.
                    Select Case lsInvNum
                        Case "", "0"
                            '*No value
                        Case Else
                            If Not IsDBNull(lrReader("TransactionPayAmtApplied")) Then ldtmpAmtPaid = ldtmpAmtPaid + CDbl(lrReader("TransactionPayAmtApplied"))
                    End Select


                    ' The component amounts below are summed for every returned row, whether or
                    ' not it has an invoice number, and each one includes its tax column when that
                    ' column is not null.
                    If Not IsDBNull(lrReader("ExtraAmount")) Then
                        ldExtraInvAmt = ldExtraInvAmt + lrReader("ExtraAmount")
                    End If

                    If Not IsDBNull(lrReader("ExtraTaxAmount")) Then
                        ldExtraInvAmt = ldExtraInvAmt + lrReader("ExtraTaxAmount")
                    End If

                    ' ldServiceAmt is the total of services billed, including tax. The extra
                    ' portion in ldExtraInvAmt is subtracted from it when the labels are filled.
                    If Not IsDBNull(lrReader("ServiceAmt")) Then
                        ldServiceAmt = ldServiceAmt + lrReader("ServiceAmt")
                    End If

                    If Not IsDBNull(lrReader("ServiceTaxAmt")) Then
                        ldServiceAmt = ldServiceAmt + lrReader("ServiceTaxAmt")
                    End If


                    If Not IsDBNull(lrReader("ExtraExpAmount")) Then
                        ldExtraExpAmt = ldExtraExpAmt + lrReader("ExtraExpAmount")
                    End If
                    If Not IsDBNull(lrReader("ExtraExpTaxAmount")) Then
                        ldExtraExpAmt = ldExtraExpAmt + lrReader("ExtraExpTaxAmount")
                    End If
                    If Not IsDBNull(lrReader("ExpAmt")) Then
                        ldExpAmt = ldExpAmt + lrReader("ExpAmt")
                    End If

                    If Not IsDBNull(lrReader("ExpTaxAmt")) Then
                        ldExpAmt = ldExpAmt + lrReader("ExpTaxAmt")
                    End If

                Loop

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrReader)
            End Try

            ldPayAmt = 0
            ' Retainer payments are those with PayRetainer = -1. They are reached through their
            ' link to the client's transactions and filtered on PayDate.
            lsSQL = "SELECT Payment.PayAmt,  TransactionTable.ProjectID "
            lsSQL = lsSQL & "FROM TransactionTable INNER JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            lsSQL = lsSQL & "WHERE (TransactionTable.ClientID = '" & txtCliID.Text.Trim.Replace("'", "''") & "') "
            lsSQL = lsSQL & "AND (Payment.PayRetainer=-1) "

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "AND Payment.PayDate BETWEEN '" & lsDate1 & "' AND "
                lsSQL = lsSQL & "'" & lsDate2 & "';"
            Else
                lsSQL = lsSQL & "AND Payment.PayDate BETWEEN #" & lsDate1 & "# AND "
                lsSQL = lsSQL & "#" & lsDate2 & "#;"
            End If
            Try
                lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                Do While lrReader.Read
                    If Not IsDBNull(lrReader("PayAmt")) Then
                        ' Each non-null retainer payment adds to ldtmpPayID, the retainer
                        ' received; the figures below for retainer available, retainer used and
                        ' amount owed all derive from it.
                        ldtmpPayID = ldtmpPayID + CDbl(lrReader("PayAmt"))
                        If Not IsDBNull(lrReader("ProjectID")) Then
                            If lrReader("ProjectID") = "{CLIENT RETAINER}" Then
                                ldPayAmt = ldPayAmt + CDbl(lrReader("PayAmt"))
                            End If
                        End If

                    End If
                Loop
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrReader)
            End Try

            '*Get Total Amount applied as Retainer
            lsSQL = "SELECT TransactionTable.InvRetainerAmtApplied "
            lsSQL = lsSQL & "From TransactionTable "
            lsSQL = lsSQL & "WHERE (TransactionTable.ClientID = '" & txtCliID.Text.Trim.Replace("'", "''") & "') "
            ' Only invoices with a nonzero retainer amount applied are read, filtered on
            ' InvoiceDate.
            lsSQL = lsSQL & "AND (TransactionTable.InvRetainerAmtApplied <> 0) "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "AND TransactionTable.InvoiceDate BETWEEN '" & lsDate1 & "' AND "
                lsSQL = lsSQL & "'" & lsDate2 & "';"
            Else
                lsSQL = lsSQL & "AND TransactionTable.InvoiceDate BETWEEN #" & lsDate1 & "# AND "
                lsSQL = lsSQL & "#" & lsDate2 & "#;"
            End If
            Try
                lrReader = gf_ExecuteReader(lsSQL, Session("cnGlobal"))
                Dim ldTotAmtInvRetainer As Double = 0.0
                Do While lrReader.Read


                    If Not IsDBNull(lrReader("InvRetainerAmtApplied")) Then
                        ldTotAmtInvRetainer = ldTotAmtInvRetainer + CDbl(lrReader("InvRetainerAmtApplied"))

                    End If
                Loop
                '*Get total of Retainer Amount available
                ldAmtLeft = ldtmpPayID - ldTotAmtInvRetainer
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(lrReader)
            End Try

            ldTotalClientDeposits = 0
            ' Deposits are this client's payments with PayMethod 'A' inside the range; an empty
            ' SUM result becomes "0" before the CDec conversion.
            lsSQL = "SELECT SUM(PayAmt) FROM Payment "
            lsSQL = lsSQL & "WHERE (PayMethod = 'A') AND (ClientID = '" & txtCliID.Text.Trim.Replace("'", "''") & "') "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "AND Payment.PayDate BETWEEN '" & lsDate1 & "' AND "
                lsSQL = lsSQL & "'" & lsDate2 & "';"
            Else
                lsSQL = lsSQL & "AND Payment.PayDate BETWEEN #" & lsDate1 & "# AND "
                lsSQL = lsSQL & "#" & lsDate2 & "#;"
            End If
            lsAmt = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            If lsAmt = "" Then
                lsAmt = "0"
            End If
            ldTotalClientDeposits = CDec(lsAmt)

            ' Cost totals are labor cost (TECostRate × aHours), expense cost (ELCost × units) and
            ' their sum.
            ldTotalUnbillableCost = ldNetLaborCostAmt + ldExtraLaborCostAmt
            ldTotExpCostAmt = ldNetExpCostAmt + ldReimbExpCostAmt
            ldTotalCostAmt = ldTotalUnbillableCost + ldTotExpCostAmt
            ' The billable total is the taxed billable labor, regular plus extra, plus every
            ' billable expense charge.
            ldTotalBillable = ldExtraLaborAmt + ldNetLaborBillAmt
            ldTotalAmountBillable = ldTotalBillable + ldExtraExpBillAmt
            ' Currency labels use the session's DecimalPlacesForAmounts for the number of digits
            ' after the decimal point.
            lblNetLaborCost.Text = FormatCurrency(CDec(ldNetLaborCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraLaborCost.Text = FormatCurrency(CDec(ldExtraLaborCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotLbrCostAmt.Text = FormatCurrency(CDec(ldNetLaborCostAmt) + CDec(ldExtraLaborCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExpCost.Text = FormatCurrency(CDec(ldNetExpCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraExpCost.Text = FormatCurrency(CDec(ldReimbExpCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotExpCostAmt.Text = FormatCurrency(CDec(ldNetExpCostAmt) + CDec(ldReimbExpCostAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            ' Total cost is built from the two label texts parsed back with CDec, so it adds
            ' figures that were already rounded for display.
            lblTotalCost.Text = FormatCurrency(CDec(lblTotLbrCostAmt.Text) + CDec(lblTotExpCostAmt.Text), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblNetLaborBillAmt.Text = FormatCurrency(CDec(ldNetLaborBillAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraLaborAmt.Text = FormatCurrency(CDec(ldExtraLaborAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotLbrBillAmt.Text = FormatCurrency(CDec(ldNetLaborBillAmt) + CDec(ldExtraLaborAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblNonReimbExpCost.Text = FormatCurrency(ldNonReimbExpCostAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblReimbExpCost.Text = FormatCurrency(ldReimbExpBillAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotExpBillAmt.Text = FormatCurrency(CDec(ldExtraExpBillAmt), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotAmtBillable.Text = FormatCurrency(CDec(ldTotalAmountBillable), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            '***
            ldAmtBilled = ldAmtBilled + (ldtmpPayID - ldAmtLeft)
            ' The billed total above and the pre-tax sum here both have the retainer used
            ' (received minus available) added. The net billed, pre-tax and owed labels subtract
            ' it again.
            ldTmpRetainer = ldTmpRetainer + (ldtmpPayID - ldAmtLeft)
            lbl_TotalSpents.Text = FormatCurrency(CDec(ldTotalSpents), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' When the aHours sum is zero or negative, the label keeps its reset value of "0.00".
            If ldaHours > 0 Then
                lblaHours.Text = FormatNumber(CDec(ldaHours), gs_BQNumberFormatInfo.NumberDecimalDigits)
            End If
            ' For example, 2000 billed on invoices plus 300 of retainer used gives 2300; this
            ' label subtracts the 300 again and shows 2000.
            lblNetAmtBilled.Text = FormatCurrency(CDec(ldAmtBilled) - (CDec(ldtmpPayID) - CDec(ldAmtLeft)), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotAmtPaid.Text = FormatCurrency(CDec(ldtmpAmtPaid), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblRetainerPaid.Text = FormatCurrency(CDec(ldtmpPayID), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblRetainerAvail.Text = FormatCurrency(ldAmtLeft, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblRetainerUsed.Text = FormatCurrency(CDec(ldtmpPayID) - CDec(ldAmtLeft), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            ' A digits argument of -1 makes FormatCurrency use the regional default rather than
            ' the session setting. The value is the invoices' pre-tax total, because the retainer
            ' used that was added above is taken away here.
            lblPreTaxBilled.Text = FormatCurrency(ldTmpRetainer - (CDec(ldtmpPayID) - CDec(ldAmtLeft)), -1)
            ' Owed is billed minus payments applied minus retainer used: with 2300, 1500 and 300
            ' the label shows 500.
            lblTotalAmtOwed.Text = FormatCurrency(CDec(ldAmtBilled) - CDec(ldtmpAmtPaid) - (ldtmpPayID - ldAmtLeft), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' Regular services billed is total services with tax minus the extra portion: 1100 −
            ' 200 shows 900. Expenses are split the same way below.
            lblServicesBilled.Text = FormatCurrency(ldServiceAmt - ldExtraInvAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraServicesBilled.Text = FormatCurrency(ldExtraInvAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotalServicesBilled.Text = FormatCurrency(ldServiceAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExpBilled.Text = FormatCurrency(ldExpAmt - ldExtraExpAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraExpBilled.Text = FormatCurrency(ldExtraExpAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotalExpBilled.Text = FormatCurrency(ldExpAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotalBilled.Text = FormatCurrency(ldServiceAmt + ldExpAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            ' This reads the net billed and retainer-available labels back as numbers, adds the
            ' retainer used and subtracts client deposits. For example, 2000 + (1000 − 700) − 100
            ' = 2200.
            lblTotAmtBilled.Text = FormatCurrency(CDec(lblNetAmtBilled.Text) + (CDec(ldtmpPayID) - CDec(lblRetainerAvail.Text)) - ldTotalClientDeposits, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            '*
            '* Unbilled total the same part as net billed
            '*
            lblServicesUnbilled.Text = FormatCurrency(ldServicesUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            ' The service figures are taxed labor from time entries flagged unbilled; the expense
            ' figures are charge amounts with no tax added.
            lblExtraServicesUnbilled.Text = FormatCurrency(ldExtraServicesUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotalServicesUnbilled.Text = FormatCurrency(ldAmtUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            lblExpUnbilled.Text = FormatCurrency(ldExpUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblExtraExpUnbilled.Text = FormatCurrency(ldExtraExpUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))
            lblTotalExpUnbilled.Text = FormatCurrency(ldTotalExpUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))

            lblTotalUnbilled.Text = FormatCurrency(ldGrandTotalUnbilled, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")))


            ' This runs only after every label has been set; an exception in the outer Try skips
            ' it.
            fp_CopySessionVariables()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' gp_CloseReader runs once more on the last reader assigned, whether or not the outer
            ' Try succeeded.
            gp_CloseReader(lrReader)
        End Try

    End Sub


#End Region




End Class
