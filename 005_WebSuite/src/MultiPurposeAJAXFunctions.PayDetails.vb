' Answers AJAX requests for pay details, PTO hours, project allocations and fee schedules, writing
' plain text straight to the response. Each handler reads its inputs from the request and queries
' the database through the session's shared connection. The session's "gs_DataProvider" value
' decides whether JET (Access) or SQL Server syntax is used for date literals, GUIDs, rounding and
' string joins. The pay-details handler gathers several figures in a fixed order into two parallel
' lists for the caller to split. The allocation handler keeps its result table in session instead
' of returning it.
Imports System.Web

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

#Region "PRIVATE/USER-DEFINED METHODS"

    ''' <summary>
    ''' Builds a field-name list ending in commas and a matching value list ending in colons, in the
    ''' fixed order AHRate, DToBill, DToPAY, DFWToPAY, RetAvlable, AvgInvValue, and writes them
    ''' joined by "###". Any exception is caught and ignored, and because output is only written at
    ''' the end, a failure writes nothing at all.
    ''' </summary>
    Private Sub fp_CalculateAvgValuesForPayDetails()
        Try
            Dim lDBConnection As OleDb.OleDbConnection
            Dim objDataTable As DataTable
            Dim lsSQL, lsDecPlaces As String
            Dim Date1_InvDate, strInvNum, l_Project_ID, lsTrans_interID As String
            Dim l_Client_ID, lPayDate As String
            Dim l_ProjectAmount As String
            Dim l_amount As Double
            Dim lAvgDateToPay, lAvgDateToBill As Long
            Dim l_AVG_Value As String
            Dim lAvgField As String
            Dim lDL_Payments As BQWS_Payments.DL_Payments
            Dim lPayments As BQENUMS.BL_Payments
            Dim l_Retainer_SQl As String
            Dim lsRet As String

            lsSQL = ""
            ' Format mask for the JET FORMAT call: "0.00" using the current culture's currency
            ' decimal separator.
            lsDecPlaces = "0.00".Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
            Date1_InvDate = Request.Params("InvDate")
            lsTrans_interID = Request.Params("TransactionID")
            strInvNum = Request.Params("InvNum")
            l_Project_ID = Request.Params("ProjectID")
            l_Client_ID = Request.Params("ClientID")
            Dim pIsJoint As String = Request.Params("pIsJointInv")

            lsSQL = "SELECT "
            ' DaysToBill adds up the days from each time entry's date to the invoice date. Later
            ' it is divided by TECount to give the average. SQL Server takes the date in quotes,
            ' while JET takes it between # marks.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = lsSQL & "Sum(DateDiff(day, TimeEntry.TEDate,'" & mdlGProc.MakeUSDATE(CDate(Date1_InvDate), False) & "')) AS DaysToBill"
            Else
                lsSQL = lsSQL & "Sum(DateDiff('d', TimeEntry.TEDate,#" & mdlGProc.MakeUSDATE(CDate(Date1_InvDate), False) & "#)) AS DaysToBill"
            End If
            lsSQL = lsSQL & ",Count(*) AS TECount,Sum(TimeEntry.aHours) AS Hrs, "
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' Each entry's amount is WUD times hours times bill rate, rounded to
                    ' gs_DecimalPlacesForRates before it is summed.
                    lsSQL = lsSQL & "SUM(ROUND(CAST((TimeEntry.WUD)*TimeEntry.TEHours*"
                    lsSQL = lsSQL & "TimeEntry.TEBillRate AS DECIMAL(14,4))," & gs_DecimalPlacesForRates & ")) AS ServiceAmt"
                Case Else
                    'JET rates are already rounded using CURRENCY data type.
                    lsSQL = lsSQL & "SUM(FORMAT((TimeEntry.WUD)*TimeEntry.TEHours*"
                    lsSQL = lsSQL & "TimeEntry.TEBillRate,'" & lsDecPlaces & "')) AS ServiceAmt"
            End Select
            lsSQL = lsSQL & " FROM TimeEntry "
            ' "-1" marks a joint invoice, which takes time entries from every transaction carrying
            ' this invoice number. Otherwise only the single transaction is used. On JET the id
            ' must parse as a GUID, and if it does not, the exception ends the method with no
            ' output.
            If pIsJoint = "-1" Then
                lsSQL = lsSQL & " WHERE TransactionID IN(SELECT TransactionID From TransactionTable Where TransactionTable.TransactionInvNum='" & Replace(strInvNum, "'", "''") & "') "
            Else
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsSQL = lsSQL & " WHERE TransactionID = '{" & Replace(lsTrans_interID, "'", "''") & "}';"
                Else
                    lsSQL = lsSQL & " WHERE TransactionID = {guid {" & Guid.Parse(lsTrans_interID).ToString("D") & "}};"
                End If


            End If
            l_AVG_Value = String.Empty
            lAvgField = String.Empty
            lDBConnection = Session("cnGlobal")
            objDataTable = mdlGDataAccess.gf_GetDataTable2(lDBConnection, lsSQL, True)
            Session("cnGlobal") = lDBConnection
            lAvgDateToBill = 0
            ' The average hourly rate is ServiceAmt / Hrs, so 900 over 12 hours gives 75 formatted
            ' as currency. Null totals or zero hours give 0 instead of dividing.
            If objDataTable.Rows.Count > 0 AndAlso objDataTable.Rows(0).Item("TECount") > 0 Then ' Calculating AVG Date To Bill
                If IsDBNull(objDataTable.Rows(0).Item("ServiceAmt")) = False AndAlso IsDBNull(objDataTable.Rows(0).Item("Hrs")) = False Then
                    If objDataTable.Rows(0).Item("Hrs") > 0 Then
                        lAvgField = "AHRate,"
                        l_AVG_Value = FormatCurrency((objDataTable.Rows(0).Item("ServiceAmt") / objDataTable.Rows(0).Item("Hrs")).ToString, gs_DecimalPlacesForRates) & ":"
                    Else
                        lAvgField = "AHRate,"
                        l_AVG_Value = FormatCurrency("0", gs_DecimalPlacesForRates) & ":"
                    End If
                Else
                    lAvgField = "AHRate,"
                    l_AVG_Value = FormatCurrency("0", gs_DecimalPlacesForRates) & ":"
                End If
                If Not IsDBNull(Date1_InvDate) Then
                    If IsDBNull(objDataTable.Rows(0).Item("DaysToBill")) = False Then
                        If IsDBNull(objDataTable.Rows(0).Item("TECount")) = False AndAlso objDataTable.Rows(0).Item("TECount") > 0 Then
                            ' CLng rounds half to even, so DaysToBill 30 over TECount 4 is 7.5,
                            ' which becomes 8 days.
                            lAvgDateToBill = CLng(objDataTable.Rows(0).Item("DaysToBill") / objDataTable.Rows(0).Item("TECount"))
                            lAvgField = lAvgField & "DToBill,"
                            l_AVG_Value = l_AVG_Value & lAvgDateToBill.ToString & " days:"
                        Else
                            lAvgField = lAvgField & "DToBill,"
                            l_AVG_Value = l_AVG_Value & "0 days:"
                        End If

                    Else
                        lAvgField = lAvgField & "DToBill,"
                        l_AVG_Value = l_AVG_Value & "0 days:"
                    End If
                Else
                    lAvgField = lAvgField & "DToBill,"
                    l_AVG_Value = l_AVG_Value & "0 days:"
                End If
            Else
                ' With no time entries, both the rate and the days-to-bill are reported as zero.
                lAvgField = "AHRate,"
                l_AVG_Value = l_AVG_Value & FormatCurrency("0", gs_DecimalPlacesForRates) & ":"

                lAvgField = lAvgField & "DToBill,"
                l_AVG_Value = l_AVG_Value & "0 days:"
            End If

            lAvgDateToPay = 0
            ' Caclculating AVG Date to Pay
            ' Query used to obtains the Date when the invoice was Paid.
            lsSQL = "SELECT Max(PayDate) As PayDate from Payment WHERE PayId IN("
            ' JET and other providers are both given "IS NOT Null" for the same filter.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQL = lsSQL & "SELECT PayID FROM " & _
                    " TransactionTable " & _
                    " WHERE TransactionTable.TransactionInvNum = '" & Replace(strInvNum, "'", "''") & "' " & _
                    " AND PayID IS NOT Null)"
            Else
                lsSQL = lsSQL & "SELECT PayID FROM " & _
                    " TransactionTable " & _
                    " WHERE TransactionTable.TransactionInvNum = '" & Replace(strInvNum, "'", "''") & "' " & _
                    " AND PayID IS NOT Null)"
            End If

            lPayDate = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            ' Days to pay is the pay date minus the invoice date, so 1 March to 31 March gives 30.
            ' When there is no payment, "Un Paid" is shown and lAvgDateToPay stays 0.
            If lPayDate <> "" Then
                lAvgDateToPay = DateDiff(DateInterval.Day, CDate(Date1_InvDate), CDate(lPayDate))
                lAvgField = lAvgField & "DToPAY,"
                l_AVG_Value = l_AVG_Value & lAvgDateToPay.ToString & " days:"
            Else
                lAvgField = lAvgField & "DToPAY,"
                l_AVG_Value = l_AVG_Value & "Un Paid:"
            End If

            lAvgField = lAvgField & "DFWToPAY,"
            ' Total days from work to payment is days-to-bill plus days-to-pay, for example 8 + 30
            ' = 38. An unpaid invoice adds 0.
            l_AVG_Value = l_AVG_Value & (lAvgDateToBill + lAvgDateToPay).ToString & " days:"

            lDL_Payments = New BQWS_Payments.DL_Payments(Session("cnGlobal"), False)
            lPayments = New BQENUMS.BL_Payments(Session("cnGlobal"), False)

            ' Query that calculate the retainer only for this project.
            l_Retainer_SQl = "SELECT  Sum(TransactionPayAmtApplied) AS RetPaid "
            l_Retainer_SQl = l_Retainer_SQl & " From TransactionTable "
            l_Retainer_SQl = l_Retainer_SQl & " WHERE TransactionTable.TransactionInvNum = '0' GROUP BY TransactionTable.ProjectID"
            l_Retainer_SQl = l_Retainer_SQl & " HAVING (((TransactionTable.ProjectID)= '" & Replace(l_Project_ID, "'", "''") & "'))"
            lsRet = gf_ExecuteQueryScalar(l_Retainer_SQl, Session("cnGlobal"))
            ' If the project has no retainer rows, the result is 0 so the CDbl below does not
            ' fail.
            If lsRet = "" Then
                lsRet = 0
            End If

            lPayments.ProjectID = l_Project_ID
            ' Available retainer is the retainer received minus the project's applied retainer
            ' minus gf_GetPPRetainerApplied, for example 1000 - 600 - 100 = 300.
            l_ProjectAmount = CDbl(lsRet) - lPayments.ProjectRetainerApplied - Convert.ToDouble(gf_GetPPRetainerApplied(lPayments.ProjectID))
            If l_ProjectAmount <> "" Then
                lAvgField = lAvgField & "RetAvlable,"
                l_AVG_Value = l_AVG_Value & FormatCurrency(l_ProjectAmount, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ":"
            Else
                lAvgField = lAvgField & "RetAvlable,"
                l_AVG_Value = l_AVG_Value & FormatCurrency("0", CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ":"
            End If

            ' Average unpaid invoice value for the client. The inner query groups unpaid,
            ' non-draft, non-late-fee transactions by invoice number, adding each invoice's bill
            ' amount and retainer applied. The outer query totals those amounts and counts the
            ' invoices, so invoices of 200 and 400 give an average of 300.
            lsSQL = "SELECT SUM(u.cAmount) AS cAmount,COUNT(*) As InvCount  from ("
            lsSQL = lsSQL & " SELECT  SUM(TransactionTable.TransactionInvBillAmt+InvRetainerAmtApplied) AS cAmount,MAX(ClientID) AS Client,TransactionInvNum from TransactionTable "
            lsSQL = lsSQL & " WHERE TransactionTable.ClientID='" & Replace(l_Client_ID, "'", "''") & "' AND TransactionTable.PayID IS NULL AND IsDraft=0 AND isLateFeeInvoice=0 "
            lsSQL = lsSQL & " Group by TransactionInvNum ) u  group by Client;"
            lDBConnection = Session("cnGlobal")
            objDataTable = mdlGDataAccess.gf_GetDataTable2(lDBConnection, lsSQL, True)
            Session("cnGlobal") = lDBConnection

            If objDataTable.Rows.Count > 0 AndAlso objDataTable.Rows(0).Item("InvCount") > 0 Then
                ' A null total leaves l_amount at 0, so the average becomes 0.
                If Not IsDBNull(objDataTable.Rows(0).Item("cAmount")) Then
                    l_amount = CDbl(objDataTable.Rows(0).Item("cAmount"))
                End If

                lAvgField = lAvgField & "AvgInvValue,"
                l_AVG_Value = l_AVG_Value & FormatCurrency(l_amount / objDataTable.Rows(0).Item("InvCount"), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ":"
            Else
                lAvgField = lAvgField & "AvgInvValue,"
                l_AVG_Value = l_AVG_Value & FormatCurrency("0", CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ":"
            End If
            objDataTable.Dispose()
            ' The caller splits the output on "###", then splits each half on its separator to
            ' pair field names with values by position.
            Response.Write(lAvgField & "###" & l_AVG_Value)
        Catch lEr As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Writes the employee's standard day hours times the number of weekdays from dateFrom to
    ''' dateTo, counting both ends. One Monday-to-Friday week at 7.5 hours writes 37.5. If dateFrom
    ''' is after dateTo the loop never runs and 0 is written.
    ''' </summary>
    Protected Sub getPTOHours()
        If Request.QueryString("employeeID").Trim <> "" Then
            Dim Ret As String = 0
            Dim strSQLQry As String = "SELECT SUM(StandardDayHours) FROM Employee WHERE EmployeeID='" & Replace(Request.QueryString("employeeID").Trim, "'", "''") & "'"

            Ret = gf_ExecuteQueryScalar(strSQLQry, Session("CnGlobal"))

            If Ret.Trim = String.Empty Then
                Ret = "0"
            End If
            ' An employee with no value, or zero, is treated as working 8 hours a day.
            If Convert.ToDouble(Ret) = 0 Then
                Ret = "8"
            End If
            ' Each date arrives as three parts separated by "$", passed to gf_ConvertDateToString
            ' in the order received.
            Dim sDateFromArray As Array = Request.QueryString("dateFrom").ToString.Trim.Split("$")
            Dim sDateToArray As Array = Request.QueryString("dateTo").ToString.Trim.Split("$")

            Dim dDateFrom As Date = CDate(gf_ConvertDateToString(sDateFromArray(0), sDateFromArray(1), sDateFromArray(2)))
            Dim dDateTo As Date = CDate(gf_ConvertDateToString(sDateToArray(0), sDateToArray(1), sDateToArray(2)))
            Dim i As Long = 0

            Do While dDateFrom.Date <= dDateTo.Date
                If dDateFrom.DayOfWeek <> DayOfWeek.Saturday AndAlso dDateFrom.DayOfWeek <> DayOfWeek.Sunday Then
                    i += 1
                End If
                dDateFrom = dDateFrom.AddDays(1)
            Loop

            Response.Write(i * Convert.ToDouble(Ret))

        Else
            Response.Write("0")
        End If
    End Sub

    ''' <summary>
    ''' Stores the allocated-projects table in session for later requests and writes only
    ''' "SessionUpdated" as an acknowledgement.
    ''' </summary>
    Protected Sub GetProjectsWithAllocation()
        Dim strSQLQry As String
        Dim oDT As DataTable

        strSQLQry = ProjectsWithAllocationSQL()

        oDT = gf_GetDataTable(CType(Session("CnGlobal"), OleDb.OleDbConnection), strSQLQry, 1, 50, 1000, True)

        Session("ProjectsWithAllocation") = oDT

        Response.Write("SessionUpdated")
    End Sub

    ''' <summary>One row per project with allocation rows, as "ProjectID |. ProjectName".</summary>
    Friend Shared Function ProjectsWithAllocationSQL() As String
        Dim strSQLQry As String
        ' JET joins strings with &, and SQL Server uses +. The DISTINCT subquery keeps one row per
        ' project however many employee allocation rows it has.
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
            strSQLQry = "SELECT allocProj.ProjectID & ' |. ' & Project.ProjectName AS ID FROM Project INNER JOIN ( SELECT DISTINCT ProjectID FROM EmployeeProjectData) allocProj ON Project.ProjectID = allocProj.ProjectID "
        Else
            strSQLQry = "SELECT allocProj.ProjectID + ' |. ' + Project.ProjectName AS ID FROM Project INNER JOIN ( SELECT DISTINCT ProjectID FROM EmployeeProjectData) allocProj ON Project.ProjectID = allocProj.ProjectID "
        End If
        Return strSQLQry
    End Function

    ''' <summary>
    ''' Writes "true" if the employee has at least one FeeScheduleDetail row with a non-null
    ''' FSDirectMulti. An empty or zero count writes "false".
    ''' </summary>
    Protected Sub getFeeScheduleDetail()
        Dim Ret As String = 0

        Ret = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM FeeScheduleDetail WHERE EmployeeID='" & Replace(Request.QueryString("employeeID").Trim, "'", "''") & "' AND FSDirectMulti IS NOT NULL", Session("CnGlobal"))

        If Ret.Trim = String.Empty Or Ret.Trim = "0" Then
            Ret = "false"
        Else
            Ret = "true"
        End If

        Response.Write(Ret)

    End Sub

#End Region

End Class
