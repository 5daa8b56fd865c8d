' Builds a calendar grid of allocated work by employee: one parent row per employee and one child
' row per employee, project and activity, each with one column per week or month period. The mode
' drop-down picks the source table, and the method then builds a parent query and a child query in
' either SQL Server or Jet syntax. Both queries run through the shared connection held in session.
' When amounts are shown, each child row's columns are scaled by a looked-up bill rate, and each
' parent's columns are rebuilt as the sums of its children. Rows with no scheduled and no actual
' figures are removed, the two tables are linked in fds_Allocation, the parent table is bound to
' gridCalview, and any table copied for this run is dropped.
Imports System.Data.OleDb
Imports BQAccounting2017
Imports BQTimeLock2017Netx64

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    ''' <summary>
    ''' Fills the calendar grid for the period that contains the date in txtPeriodIncluding. It
    ''' depends on fields shared with the rest of the page. fi_NumberofIntervals fixes how many
    ''' period columns are built. NumberOfWorkingDays feeds the Smart View weekly formula.
    ''' fdt_ParentTable, fdt_ChildTable and fds_Allocation carry the results through to binding. Any
    ''' exception raised along the way ends in the outer Catch, which hands it to
    ''' gp_LogExceptionHandler.
    ''' </summary>
    Private Sub fp_fillCalViewByEmployee()

        ' Declared outside the Try so that the Catch block can still see which table this run
        ' copied and drop it.
        Dim ls_ParentTable As String = ""
        Try
            fp_GetDefaults()

            Dim ls_RContdt As String
            Dim StartDate As Date
            Dim EndDate As Date
            Dim ls_DateFilter As String
            ls_RContdt = txtPeriodIncluding.Text.Trim
            ' If the text is empty or not a date, fp_GetDateFilter is never called. StartDate then
            ' keeps Date's default value of 1 January of year 1, and every column below is built
            ' from that value.
            If ls_RContdt <> "" Then
                If IsDate(ls_RContdt) = True Then
                    ls_DateFilter = fp_GetDateFilter(CDate(ls_RContdt), StartDate, EndDate, True)
                End If
            End If

            ' The shared field fs_FromDateString gets the period start as default date text, and
            ' the next call replaces it with the form MakeUSDate returns.
            fs_FromDateString = CStr(StartDate)
            '01/29/09, added as per TT2532

            fs_FromDateString = MakeUSDate(fs_FromDateString, False)


            Dim ls_DateInterval As String
            ' The interval text is passed to fp_FillDateRangeArrays with StartDate. It also picks
            ' the SQL formulas below: "Week" (compared in upper case) selects the weekly fields,
            ' and any other value takes the month branch.
            ls_DateInterval = ddInterval.SelectedItem.Text


            ' A VB array bound is the upper index, so each array holds fi_NumberofIntervals + 1
            ' elements. Every loop here reads indices 1 to fi_NumberofIntervals, so element 0 is
            ' not used by this method. Column i covers ls_aColStartAt(i) through ls_aColStopAt(i),
            ' and every SQL comparison treats both ends as inclusive.
            Dim ls_aColStartAt(fi_NumberofIntervals) As String
            Dim ls_aColStopAt(fi_NumberofIntervals) As String
            Dim lst_dayofweek As Short
            ' Converts the configured first weekday into the number that SQL Server's SET
            ' DATEFIRST takes, where 1 is Monday and 7 is Sunday. A value of 1 becomes 7 and any
            ' other value drops by one, so 2 becomes 1 and 7 becomes 6. The result is written only
            ' into SQL Server batches.
            lst_dayofweek = CShort(gf_GetDefaultWeekBeginDay())
            If lst_dayofweek = 1 Then
                lst_dayofweek = 7
            Else
                lst_dayofweek = lst_dayofweek - 1
            End If
            ' The strings placed in both arrays are pasted straight into SQL between quotes or #
            ' signs. The year adjustment in each WHERE clause splits the first start on '/' and
            ' reads its third part as a number, so the text must be slash-separated with the year
            ' last.
            fp_FillDateRangeArrays(ls_aColStartAt, ls_aColStopAt, StartDate, ls_DateInterval, True)
            'Determine table name
            Dim ls_FilterString As String = ""
            Dim ls_FinalTable, ls_SQLString As String

            ' Start Week View reads EmployeeProjectData in place and counts each row's Units in
            ' the column that holds its StartDate. Smart View copies a whole source into a new
            ' table for this run. Every other mode uses the week or month detail source, which is
            ' copied into a run table only under Jet.
            If ddMode.SelectedItem.Value = "Start Week View" Then
                ls_ParentTable = "EmployeeProjectData"
            ElseIf ddMode.SelectedItem.Value = "Smart View" Then
                ' Now.Ticks gives the copied table a name distinct to this run. The table is
                ' dropped at the end of the method, or in the Catch block if something fails.
                ls_ParentTable = "EPDSmartFinal" & Now.Ticks
                If Me.ddInterval.SelectedItem.Text = "Week" Then
                    ' The SELECT INTO is not executed here. It stays at the front of ls_SQLString,
                    ' and the SQL Server parent query is appended after it, so the copy and the
                    ' parent select run as one batch at gf_GetDataTable2. The child query reads
                    ' the copied table, so it can only run after the parent query. SET DATEFIRST
                    ' holds for the whole batch, so any weekday arithmetic in the source uses the
                    ' configured first day.
                    ls_SQLString = "SET DATEFIRST " & lst_dayofweek & "; "
                    ls_SQLString = ls_SQLString & "SELECT * INTO " & ls_ParentTable & " FROM EPDSmartFinal"
                    ' This hint raises SQL Server's recursion limit for the statement from its
                    ' default of 100 to 10000. It only matters if the source is built on a
                    ' recursive common table expression.
                    ls_SQLString = ls_SQLString & " OPTION (maxrecursion 10000);"
                Else
                    ls_SQLString = "SET DATEFIRST " & lst_dayofweek & "; "
                    ' The monthly source is EPDMonthSmartFinal, but the copy still carries the
                    ' EPDSmartFinal prefix that the Catch block uses to recognise and drop it.
                    ls_SQLString = ls_SQLString & "SELECT * INTO " & ls_ParentTable & " FROM EPDMonthSmartFinal "
                    ls_SQLString = ls_SQLString & " OPTION (maxrecursion 10000);"
                End If
            Else
                ' Under Jet the detail source is copied into a run table right away. Under SQL
                ' Server the week or month detail source is named directly, so no table is created
                ' and none needs dropping.
                If Session("gs_DataProvider").ToUpper = "JET" Then
                    Dim ls_DetailTempTable As String
                    ls_DetailTempTable = "EPDDetails" & Now.Ticks
                    If Me.ddInterval.SelectedItem.Text = "Week" Then
                        ' SELECT INTO creates the run table with the source's columns and rows in
                        ' a single statement.
                        ls_SQLString = "SELECT * INTO " & ls_DetailTempTable & " FROM EPDWeekDetails;"
                    Else
                        ls_SQLString = "SELECT * INTO " & ls_DetailTempTable & "  FROM EPDMonthDetails;"


                    End If
                    ' Runs immediately, unlike the Smart View copy, because the Jet parent query
                    ' below starts a new string instead of appending to this one.
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString)
                    ls_ParentTable = ls_DetailTempTable
                Else
                    If Me.ddInterval.SelectedItem.Text = "Week" Then
                        ls_ParentTable = "EPDWeekDetails"
                    Else
                        ls_ParentTable = "EPDMonthDetails"
                    End If
                End If
            End If
            Dim li_Interval As Integer
            Dim ls_Selection As String
            Dim ls_SumSelect As String
            Dim ls_GroupSelect As String
            ' Builds four expression strings used by both queries. With three intervals in an
            ' hours view, ls_GroupSelect becomes "MyCOL1 + MyCOL2 + MyCOL3", the parent's total
            ' and its non-zero filter. ls_FinalTable becomes "MYCOL1 AS WEEK1, MYCOL2 AS WEEK2,
            ' MYCOL3 AS WEEK3", the parent's output columns. ls_SumSelect and ls_Selection play
            ' the same two roles in the child query. fi_NumberofIntervals must be at least 1, or
            ' these strings stay unset and the SQL built from them is incomplete.
            For li_Interval = 1 To fi_NumberofIntervals
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    If li_Interval = 1 Then
                        ' In amount views the child expressions multiply each column by
                        ' SFSBillRate. Both inner selects set SFSBillRate to the constant 1, so
                        ' the SQL still returns plain quantities. The real rates are applied in
                        ' .NET after the child table has been read, and the parent expressions
                        ' never use SFSBillRate.
                        ls_SumSelect = "MYCOL" & li_Interval & " *SFSBillRate"
                        ls_Selection = " MYCOL" & li_Interval & "*SFSBillRate AS WEEK" & li_Interval
                        ls_GroupSelect = "MYCOL" & li_Interval & ""
                        ls_FinalTable = "MYCOL" & li_Interval & " AS WEEK" & li_Interval
                    Else
                        ls_SumSelect = ls_SumSelect & " + MYCOL" & li_Interval & "*SFSBillRate"
                        ls_Selection = ls_Selection & ", MYCOL" & li_Interval & "*SFSBillRate AS WEEK" & li_Interval
                        ls_GroupSelect = ls_GroupSelect & " + MyCOL" & li_Interval
                        ls_FinalTable = ls_FinalTable & ", MYCOL" & li_Interval & " AS WEEK" & li_Interval
                    End If
                Else
                    If li_Interval = 1 Then
                        ls_SumSelect = " MyCOL" & li_Interval
                        ls_Selection = "  MYCOL" & li_Interval & " AS WEEK" & li_Interval
                        ls_GroupSelect = "MyCOL" & li_Interval
                        ls_FinalTable = " MYCOL" & li_Interval & " AS WEEK" & li_Interval
                    Else
                        ls_SumSelect = ls_SumSelect & " + MyCOL" & li_Interval
                        ls_Selection = ls_Selection & ",MYCOL" & li_Interval & " AS WEEK" & li_Interval
                        ls_GroupSelect = ls_GroupSelect & " + MyCOL" & li_Interval
                        ls_FinalTable = ls_FinalTable & ", MYCOL" & li_Interval & " AS WEEK" & li_Interval
                    End If
                End If
            Next
            Session("gs_DataProvider").ToUpper()
            Session("gs_DataProvider").ToUpper()
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' SQL Server reads the chosen source directly by name, and EmpProjdata in the FROM
                ' clause below is its alias.
                ls_FilterString = ls_ParentTable
                ' An unset string concatenates as empty text in VB, so in Start Week and detail
                ' modes the parent query starts here. In Smart View it follows the SELECT INTO
                ' batch. The join to Employee is a LEFT JOIN, so an ID with no Employee record
                ' keeps the ID itself as title and name.
                ls_SQLString = ls_SQLString & "SELECT EmpData.EmployeeID AS ID,(CASE WHEN EmpTitle IS NULL THEN EmpData.EmployeeID ELSE EmpTitle END) AS EmpTitle,  "
                ls_SQLString = ls_SQLString & "ISNULL(EmpFName+ ' ' +EmpLName,EmpData.EmployeeID) AS EmpName,"
                ls_SQLString = ls_SQLString & "StandardHours,[Actual Hours], "
                ls_SQLString = ls_SQLString & "IsItemGroup, IsEmployeeGroup,"
                ls_SQLString = ls_SQLString & ls_GroupSelect & " AS SchHours, "
                ls_SQLString = ls_SQLString & ls_FinalTable & " FROM "
                ' The inner select groups source rows by employee. The joined time total repeats
                ' on every source row of that employee, and summing it would multiply it by the
                ' row count, so MAX returns it once. For the group flags, MIN gives the smallest
                ' value among the employee's rows, which is -1 if any row carries -1.
                ls_SQLString = ls_SQLString & "(Select EmpProjdata.EmployeeID,MAX(ISnull(actHrs,0)) AS [Actual Hours],1 AS SFSBillRate,  "
                ls_SQLString = ls_SQLString & "MIN(EmpProjdata.IsItemGroup) as IsItemGroup, MIN(EmpProjdata.IsEmployeeGroup) as IsEmployeeGroup, " & vbTab
                For li_Interval = 1 To fi_NumberofIntervals
                    If ddMode.SelectedItem.Value = "Start Week View" Then
                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            ' Start Week View puts a row's whole Units value into the one column
                            ' whose range holds its StartDate. In amount views the * 1.00 makes
                            ' the sum come back as a decimal instead of an integer.
                            ls_SQLString = ls_SQLString & "SUM(CASE WHEN StartDate>='" & ls_aColStartAt(li_Interval) & "' AND StartDate<='" & ls_aColStopAt(li_Interval) & "'  THEN  Units*1.00  ELSE 0  END)   as MYCOL" & li_Interval
                        Else
                            ls_SQLString = ls_SQLString & "SUM(CASE WHEN StartDate>='" & ls_aColStartAt(li_Interval) & "' AND StartDate<='" & ls_aColStopAt(li_Interval) & "'  THEN  Units ELSE 0  END)   as MYCOL" & li_Interval
                        End If
                    ElseIf ddMode.SelectedItem.Value = "Smart View" Then
                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ' Each Smart View row spans ActualStartDate to ActualEndDate. For
                                ' each column, the nested CASE gives 0 if the span misses the
                                ' column, the first-period figure if the span starts inside it,
                                ' the last-period figure if it ends inside it, and a full period
                                ' otherwise. Example with weekly columns Jan 1-7, 8-14, 15-21 and
                                ' 22-28 and a span of Jan 3 to Jan 24: column 1 gets W1Hours,
                                ' columns 2 and 3 get the full-week value, and column 4 gets
                                ' W3Hours.
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W1Hours*1.00 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W3Hours*1.00 ELSE "
                                ' NumberOfWorkingDays is a value on the page that is written into
                                ' the SQL as a literal, so only HoursPerDay varies by row. With 5
                                ' days and HoursPerDay of 8, each full week contributes 40.
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay*1.00 ELSE 0 END END END END)) AS MYCOL" & li_Interval
                            Else ' MONTH view
                                ' The monthly form tests the same cases in the same order. It
                                ' takes the full-month figure from M2Hours instead of multiplying
                                ' a day count.
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M1Hours*1.00 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M3Hours*1.00 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN M2Hours*1.00 ELSE 0 END END END END)) AS MYCOL" & li_Interval
                            End If
                        Else ''VIEW IS IN HOURS
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ' The hours form of the weekly Smart View formula, without the
                                ' decimal conversion.
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay ELSE 0 END END END END)) AS MYCOL" & li_Interval
                            Else ' MONTH view
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN M2Hours ELSE 0 END END END END)) AS MYCOL" & li_Interval

                            End If
                        End If
                    Else 'not smart view

                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ' Detail rows split an allocation into three parts: a first
                                ' segment (the Week1 fields), a middle span of WeeksWeek2 weeks,
                                ' and a last segment (the Week3 fields). The first and last
                                ' segments count only in a column that fully contains their dates.
                                ' The middle hours are spread evenly, so HoursWeek2 of 120 over
                                ' WeeksWeek2 of 3 puts 40 in each column inside the middle span.
                                ' The WeeksWeek2 > 0 test keeps the division from running with a
                                ' zero divisor.
                                ls_SQLString = ls_SQLString & "SUM((CASE WHEN Week1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek1*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN Week3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek3*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                                ls_SQLString = ls_SQLString & "(CASE WHEN Week2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Week2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN (HoursWeek2/WeeksWeek2)*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "ELSE 0 END))"
                                ls_SQLString = ls_SQLString & "AS MYCol" & li_Interval
                            Else
                                ' The same split by month: Month1 and Month3 segments must lie
                                ' wholly inside a column, and HoursMonth2 is divided evenly over
                                ' MonthsMonth2 whenever that count is above zero.
                                ls_SQLString = ls_SQLString & "SUM((CASE WHEN Month1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth1*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN Month3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth3*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                                ls_SQLString = ls_SQLString & "(CASE WHEN Month2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Month2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN (HoursMonth2/MonthsMonth2)*1.00 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "ELSE 0 END))"
                                ls_SQLString = ls_SQLString & "AS MYCol" & li_Interval
                            End If
                        Else
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ls_SQLString = ls_SQLString & "SUM((CASE WHEN Week1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek1 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN Week3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek3 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                                ls_SQLString = ls_SQLString & "(CASE WHEN Week2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Week2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek2/WeeksWeek2 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "ELSE 0 END))"
                                ls_SQLString = ls_SQLString & "AS MYCol" & li_Interval
                            Else
                                ls_SQLString = ls_SQLString & "SUM((CASE WHEN Month1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth1 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN Month3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth3 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                                ls_SQLString = ls_SQLString & "(CASE WHEN Month2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Month2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth2/MonthsMonth2 ELSE 0 END)"
                                ls_SQLString = ls_SQLString & "ELSE 0 END))"
                                ls_SQLString = ls_SQLString & "AS MYCol" & li_Interval
                            End If
                        End If
                    End If
                    ' Columns are separated by commas and the last one is followed by a space, so
                    ' the FROM text appended next lands on valid SQL.
                    If li_Interval < fi_NumberofIntervals Then
                        ls_SQLString = ls_SQLString & ", "
                    Else
                        ls_SQLString = ls_SQLString & " "
                    End If
                Next


                ' Each source row is left-joined to its employee's actual total. A row with no
                ' time entries keeps a null actHrs, which ISNULL above turns into 0.
                ls_SQLString = ls_SQLString & "FROM " & ls_FilterString & "  EmpProjdata  LEFT JOIN "
                ls_SQLString = ls_SQLString & "(SELECT EMPLOYEEID,"
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ' The actual total covers time entries from the start of the first column to the
                ' end of the last, both inclusive. Amount views total TEHOURS * TEBillRate * WUD;
                ' hour views total aHOURS.
                ls_SQLString = ls_SQLString & "FROM TIMEENTRY WHERE TEDATE>='" & ls_aColStartAt(1) & "' "
                ls_SQLString = ls_SQLString & "AND TEDATE<='" & ls_aColStopAt(fi_NumberofIntervals) & "'  GROUP BY EmployeeID  "
                ' The second half of the UNION ALL credits each person's time to every employee
                ' group they belong to, under the group's EGID. A parent row whose ID is a group
                ' therefore also finds an actual total in the join.
                ls_SQLString = ls_SQLString & "UNION ALL "
                ls_SQLString = ls_SQLString & " SELECT EG.EGID as EmployeeID, "
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM EmployeeGroupDetail EG "
                ls_SQLString = ls_SQLString & "INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>='" & ls_aColStartAt(1) & "' "
                ls_SQLString = ls_SQLString & "AND TEDATE<='" & ls_aColStopAt(fi_NumberofIntervals) & "' GROUP BY EGID  "
                ls_SQLString = ls_SQLString & " ) TE "
                ls_SQLString = ls_SQLString & "ON EmpProjdata.EmployeeID=TE.EmployeeID "

                ' IsExpense = 0 leaves out expense rows. The lower bound reads the third '/' part
                ' of the first column's start as the year and replaces that number with the year
                ' minus one. Allocations that start up to a year before the grid can then still
                ' spread hours into its columns. For 03/02/2009 the bound becomes 03/02/2008.
                ls_SQLString = ls_SQLString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>='" & ls_aColStartAt(1).Replace(CInt(ls_aColStartAt(1).Split("/")(2)), CInt(ls_aColStartAt(1).Split("/")(2)) - 1) & "' AND StartDate<='" & ls_aColStopAt(fi_NumberofIntervals) & "')"

                ' Grouping by employee alone gives one parent row per ID. The LEFT JOIN to
                ' Employee supplies names and status, and IDs with no Employee record, such as
                ' groups, pass the status test through E.Status IS NULL.
                ls_SQLString = ls_SQLString & " Group BY EmpProjdata.EmployeeID) EmpData "
                ls_SQLString = ls_SQLString & "Left JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID  "
                ' Drops employees whose scheduled total across all columns is zero. Actual hours
                ' are not tested here, so time entries alone do not create a parent row from this
                ' query.
                ls_SQLString = ls_SQLString & "WHERE " & ls_GroupSelect & " <>0 AND  "
                ls_SQLString = ls_SQLString & "(E.Status='Active' OR E.Status IS NULL)"
            Else
                ' Under Jet the source is wrapped in a derived table that adds three fields to
                ' each row. EID is, for an employee group (IsEmployeeGroup = -1, Jet's True), the
                ' first member found in EmployeeGroupDetail. AID is, for an item group, the first
                ' activity found in ActivityGroupDetail. BillRate comes from the matching fee
                ' schedule rate, or else from the employee's EmpBillRate. This subquery then
                ' stands in the FROM clause where a table name would go.
                ls_FilterString = "(SELECT (IIF ( MAINFSR.BillRate IS NULL , E2.EmpRate , MAINFSR.BillRate )) AS BillRate,E2.* FROM"

                ls_FilterString = ls_FilterString & " (SELECT E.*, EMP.EmpRate,(IIF ( E.IsEmployeeGroup = -1 , (SELECT TOP 1 EmployeeID "
                ls_FilterString = ls_FilterString & " FROM EmployeeGroupDetail WHERE EGID=E.EmployeeID) , E.EmployeeID )) AS EID,(IIF ( E.IsItemGroup = -1 , "
                ls_FilterString = ls_FilterString & " (SELECT TOP 1 ActivityID FROM ActivityGroupDetail WHERE AGID=E.ID) , E.ID )) AS AID FROM " & ls_ParentTable & " E "
                ls_FilterString = ls_FilterString & " LEFT JOIN (SELECT Employee.EmpBillRate AS EmpRate, Employee.EmployeeID FROM EMPLOYEE) EMP ON E.EmployeeID=EMP.EmployeeID"
                ' FeeScheduleRates is narrowed to one priority level per project, fee schedule,
                ' employee and activity. FSR2 finds the lowest PriorityNumber for each such
                ' combination, and the inner join keeps only the rate rows that carry it. If two
                ' rows share that lowest number, both are kept.
                ls_FilterString = ls_FilterString & " ) E2 LEFT JOIN ( SELECT FSR.* FROM FeeScheduleRates FSR INNER JOIN (SELECT [ProjectID],[FSID],[calcEmployeeID],"
                ls_FilterString = ls_FilterString & " [calcActivityID],MIN([PriorityNumber]) as PNumber FROM [FeeScheduleRates]    group by  ProjectID  ,[FSID],"
                ls_FilterString = ls_FilterString & " [calcEmployeeID] ,[calcActivityID]) FSR2 ON FSR.ProjectID = FSR2.ProjectID AND FSR.FSID = FSR2.FSID AND"
                ls_FilterString = ls_FilterString & "  FSR.[calcEmployeeID]=FSR2.[calcEmployeeID] AND FSR.[calcActivityID]=FSR2.[calcActivityID] "
                ' The match uses the derived EID and AID, so a group row is priced as its first
                ' member and first activity. Rows with no match get a null rate and fall back to
                ' the employee rate.
                ls_FilterString = ls_FilterString & " AND FSR.PriorityNumber = FSR2.PNumber) MAINFSR ON  E2.ProjectID=MAINFSR.ProjectID AND "
                ls_FilterString = ls_FilterString & " e2.eid = mainfsr.calcemployeeid and e2.aid = mainfsr.calcactivityid )"


                ' The Jet parent query mirrors the SQL Server one. It uses IIF and ISNULL() in
                ' place of CASE and the two-argument ISNULL, and it wraps dates in # signs, which
                ' Jet reads as date literals. It starts a fresh string, so nothing built during
                ' mode selection is carried into it.
                ls_SQLString = "SELECT  EmpData.EmployeeID AS ID,IIF(ISNull(EmpTitle), EmpData.EmployeeID,EmpTitle) AS EmpTitle,"
                ls_SQLString = ls_SQLString & "IIF(ISNULL(EmpFName),EmpData.EmployeeID,EmpFName+' ' +EmpLName) AS EmpName,StandardHours,[Actual Hours],"
                ls_SQLString = ls_SQLString & "IsItemGroup, IsEmployeeGroup, "
                ls_SQLString = ls_SQLString & ls_GroupSelect & " AS SchHours, "
                ls_SQLString = ls_SQLString & ls_FinalTable & " FROM "
                ls_SQLString = ls_SQLString & "(Select EmpProjData.EmployeeID,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],1 AS SFSBillRate,  "
                ls_SQLString = ls_SQLString & "MIN(EmpProjData.IsItemGroup) as IsItemGroup, MIN(EmpProjData.IsEmployeeGroup) as IsEmployeeGroup, "
                For li_Interval = 1 To fi_NumberofIntervals
                    If ddMode.SelectedItem.Value = "Start Week View" Then
                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            ls_SQLString = ls_SQLString & "SUM(IIF ( StartDate>=#" & ls_aColStartAt(li_Interval) & "# AND StartDate<= #" & ls_aColStopAt(li_Interval) & "#  ,  Units*1.00  , 0  ))   as MYCOL" & li_Interval
                        Else
                            ls_SQLString = ls_SQLString & "SUM(IIF ( StartDate>=#" & ls_aColStartAt(li_Interval) & "# AND StartDate<= #" & ls_aColStopAt(li_Interval) & "#  ,  Units  , 0  ))   as MYCOL" & li_Interval
                        End If
                    Else 'NOT START WEEK VIEW
                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ls_SQLString = ls_SQLString & "SUM((IIF ( Week1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek1*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF ( Week3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek3*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF (  WeeksWeek2 > 0 ,"
                                ls_SQLString = ls_SQLString & "(IIF ( Week2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Week2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , (HoursWeek2/WeeksWeek2)*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & ", 0 )))"
                                ls_SQLString = ls_SQLString & " AS MyCol" & li_Interval
                            Else ' MONTH view
                                ls_SQLString = ls_SQLString & "SUM((IIF ( Month1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth1*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF ( Month3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth3*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF (  MonthsMonth2 > 0 ,"
                                ls_SQLString = ls_SQLString & "(IIF ( Month2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Month2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , (HoursMonth2/MonthsMonth2)*1.00 , 0 ))"
                                ls_SQLString = ls_SQLString & ", 0 )))"
                                ls_SQLString = ls_SQLString & " AS MyCol" & li_Interval
                            End If
                        Else
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ls_SQLString = ls_SQLString & "SUM((IIF ( Week1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek1 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF ( Week3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek3 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF (  WeeksWeek2 > 0 ,"
                                ls_SQLString = ls_SQLString & "(IIF ( Week2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Week2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek2/WeeksWeek2 , 0 ))"
                                ls_SQLString = ls_SQLString & ", 0 )))"
                                ls_SQLString = ls_SQLString & " AS MyCol" & li_Interval
                            Else
                                ls_SQLString = ls_SQLString & "SUM((IIF ( Month1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth1 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF ( Month3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth3 , 0 ))"
                                ls_SQLString = ls_SQLString & "+ (IIF (  MonthsMonth2 > 0 ,"
                                ls_SQLString = ls_SQLString & "(IIF ( Month2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Month2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth2/MonthsMonth2 , 0 ))"
                                ls_SQLString = ls_SQLString & ", 0 )))"
                                ls_SQLString = ls_SQLString & " AS MyCol" & li_Interval
                            End If

                        End If
                    End If

                    If li_Interval < fi_NumberofIntervals Then
                        ls_SQLString = ls_SQLString & ", "
                    Else
                        ls_SQLString = ls_SQLString & " "
                    End If
                Next

                ls_SQLString = ls_SQLString & "FROM  " & ls_FilterString & "  EmpProjData   LEFT JOIN "
                ls_SQLString = ls_SQLString & "(SELECT EMPLOYEEID,"
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM TIMEENTRY WHERE TEDATE>=#" & ls_aColStartAt(1) & "# "
                ls_SQLString = ls_SQLString & "AND TEDATE<=#" & ls_aColStopAt(fi_NumberofIntervals) & "#  GROUP BY EmployeeID  "
                ls_SQLString = ls_SQLString & "UNION ALL "
                ls_SQLString = ls_SQLString & " SELECT EG.EGID as EmployeeID,"
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM EmployeeGroupDetail EG "
                ls_SQLString = ls_SQLString & "INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>=#" & ls_aColStartAt(1) & "# "
                ls_SQLString = ls_SQLString & "AND TEDATE<=#" & ls_aColStopAt(fi_NumberofIntervals) & "# GROUP BY EGID  "
                ls_SQLString = ls_SQLString & " ) TE "
                ls_SQLString = ls_SQLString & "ON EmpProjData.EmployeeID=TE.EmployeeID "

                ' The same one-year-earlier lower bound as in the SQL Server query, here as a Jet
                ' date literal.
                ls_SQLString = ls_SQLString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>=#" & ls_aColStartAt(1).Replace(CInt(ls_aColStartAt(1).Split("/")(2)), CInt(ls_aColStartAt(1).Split("/")(2)) - 1) & "# " & " AND StartDate<=#" & ls_aColStopAt(fi_NumberofIntervals) & "# )"
                ls_SQLString = ls_SQLString & "Group BY EmpProjData.EmployeeID) EmpData "
                ls_SQLString = ls_SQLString & "LEFT JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID  "
                ls_SQLString = ls_SQLString & "WHERE " & ls_GroupSelect & " <>0 AND  "
                ls_SQLString = ls_SQLString & "(E.Status='Active' OR E.Status IS NULL)"
            End If


            'Employee Control constraint 
            If ViewState("Allocate_Allow_Access_To_ All_Emp") = False Then
                ' Unless the page allows access to all employees, parent rows are limited to the
                ' logged-in user's own ID. Both sides are upper-cased so case does not matter:
                ' UPPER for SQL Server and UCASE for Jet. Single quotes in the ID are doubled so
                ' the value stays inside its string literal.
                If Session("gs_DataProvider").ToUpper = "SQL" Then
                    ls_SQLString += " AND UPPER(EmpData.EmployeeID) = '" & Session("gs_UserID").ToUpper.Replace("'", "''") & "'"
                Else
                    ls_SQLString += " AND UCASE(EmpData.EmployeeID) = '" & Session("gs_UserID").ToUpper.Replace("'", "''") & "'"
                End If
            End If

            ' Runs the parent query, preceded in SQL Server Smart View by the SELECT INTO, and
            ' keeps the result in the shared fdt_ParentTable.
            fdt_ParentTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString, False)


            If Session("gs_DataProvider").ToUpper = "SQL" Then

                ' The child query is a new batch, so SET DATEFIRST is stated again. In Smart View
                ' it reads the table created by the parent batch.
                ls_SQLString = "SET DATEFIRST " & lst_dayofweek & "; "
                ls_SQLString = ls_SQLString & "SELECT AD.* FROM (("
                ls_SQLString = ls_SQLString & "SELECT "
                ' Each child row is one employee, project and activity. Name and ProjectID both
                ' carry the project, EID carries the employee and is the key back to the parent's
                ' ID, ID carries the activity, and EmployeeTitle holds the activity's description.
                ls_SQLString = ls_SQLString & " ProjectID AS Name,EmpData.EmployeeID AS EID,ProjectID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours], IsItemGroup, IsEmployeeGroup, "
                ls_SQLString = ls_SQLString & ls_SumSelect & " AS SchHours,"
                ls_SQLString = ls_SQLString & ls_Selection & " FROM "
                ls_SQLString = ls_SQLString & " ((Select  "
                ls_SQLString = ls_SQLString & " EmpProjdata.ProjectID,EmpProjdata.EmployeeID ,EmpProjdata.ID , MAX(ISNULL(actHrs,0)) AS [Actual Hours],1 AS SFSBillRate, SUM(Units) as SchHours, "
                For li_Interval = 1 To fi_NumberofIntervals
                    If ddMode.SelectedItem.Value = "Start Week View" Then
                        ' Unlike in the parent query, the child's Start Week View columns are
                        ' never multiplied by 1.00, whether the view shows hours or amounts.
                        ls_SQLString = ls_SQLString & "SUM(CASE WHEN StartDate>='" & ls_aColStartAt(li_Interval) & "' AND StartDate<='" & ls_aColStopAt(li_Interval) & "'  THEN  Units  ELSE 0  END)   as MYCOL" & li_Interval

                    ElseIf ddMode.SelectedItem.Value = "Smart View" Then
                        If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay ELSE 0 END END END END)) AS MYCOL" & li_Interval
                            Else ' MONTH view
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN M2Hours ELSE 0 END END END END)) AS MYCOL" & li_Interval

                            End If
                        Else ''VIEW IS IN HOURS

                            If ls_DateInterval.ToUpper = "WEEK" Then
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN W3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay ELSE 0 END END END END)) AS MYCOL" & li_Interval
                            Else ' MONTH view
                                ls_SQLString = ls_SQLString & " SUM((CASE WHEN (ActualStartDate > '" & ls_aColStopAt(li_Interval) & "' OR ActualEndDate< '" & ls_aColStartAt(li_Interval) & "') THEN 0 ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualStartDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualStartDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M1Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate >= '" & ls_aColStartAt(li_Interval) & "' AND ActualEndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN M3Hours ELSE "
                                ls_SQLString = ls_SQLString & " CASE WHEN ActualEndDate > '" & ls_aColStartAt(li_Interval) & "' THEN M2Hours ELSE 0 END END END END)) AS MYCOL" & li_Interval

                            End If


                        End If
                    Else 'not smart view

                        ' The detail child columns use the same segment formulas for hours and
                        ' amounts; rates are applied after the table is read.
                        If ls_DateInterval.ToUpper = "WEEK" Then
                            ls_SQLString = ls_SQLString & "SUM((CASE WHEN Week1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek1 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "+ (CASE WHEN Week3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Week3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek3 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                            ls_SQLString = ls_SQLString & "(CASE WHEN Week2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Week2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN HoursWeek2/WeeksWeek2 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "ELSE 0 END))"
                            ls_SQLString = ls_SQLString & "AS MyCol" & li_Interval
                        Else
                            ls_SQLString = ls_SQLString & "SUM((CASE WHEN Month1StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month1EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth1 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "+ (CASE WHEN Month3StartDate >= '" & ls_aColStartAt(li_Interval) & "' AND Month3EndDate <= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth3 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                            ls_SQLString = ls_SQLString & "(CASE WHEN Month2StartDate <= '" & ls_aColStartAt(li_Interval) & "' AND Month2EndDate >= '" & ls_aColStopAt(li_Interval) & "' THEN HoursMonth2/MonthsMonth2 ELSE 0 END)"
                            ls_SQLString = ls_SQLString & "ELSE 0 END))"
                            ls_SQLString = ls_SQLString & "AS MYCol" & li_Interval
                        End If
                    End If


                    If li_Interval < fi_NumberofIntervals Then
                        ls_SQLString = ls_SQLString & ", "
                    Else
                        ls_SQLString = ls_SQLString & " "
                    End If
                Next
                ' The group flags are taken again with MIN because this select is grouped per
                ' employee, project and activity.
                ls_SQLString = ls_SQLString & " ,Min(IsEmployeeGroup) as IsEmployeeGroup, Min(IsItemGroup) as IsItemGroup  FROM " & ls_FilterString & "  EmpProjData   LEFT JOIN "
                ' Here the actual total is grouped by employee, project and activity, and the join
                ' below matches on all three. Each child row therefore gets only the time booked
                ' to its own project and activity.
                ls_SQLString = ls_SQLString & "(SELECT EMPLOYEEID,ProjectID, ActivityID, "
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM TIMEENTRY WHERE TEDATE>='" & ls_aColStartAt(1) & "' "
                ls_SQLString = ls_SQLString & "AND TEDATE<='" & ls_aColStopAt(fi_NumberofIntervals) & "' GROUP BY EmployeeID,ProjectID,ActivityID  "
                ls_SQLString = ls_SQLString & "UNION ALL "
                ls_SQLString = ls_SQLString & " SELECT EG.EGID as EmployeeID,ProjectID,ActivityID,"
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs  "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM EmployeeGroupDetail EG "
                ls_SQLString = ls_SQLString & "INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>='" & ls_aColStartAt(1) & "' "
                ls_SQLString = ls_SQLString & "AND TEDATE<='" & ls_aColStopAt(fi_NumberofIntervals) & "' GROUP BY EGID,ProjectID,ActivityID  "
                ls_SQLString = ls_SQLString & " ) TE "
                ls_SQLString = ls_SQLString & "ON EmpProjdata.EmployeeID=TE.EmployeeID AND te.ActivityID=EmpProjdata.id " & " AND EmpProjdata.ProjectID=TE.ProjectID "

                ls_SQLString = ls_SQLString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>='" & ls_aColStartAt(1).Replace(CInt(ls_aColStartAt(1).Split("/")(2)), CInt(ls_aColStartAt(1).Split("/")(2)) - 1) & "'  AND StartDate<='" & ls_aColStopAt(fi_NumberofIntervals) & "' )"

                ls_SQLString = ls_SQLString & "Group BY EmpProjdata.EmployeeID,EmpProjdata.ProjectID,EmpProjdata.ID) EmpData "
                ' The LEFT JOIN keeps rows whose activity has no Activity record; their
                ' EmployeeTitle is then null.
                ls_SQLString = ls_SQLString & "LEFT JOIN Activity A ON A.ActivityID=EmpData.ID)  "
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "LEFT JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID "
                End If
                ' Child rows whose scheduled total is zero across every column are dropped.
                ls_SQLString = ls_SQLString & "WHERE " & ls_SumSelect & " <>0 "
                ' The inner join to Project removes child rows whose project has no Project
                ' record, and gives the security filters below a Project table to test.
                ls_SQLString = ls_SQLString & ") AD INNER JOIN Project ON AD.Name = Project.ProjectID) "

                ' When security is on, the user is not SUPERVISOR and employee control is not
                ' granted, only projects listed for the user in EmployeeControl with ControlType 1
                ' are kept.
                If Session("Allocate_EmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ls_SQLString += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID").ToUpper.Replace("'", "''") & "') EC "
                    ls_SQLString += "ON Project.ProjectID = EC.ControlID "
                End If

                ' Without permission to view all projects, only projects whose EmployeeID is the
                ' logged-in user are kept. This filter and the one above act only on the child
                ' rows; parent rows are limited separately.
                If Session("Allocate_AllowViewAllProjects") = False Then
                    ls_SQLString = ls_SQLString & " WHERE  (Project.EmployeeID='" & Session("gs_UserID").ToUpper.Replace("'", "''") & "');"

                End If

            Else

                ' The Jet child query mirrors the SQL Server one, using IIF and # date literals
                ' and the same per-activity grouping and filters.
                ls_SQLString = "SELECT AD.* FROM (("
                ls_SQLString = ls_SQLString & "SELECT ProjectID AS Name,EmpData.EmployeeID AS EID,ProjectID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours], IsItemGroup, IsEmployeeGroup,   "
                ls_SQLString = ls_SQLString & ls_SumSelect & " AS SchHours, "
                ls_SQLString = ls_SQLString & ls_Selection & " FROM "
                ls_SQLString = ls_SQLString & " ((Select EmpProjData.ProjectID ,EmpProjData.EmployeeID,EmpProjData.ID, "
                ls_SQLString = ls_SQLString & "MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],1 AS SFSBillRate,"
                For li_Interval = 1 To fi_NumberofIntervals
                    If ddMode.SelectedItem.Text = "Start Week View" Then
                        ls_SQLString = ls_SQLString & "SUM(IIF ( StartDate>=#" & ls_aColStartAt(li_Interval) & "# AND StartDate<= #" & ls_aColStopAt(li_Interval) & "#  ,  Units  , 0  ))   as MYCOL" & li_Interval
                    Else
                        If ls_DateInterval.ToUpper = "WEEK" Then
                            ls_SQLString = ls_SQLString & "SUM((IIF ( Week1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek1 , 0 ))"
                            ls_SQLString = ls_SQLString & "+ (IIF ( Week3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Week3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek3 , 0 ))"
                            ls_SQLString = ls_SQLString & "+ (IIF (  WeeksWeek2 > 0 ,"
                            ls_SQLString = ls_SQLString & "(IIF ( Week2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Week2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , HoursWeek2/WeeksWeek2 , 0 ))"
                            ls_SQLString = ls_SQLString & ", 0 )))"
                            ls_SQLString = ls_SQLString & "AS MyCol" & li_Interval
                        Else
                            ls_SQLString = ls_SQLString & "SUM((IIF ( Month1StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month1EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth1 , 0 ))"
                            ls_SQLString = ls_SQLString & "+ (IIF ( Month3StartDate >= #" & ls_aColStartAt(li_Interval) & "# AND Month3EndDate <= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth3 , 0 ))"
                            ls_SQLString = ls_SQLString & "+ (IIF (  MonthsMonth2 > 0 ,"
                            ls_SQLString = ls_SQLString & "(IIF ( Month2StartDate <= #" & ls_aColStartAt(li_Interval) & "# AND Month2EndDate >= #" & ls_aColStopAt(li_Interval) & "# , HoursMonth2/MonthsMonth2 , 0 ))"
                            ls_SQLString = ls_SQLString & ", 0 )))"
                            ls_SQLString = ls_SQLString & "AS MyCol" & li_Interval
                        End If
                    End If

                    If li_Interval < fi_NumberofIntervals Then
                        ls_SQLString = ls_SQLString & ", "
                    Else
                        ls_SQLString = ls_SQLString & " "
                    End If
                Next
                ' ls_FilterString is the derived table built for the Jet parent query, aliased
                ' EmpProjData here, so child rows read the same EID, AID and BillRate fields.
                ls_SQLString = ls_SQLString & " ,Min(IsEmployeeGroup) as IsEmployeeGroup, Min(IsItemGroup) as IsItemGroup  FROM " & ls_FilterString & " AS EmpProjData    LEFT JOIN "
                ls_SQLString = ls_SQLString & "(SELECT EMPLOYEEID,ProjectID, ActivityID, "
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM TIMEENTRY WHERE TEDATE>=#" & ls_aColStartAt(1) & "# "
                ls_SQLString = ls_SQLString & "AND TEDATE<=#" & ls_aColStopAt(fi_NumberofIntervals) & "#  GROUP BY EmployeeID,ProjectID,ActivityID  "
                ls_SQLString = ls_SQLString & "UNION ALL "
                ls_SQLString = ls_SQLString & " SELECT EG.EGID as EmployeeID,ProjectID,ActivityID,"
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    ls_SQLString = ls_SQLString & "SUM(aHOURS) as ActHrs "
                End If
                ls_SQLString = ls_SQLString & "FROM EmployeeGroupDetail EG "
                ls_SQLString = ls_SQLString & "INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>=#" & ls_aColStartAt(1) & "# "
                ls_SQLString = ls_SQLString & "AND TEDATE<=#" & ls_aColStopAt(fi_NumberofIntervals) & "# GROUP BY EGID,ProjectID,ActivityID  "
                ls_SQLString = ls_SQLString & " ) TE "
                ls_SQLString = ls_SQLString & "ON EmpProjData.EmployeeID=TE.EmployeeID AND te.ActivityID=EmpProjData.id  "
                ls_SQLString = ls_SQLString & "AND EmpProjData.ProjectID=TE.ProjectID "

                ls_SQLString = ls_SQLString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>=#" & ls_aColStartAt(1).Replace(CInt(ls_aColStartAt(1).Split("/")(2)), CInt(ls_aColStartAt(1).Split("/")(2)) - 1) & "# " & " AND StartDate<=#" & ls_aColStopAt(fi_NumberofIntervals) & "# )"
                ls_SQLString = ls_SQLString & "Group BY EmpProjData.EmployeeID,EmpProjData.ProjectID,EmpProjData.ID)  EmpData  "
                ls_SQLString = ls_SQLString & "LEFT JOIN Activity A ON A.ActivityID=EmpData.ID)   "
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    ls_SQLString = ls_SQLString & "LEFT JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID "
                End If
                ls_SQLString = ls_SQLString & "WHERE " & ls_SumSelect & " <>0 "
                ls_SQLString = ls_SQLString & ") AD INNER JOIN Project ON AD.Name = Project.ProjectID) "

                If Session("Allocate_EmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    ls_SQLString += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Session("gs_UserID").ToUpper.Replace("'", "''") & "') EC "
                    ls_SQLString += "ON Project.ProjectID = EC.ControlID "
                End If


                If Session("Allocate_AllowViewAllProjects") = False Then
                    ls_SQLString = ls_SQLString & " WHERE  (Project.EmployeeID='" & Session("gs_UserID").ToUpper.Replace("'", "''") & "');"

                End If

            End If


            ' Keeps the child rows in the shared fdt_ChildTable. In SQL Server Smart View this
            ' must come after the parent query, because that query created the table read here.
            fdt_ChildTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLString, False)

            Try

                ' The SQL produced quantities with SFSBillRate fixed at 1. Here each child row's
                ' interval columns and SchHours are multiplied by its looked-up bill rate, and
                ' then each parent's columns are replaced by the sum of its children. An error
                ' here is passed on to the outer handler, which logs it.
                If ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    Dim ls_SumField As String
                    'loop through the child records rate and costrates - get the correct rates from a sub - then loop through the weeks and multiply each week by the rate
                    If Not fdt_ChildTable Is Nothing Then
                        Dim isItemGroup As Integer = 0
                        Dim isEmployeeGroup As Integer = 0
                        Dim billRate, costRate As Double

                        For li_Row As Integer = 0 To fdt_ChildTable.Rows.Count - 1

                            ' These flags come from the MIN in the SQL, so -1 means at least one
                            ' underlying row carried the group flag.
                            isItemGroup = fdt_ChildTable.Rows(li_Row)("isItemGroup")
                            isEmployeeGroup = fdt_ChildTable.Rows(li_Row)("isEmployeeGroup")
                            ' In VB, And binds tighter than Or, so this test reads as (both flags
                            ' -1) OrElse (flags differ). With flags of 0 or -1, every row carrying
                            ' any group flag goes to fp_getGroupRates, and only rows with both
                            ' flags 0 go to gp_GetCorrectRates.
                            If isItemGroup = -1 AndAlso isEmployeeGroup = -1 OrElse isItemGroup <> isEmployeeGroup Then
                                ' (since the child is an item group then neither of the activities for the employees can be checkedout so no point adding time)
                                ' Get the correct rate from the FeesheduleRates Table
                                fp_getGroupRates(fdt_ChildTable.Rows(li_Row)("EID"), fdt_ChildTable.Rows(li_Row)("ID"), fdt_ChildTable.Rows(li_Row)("ProjectID"), billRate)
                            Else '(calls a function to get the correct rates from the Feescheduler based on the passed in paramters and handles ObjectKey activities)
                                ' Plain rows get their bill rate from gp_GetCorrectRates, keyed on
                                ' the row's employee, activity and project.
                                gp_GetCorrectRates(fdt_ChildTable.Rows(li_Row)("EID"), fdt_ChildTable.Rows(li_Row)("ID"), fdt_ChildTable.Rows(li_Row)("ProjectID"), False, billRate, costRate, "", "", "", "", 0, -9999, -9999, -9999)
                            End If
                            'update the row now with the new bill rate
                            For li_column As Integer = 1 To fi_NumberofIntervals
                                ' When there is no exact match, DataTable column lookup by name
                                ' ignores case, so "Week1" finds the WEEK1 column produced by
                                ' ls_Selection. Example: a Week2 value of 16 with a bill rate of
                                ' 75 becomes 1200.
                                fdt_ChildTable.Rows(li_Row)("Week" & CStr(li_column)) = (Convert.ToDouble(fdt_ChildTable.Rows(li_Row)("Week" & CStr(li_column))) * billRate)
                            Next
                            ' SchHours is scaled by the same rate, so it stays equal to the sum of
                            ' the row's scaled columns.
                            fdt_ChildTable.Rows(li_Row)("SchHours") = (Convert.ToDouble(fdt_ChildTable.Rows(li_Row)("SchHours")) * billRate)
                        Next
                    End If
                    'now update the parent table

                    For Li_Loop As Integer = 0 To fdt_ParentTable.Rows.Count - 1
                        For col As Integer = 1 To fi_NumberofIntervals
                            ls_SumField = "Week" & CStr(col)
                            ' Each parent column becomes the sum of that column over the child
                            ' rows whose EID equals the parent's ID. Children holding 1200 and 300
                            ' in Week1 give the parent 1500. This replaces the unpriced quantities
                            ' that the parent query returned.
                            Dim dummy As Object = fdt_ChildTable.Compute("SUM(" & ls_SumField & ")", "EID ='" & fdt_ParentTable.Rows(Li_Loop)("ID") & "'")
                            fdt_ParentTable.Rows(Li_Loop)(ls_SumField) = Convert.ToDouble(dummy)
                        Next
                        ' The parent's SchHours is rebuilt the same way, from its children's
                        ' priced SchHours.
                        Dim dum As Object = fdt_ChildTable.Compute("SUM(SchHours)", "EID ='" & fdt_ParentTable.Rows(Li_Loop)("ID") & "'")
                        fdt_ParentTable.Rows(Li_Loop)("SchHours") = Convert.ToDouble(dum)
                    Next

                End If


            Catch ex As Exception
                Throw
            End Try


            ' Called with both tables after pricing and before the zero-row pruning below.
            fp_AddMissingRows(fdt_ParentTable, fdt_ChildTable, "Employee")
            'Need to delete records now where sced hours and actual hours =0
            If Not fdt_ParentTable Is Nothing Then
                For li_Loop As Integer = 0 To fdt_ParentTable.Rows.Count - 1
                    ' A parent row is removed only when both its scheduled total and its actual
                    ' total are zero. Delete on an unchanged row marks it deleted but leaves it in
                    ' Rows, so the indices this loop walks do not shift. The table's default view,
                    ' which the grid binds through, hides deleted rows.
                    If fdt_ParentTable.Rows(li_Loop)("SchHours") = 0 AndAlso fdt_ParentTable.Rows(li_Loop)("Actual Hours") = 0 Then
                        fdt_ParentTable.Rows(li_Loop).Delete()

                    End If

                Next
            End If
            If Not fdt_ChildTable Is Nothing Then
                For li_Loop As Integer = 0 To fdt_ChildTable.Rows.Count - 1
                    ' Child rows are pruned by the same both-zero rule, separately from their
                    ' parents.
                    If fdt_ChildTable.Rows(li_Loop)("SchHours") = 0 AndAlso fdt_ChildTable.Rows(li_Loop)("Actual Hours") = 0 Then
                        fdt_ChildTable.Rows(li_Loop).Delete()

                    End If

                Next
            End If


            ' The tables are added and linked only when both queries returned a table.
            If Not fdt_ParentTable Is Nothing AndAlso Not fdt_ChildTable Is Nothing Then

                fds_Allocation.Tables.Add(fdt_ParentTable)
                fds_Allocation.Tables.Add(fdt_ChildTable)
                With fds_Allocation
                    ' An existing relation with this name is removed first, because adding a
                    ' second relation with the same name raises an error.
                    If .Relations("fdt_ChildTable") Is Nothing Then
                    Else
                        .Relations.Remove("fdt_ChildTable")
                    End If
                    ' Links parent ID to child EID. It depends on the two tables being named
                    ' Table1 and Table2 inside fds_Allocation. Passing False skips creating
                    ' constraints, so a child whose EID has no parent row does not raise an error.
                    .Relations.Add("fdt_ChildTable", .Tables("Table1").Columns("ID"), .Tables("Table2").Columns("EID"), False)

                End With

            End If
            'Bind the first gridview with the dataset
            gridCalview.DataSource = Nothing
            ' Only the parent table is bound here; child rows are reached through the relation
            ' named fdt_ChildTable. Setting DataSource to Nothing first clears any earlier
            ' binding.
            gridCalview.DataSource = fds_Allocation.Tables("Table1")
            gridCalview.DataBind()
            'The following disposes the dataset  and datatables
            fds_Allocation.Dispose()
            ' DataBind has already run, so the tables are released after the grid has read them.
            fdt_ParentTable.Dispose()
            fdt_ChildTable.Dispose()
            'need to delete the temporary table now
            If Session("gs_DataProvider").ToUpper = "JET" AndAlso ls_ParentTable <> "EmployeeProjectData" Then
                ' Under Jet, any source other than EmployeeProjectData is a table copied for this
                ' run and is dropped. Under SQL Server only the Smart View copy exists; the week
                ' and month detail sources are read in place and kept.
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "Drop Table " & ls_ParentTable & ";")
            ElseIf ddMode.SelectedItem.Text = "Smart View" Then
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "Drop Table " & ls_ParentTable & ";")

            End If
        Catch ex As Exception
            ' Every error from the body, including any re-thrown from the pricing block, reaches
            ' this handler.
            gp_LogExceptionHandler(ex, False, "")
            ' A copied table of this run may still exist, so it is dropped here.
            If ls_ParentTable.StartsWith("EPDSmartFinal") OrElse ls_ParentTable.StartsWith("EPDDetails") Then
                Try
                    ' Runs inside its own Try, so an error from the drop does not escape this
                    ' Catch block.
                    gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), "Drop Table " & ls_ParentTable & ";")
                Catch
                    ' The table may not have been created.
                End Try
            End If

        End Try
    End Sub
End Class
End Namespace
