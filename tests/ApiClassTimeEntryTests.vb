Imports Xunit
Imports BQWCFAPIClass.BQTimeEntry

' The service library's time entry rules: the overtime split and the choice of bill and cost rates,
' with no hours logged before (the database, a closed port on this machine, can't be reached).
Public Class ApiClassTimeEntryTests

    ''' <summary>
    ''' Builds a one-row table from alternating name/value pairs, for example ("A", 1.0, "B", "x")
    ''' gives Double column A and String column B. An odd count would read past the array at pairs(i
    ''' + 1).
    ''' </summary>
    Private Shared Function OneRow(ByVal ParamArray pairs() As Object) As DataTable
        Dim dt As New DataTable
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ' A DBNull value has no useful type, so its column is Object and can still hold the
            ' null.
            dt.Columns.Add(CStr(pairs(i)), If(pairs(i + 1) Is DBNull.Value, GetType(Object), pairs(i + 1).GetType()))
        Next
        Dim dr As DataRow = dt.NewRow()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            dr(CStr(pairs(i))) = pairs(i + 1)
        Next
        dt.Rows.Add(dr)
        Return dt
    End Function

    <Fact>
    Public Sub HoursPastTheDayLimitAreOvertimeUnlessTheActivityIsLeave()
        Dim calc As New CalculateCompTimeOverTime(ApiClassWorkFlowTests.Unreachable(), DataBaseType.SQL)
        ' With 8 standard day hours, 10 logged hours split into 8 regular and 2 extra hours, and
        ' the entry is flagged as overtime.
        calc.EmployeeDataTable = OneRow("EmployeeID", "E1", "StandardDayHours", 8.0, "StandardHours", 0.0, "CompTimeHours", 0.0, "AutoOTCheck", True, "CompTimeFreq", 1)
        calc.TimeEntryDate = #3/7/2017#
        calc.aHours = 10
        calc.CalculateOverTimeCompTime()
        Assert.True(calc.IsOTEntry)
        Assert.Equal(8.0, calc.aHours)
        Assert.Equal(2.0, calc.ExtraHours)

        Dim leave As New CalculateCompTimeOverTime(ApiClassWorkFlowTests.Unreachable(), DataBaseType.SQL)
        leave.EmployeeDataTable = OneRow("EmployeeID", "E1", "StandardDayHours", 8.0, "StandardHours", 0.0, "CompTimeHours", 0.0, "AutoOTCheck", True, "CompTimeFreq", 1)
        ' With the leave flag set and a vacation activity, all 10 hours stay regular and none are
        ' extra.
        leave.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = True
        leave.ActivityCode = "GEN:VAC"
        leave.aHours = 10
        leave.CalculateOverTimeCompTime()
        Assert.False(leave.IsOTEntry)
        Assert.Equal(10.0, leave.aHours)
        Assert.Equal(0.0, leave.ExtraHours)
    End Sub

    ' One calculator splits each entry afresh; a blank activity is no leave; a semi-monthly
    ' employee's period is found in a day-first culture too.
    <Fact>
    Public Sub EachEntryIsSplitOnItsOwnInAnyCulture()
        ' The thread's culture is saved and put back in Finally, so later tests on this thread
        ' keep their own culture.
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim calc As New CalculateCompTimeOverTime(ApiClassWorkFlowTests.Unreachable(), DataBaseType.SQL)
            calc.EmployeeDataTable = OneRow("EmployeeID", "E1", "StandardDayHours", 8.0, "StandardHours", 0.0, "CompTimeHours", 0.0, "AutoOTCheck", True, "CompTimeFreq", CInt(CompTimeFrequency.SemiMonthly))
            calc.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = True
            ' A VB date literal is always month/day/year, so this is 20 March whatever the
            ' culture. Under en-GB, the period lookup must not misread it.
            calc.TimeEntryDate = #3/20/2017#
            calc.aHours = 10
            calc.CalculateOverTimeCompTime()
            Assert.True(calc.IsOTEntry)
            Assert.Equal(2.0, calc.ExtraHours)

            ' The same calculator is reused after the 8/2 split: 4 hours come back whole with no
            ' overtime flag, so nothing from the first call carries over.
            calc.aHours = 4
            calc.CalculateOverTimeCompTime()
            Assert.False(calc.IsOTEntry)
            Assert.Equal(4.0, calc.aHours)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub RatesComeFromTheActivityThenTheEmployee()
        ' ACRateSwitch -1 lets the activity's rates count. The null retainer and fee schedule
        ' columns leave no other source.
        Dim project As DataTable = OneRow("ProjectID", "P1", "calc_RetainerPaid", DBNull.Value, "ProjectRetainApply", DBNull.Value,
                                          "FSID", DBNull.Value, "FSID2", DBNull.Value, "ACRateSwitch", -1)
        Dim employee As DataTable = OneRow("EmployeeID", "E1", "EmpBillRate", 100.0, "EmpCostRate", 40.0, "EmpOTBillRate", 130.0, "EmpOTCostRate", 60.0, "OverHeadFactor", 1.25)
        Dim bill As Double, cost As Double

        Dim rates As New RatesForTimeEntry(ApiClassWorkFlowTests.Unreachable()) With {.ProjectTable = project, .EmployeeTable = employee,
            .ActivityTable = OneRow("ActivityID", "A1", "AC_BillRate", 0.0, "AC_CostRate", 0.0, "OTBR", 150.0)}
        rates.GetRates(bill, cost)
        Assert.Equal(100.0, bill)
        Assert.Equal(50.0, cost)

        Dim overtime As New RatesForTimeEntry(ApiClassWorkFlowTests.Unreachable()) With {.ProjectTable = project, .EmployeeTable = employee, .IsOverTime = True,
            .ActivityTable = OneRow("ActivityID", "A1", "AC_BillRate", 0.0, "AC_CostRate", 0.0, "OTBR", 150.0)}
        overtime.GetRates(bill, cost)
        Assert.Equal(150.0, bill)
        Assert.Equal(75.0, cost)

        ' With ACRateSwitch 0, the activity's 90/30 are passed over, and the employee's 100 and 40
        ' × 1.25 = 50 apply.
        project.Rows(0)("ACRateSwitch") = 0
        Dim employeeOnly As New RatesForTimeEntry(ApiClassWorkFlowTests.Unreachable()) With {.ProjectTable = project, .EmployeeTable = employee,
            .ActivityTable = OneRow("ActivityID", "A1", "AC_BillRate", 90.0, "AC_CostRate", 30.0, "OTBR", 150.0)}
        employeeOnly.GetRates(bill, cost)
        Assert.Equal(100.0, bill)
        Assert.Equal(50.0, cost)
    End Sub

    <Fact>
    Public Sub SqlValuesTakeTheServersFormInAnyCulture()
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma and dates day-first. The SQL values must still come
        ' out with a point and month-first.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("12.5", BQWCFAPIClass.mdlGlobal.gf_AppendSQLInsertString("12.5", "Number"))
            ' An empty guid becomes NULL, and a single quote is doubled inside the literal.
            Assert.Equal("NULL", BQWCFAPIClass.mdlGlobal.gf_AppendSQLInsertString("", "guid"))
            Assert.Equal("Memo = 'O''Neil'", BQWCFAPIClass.mdlGlobal.gf_AppendSQLUpdateString("Memo", "O'Neil"))
            Assert.Matches("^lastUpdated = '\d{1,2}/\d{1,2}/\d{4} \d\d:\d\d:\d\d'$", BQWCFAPIClass.clsGlobalProc.AppendSQLUpdateString("lastUpdated", CStr(Now), "Date"))
            ' The month and day are not padded, and 2:05:09 PM becomes the 24-hour 14:05:09.
            Assert.Equal("3/7/2017 14:05:09", BQWCFAPIClass.mdlGlobal.MakeUSDATE(#3/7/2017 2:05:09 PM#, True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

End Class
