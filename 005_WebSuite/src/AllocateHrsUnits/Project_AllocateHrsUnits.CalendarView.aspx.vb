' Builds the calendar view of allocations grouped by project: a parent table with one row per
' project and a child table with one row per project, employee and activity, each with one column
' per date interval. The source rows come from a table or view picked by the view mode and data
' provider; some cases first copy a view into a table with a unique name, which the Finally block
' drops. The SQL text is built in two dialects: SQL Server with quoted dates and CASE, and Jet
' with #date# literals and IIF. In amount views the child values are multiplied in code by
' looked-up bill rates and summed back into the parent rows, and then both tables are linked and
' bound to gridCalview.
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

#Region " fp_fillCalViewByProject "

    ''' <summary>
    ''' Reads the period, interval, mode and view choices from the page controls, runs the parent
    ''' and child queries, and leaves the results in the member fields fdt_ParentTable,
    ''' fdt_ChildTable and fds_Allocation. Any error in the main path is logged by
    ''' gp_LogExceptionHandler and not raised, so on failure the caller gets no exception and the
    ''' grid keeps its earlier binding.
    ''' </summary>
    Private Sub fp_fillCalViewByProject()

        Dim s_MyCol As String
        Dim s_Col As String
        Dim ls_Col As String
        Dim s_QclFlds As String
        Dim s_MainQclFlds As String
        Dim ldt_FromDate As DateTime
        Dim ldt_ToDate As DateTime
        Dim s_FromDateFilter As String
        Dim s_DateString As String
        Dim sa_FromDate() As String
        Dim sa_ToDate() As String
        Dim i_WeekBeginDay As Short
        Dim ls_SourceTbl As String
        Dim ls_TempTable As String
        Dim s_SqlString As String
        Dim ls_ColumnName As String
        Dim ls_ColumnValue As Object
        Dim ld_StdCost As Double
        Dim li_i As Integer
        Dim li_j As Integer
        Dim li_k As Integer
        Dim li_l As Integer
        Dim li_n As Integer
        Dim li_IsItemgroup As Integer
        Dim li_IsEmployeegroup As Integer
        Dim ldec_BillRate As Double
        Try
            ' Runs before the period text is read and before fi_NumberofIntervals sizes the
            ' interval arrays below.
            fp_GetDefaults()
            s_FromDateFilter = Me.txtPeriodIncluding.Text.Trim
            ' If the period box is empty, or its text is not a date, fp_GetDateFilter is not
            ' called and ldt_FromDate keeps the default DateTime value, which then seeds both
            ' fs_FromDateString and the interval arrays.
            If s_FromDateFilter <> "" Then
                If IsDate(s_FromDateFilter) Then
                    s_DateString = Me.fp_GetDateFilter(CDate(s_FromDateFilter), ldt_FromDate, ldt_ToDate, True)
                End If
            End If
            ' fs_FromDateString is a member, so the period start, reformatted by MakeUSDATE, stays
            ' available after this method returns.
            Me.fs_FromDateString = CStr(ldt_FromDate)
            Me.fs_FromDateString = MakeUSDATE(CDate(Me.fs_FromDateString), False)
            ' The interval's display text. The query builders compare it upper-cased with "WEEK",
            ' so any other choice takes the month columns (M1Hours, Month1StartDate and so on).
            ls_Col = Me.ddInterval.SelectedItem.Text
            ' ReDim sets the upper bound to fi_NumberofIntervals, which gives N+1 slots. The
            ' queries read only indexes 1 through N, with index 1 as the first interval and index
            ' N as the last.
            ReDim sa_FromDate(Me.fi_NumberofIntervals)
            ReDim sa_ToDate(Me.fi_NumberofIntervals)
            ' SET DATEFIRST takes 1 for Monday through 7 for Sunday. The shift below turns 1 into
            ' 7 and any other value n into n-1. For example, 2 becomes 1 and 7 becomes 6.
            i_WeekBeginDay = CShort(gf_GetDefaultWeekBeginDay())
            If i_WeekBeginDay = 1 Then
                i_WeekBeginDay = 7
            Else
                i_WeekBeginDay = CShort(i_WeekBeginDay - 1)
            End If
            ' The two arrays are passed here and afterwards read as the interval bounds. The year
            ' shift further down needs each start string to split on "/" with the year as the
            ' third part.
            fp_FillDateRangeArrays(sa_FromDate, sa_ToDate, ldt_FromDate, ls_Col, True)
            ' On the SQL provider this becomes the source table name. On other providers it is
            ' replaced by a derived table that wraps the source with bill rates.
            ls_TempTable = ""
            ' Start Week View reads EmployeeProjectData in place for every provider, so the
            ' Finally block has nothing to drop for it.
            If Me.ddMode.SelectedItem.Text = "Start Week View" Then
                ls_SourceTbl = "EmployeeProjectData"
            ElseIf Me.ddMode.SelectedItem.Text = "Smart View" Then
                ' The Now.Ticks suffix gives each call its own table name, distinct from earlier
                ' calls. The table is created by SELECT INTO and is dropped in the Finally block
                ' because the mode is Smart View.
                ls_SourceTbl = "EPDSmartFinal" & Now.Ticks
                If Me.ddInterval.SelectedItem.Text = "Week" Then
                    ' DATEFIRST is set in the same batch as the copy, so any week or weekday logic
                    ' evaluated while the view is read uses the configured first day.
                    s_SqlString = "SET DATEFIRST " & i_WeekBeginDay & "; "
                    s_SqlString = s_SqlString & "SELECT * INTO " & ls_SourceTbl & " FROM EPDSmartFinal"
                    ' The hint raises SQL Server's recursion limit for this statement from its
                    ' default of 100 levels to 10000.
                    s_SqlString = s_SqlString & " OPTION (maxrecursion 10000);"
                Else
                    s_SqlString = "SET DATEFIRST " & i_WeekBeginDay & "; "
                    s_SqlString = s_SqlString & "SELECT * INTO " & ls_SourceTbl & " FROM EPDMonthSmartFinal"
                    s_SqlString = s_SqlString & " OPTION (maxrecursion 10000);"
                End If
                ' Runs on the session connection cnGlobal. Once this succeeds, the copied table
                ' exists until the Finally block drops it.
                gf_ExecuteQuery(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), s_SqlString)
            ElseIf CType(Session("gs_DataProvider"), String).ToUpper = "JET" Then
                ls_SourceTbl = "EPDDetails" & Now.Ticks
                If Me.ddInterval.SelectedItem.Text = "Week" Then
                    s_SqlString = "SELECT * INTO " & ls_SourceTbl & " FROM EPDWeekDetails;"
                Else
                    s_SqlString = "SELECT * INTO " & ls_SourceTbl & "  FROM EPDMonthDetails;"
                End If
                gf_ExecuteQuery(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), s_SqlString)
            Else
                ' Other provider and mode combinations read the detail views in place, so nothing
                ' is created here and nothing is dropped later.
                If Me.ddInterval.SelectedItem.Text = "Week" Then
                    ls_SourceTbl = "EPDWeekDetails"
                Else
                    ls_SourceTbl = "EPDMonthDetails"
                End If
            End If

            ' Builds four column fragments that are reused in both queries. For N = 3 in an hours
            ' view, s_MyCol is "MyCOL1 + MyCOL2 + MyCOL3" and s_Col is "MYCOL1 AS WEEK1,MYCOL2 AS
            ' WEEK2,MYCOL3 AS WEEK3". The output columns are named WEEKn even for month intervals,
            ' and the rate code later addresses them as Week1 to WeekN.
            For li_i = 1 To Me.fi_NumberofIntervals
                ' In Amounts views the child fragments multiply every interval by SFSBillRate.
                ' Both inner queries set that column to the constant 1, so the SQL still returns
                ' hours, and the real rate is applied per row in code after loading.
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    If li_i = 1 Then
                        s_MainQclFlds = "MYCOL" & li_i & "*SFSBillRate"
                        s_QclFlds = "MYCOL" & li_i & "*SFSBillRate AS WEEK" & li_i
                        s_MyCol = "MyCOL" & li_i
                        s_Col = "MYCOL" & li_i & " AS WEEK" & li_i
                    Else
                        s_MainQclFlds = s_MainQclFlds & " + MyCOL" & li_i & "*SFSBillRate"
                        s_QclFlds = s_QclFlds & ", MYCOL" & li_i & "*SFSBillRate AS WEEK" & li_i
                        s_MyCol = s_MyCol & " + MyCOL" & li_i
                        s_Col = s_Col & ", MYCOL" & li_i & " AS WEEK" & li_i
                    End If
                Else
                    If li_i = 1 Then
                        s_MainQclFlds = "MyCOL" & li_i
                        s_QclFlds = "MYCOL" & li_i & " AS WEEK" & li_i
                        s_MyCol = "MyCOL" & li_i
                        s_Col = "MYCOL" & li_i & " AS WEEK" & li_i
                    Else
                        s_MainQclFlds = s_MainQclFlds & " + MyCOL" & li_i
                        s_QclFlds = s_QclFlds & ",MYCOL" & li_i & " AS WEEK" & li_i
                        s_MyCol = s_MyCol & " + MyCOL" & li_i
                        s_Col = s_Col & ",MYCOL" & li_i & " AS WEEK" & li_i
                    End If
                End If

            Next
            ' Only a provider value of "SQL" gets this dialect. Every other value falls through to
            ' the Jet-style branch.
            If CType(Session("gs_DataProvider"), String).ToUpper = "SQL" Then
                ls_TempTable = ls_SourceTbl
                s_SqlString = "SET DATEFIRST " & i_WeekBeginDay & "; "
                ' SchHours is the total across all intervals and each WEEKn holds one interval.
                ' EmpName and StandardHours are constants for project rows.
                s_SqlString = s_SqlString & "SELECT ProjData.ProjectID AS ID,ProjectName AS EmpTitle,'' AS EmpName,  0 AS StandardHours, [Actual Hours],"
                s_SqlString = s_SqlString & "IsItemGroup, IsEmployeeGroup, "
                s_SqlString = s_SqlString & s_MyCol & " AS  SchHours, "
                s_SqlString = s_SqlString & s_Col & " FROM "
                ' actHrs comes from a subquery joined per project, so the same value repeats on
                ' each allocation row of that project. MAX returns it once instead of summing the
                ' copies, and ISNULL turns a project with no time entries into 0.
                s_SqlString = s_SqlString & "(Select EmpProjData.ProjectID,MAX(ISnull(actHrs,0)) AS [Actual Hours],1 AS SFSBillRate,"
                s_SqlString = s_SqlString & "MIN(EmpProjData.IsItemGroup) as IsItemGroup, MIN(EmpProjData.IsEmployeeGroup) as IsEmployeeGroup, "
                For li_j = 1 To Me.fi_NumberofIntervals
                    ' Start Week View counts each allocation row in full in the interval that
                    ' contains its StartDate. In Amounts views the *1.00 makes the sum numeric
                    ' instead of integer.
                    If Me.ddMode.SelectedItem.Text = "Start Week View" Then
                        If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            s_SqlString = s_SqlString & "SUM(CASE WHEN StartDate>='" & sa_FromDate(li_j) & "' AND StartDate<='" & sa_ToDate(li_j) & "'  THEN  Units*1.00  ELSE 0  END)   as MYCOL" & li_j
                        Else
                            s_SqlString = s_SqlString & "SUM(CASE WHEN StartDate>='" & sa_FromDate(li_j) & "' AND StartDate<='" & sa_ToDate(li_j) & "'  THEN  Units  ELSE 0  END)   as MYCOL" & li_j
                        End If
                    ElseIf Me.ddMode.SelectedItem.Text = "Smart View" Then
                        If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate(li_j) & "' OR ActualEndDate< '" & sa_FromDate(li_j) & "') THEN 0 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate(li_j) & "' AND ActualStartDate <= '" & sa_ToDate(li_j) & "' THEN W1Hours*1.00 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate(li_j) & "' AND ActualEndDate <= '" & sa_ToDate(li_j) & "' THEN W3Hours*1.00 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate(li_j) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay*1.00 ELSE 0 END END END END)) AS MYCOL" & li_j
                            Else
                                s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate(li_j) & "' OR ActualEndDate< '" & sa_FromDate(li_j) & "') THEN 0 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate(li_j) & "' AND ActualStartDate <= '" & sa_ToDate(li_j) & "' THEN M1Hours*1.00 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate(li_j) & "' AND ActualEndDate <= '" & sa_ToDate(li_j) & "' THEN M3Hours*1.00 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate(li_j) & "' THEN M2Hours*1.00 ELSE 0 END END END END)) AS MYCOL" & li_j
                            End If
                        Else
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate(li_j) & "' OR ActualEndDate< '" & sa_FromDate(li_j) & "') THEN 0 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate(li_j) & "' AND ActualStartDate <= '" & sa_ToDate(li_j) & "' THEN W1Hours ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate(li_j) & "' AND ActualEndDate <= '" & sa_ToDate(li_j) & "' THEN W3Hours ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate(li_j) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay ELSE 0 END END END END)) AS MYCOL" & li_j
                            Else
                                s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate(li_j) & "' OR ActualEndDate< '" & sa_FromDate(li_j) & "') THEN 0 ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate(li_j) & "' AND ActualStartDate <= '" & sa_ToDate(li_j) & "' THEN M1Hours ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate(li_j) & "' AND ActualEndDate <= '" & sa_ToDate(li_j) & "' THEN M3Hours ELSE "
                                s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate(li_j) & "' THEN M2Hours ELSE 0 END END END END)) AS MYCOL" & li_j
                            End If
                        End If
                    Else
                        If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & "SUM((CASE WHEN Week1StartDate >= '" & sa_FromDate(li_j) & "' AND Week1EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursWeek1*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN Week3StartDate >= '" & sa_FromDate(li_j) & "' AND Week3EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursWeek3*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                                s_SqlString = s_SqlString & "(CASE WHEN Week2StartDate <= '" & sa_FromDate(li_j) & "' AND Week2EndDate >= '" & sa_ToDate(li_j) & "' THEN (HoursWeek2/WeeksWeek2)*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "ELSE 0 END))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            Else
                                s_SqlString = s_SqlString & "SUM((CASE WHEN Month1StartDate >= '" & sa_FromDate(li_j) & "' AND Month1EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursMonth1*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN Month3StartDate >= '" & sa_FromDate(li_j) & "' AND Month3EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursMonth3*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                                s_SqlString = s_SqlString & "(CASE WHEN Month2StartDate <= '" & sa_FromDate(li_j) & "' AND Month2EndDate >= '" & sa_ToDate(li_j) & "' THEN (HoursMonth2/MonthsMonth2)*1.00 ELSE 0 END)"
                                s_SqlString = s_SqlString & "ELSE 0 END))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            End If
                        Else
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & "SUM((CASE WHEN Week1StartDate >= '" & sa_FromDate(li_j) & "' AND Week1EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursWeek1 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN Week3StartDate >= '" & sa_FromDate(li_j) & "' AND Week3EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursWeek3 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                                s_SqlString = s_SqlString & "(CASE WHEN Week2StartDate <= '" & sa_FromDate(li_j) & "' AND Week2EndDate >= '" & sa_ToDate(li_j) & "' THEN HoursWeek2/WeeksWeek2 ELSE 0 END)"
                                s_SqlString = s_SqlString & "ELSE 0 END))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            Else
                                s_SqlString = s_SqlString & "SUM((CASE WHEN Month1StartDate >= '" & sa_FromDate(li_j) & "' AND Month1EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursMonth1 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN Month3StartDate >= '" & sa_FromDate(li_j) & "' AND Month3EndDate <= '" & sa_ToDate(li_j) & "' THEN HoursMonth3 ELSE 0 END)"
                                s_SqlString = s_SqlString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                                s_SqlString = s_SqlString & "(CASE WHEN Month2StartDate <= '" & sa_FromDate(li_j) & "' AND Month2EndDate >= '" & sa_ToDate(li_j) & "' THEN HoursMonth2/MonthsMonth2 ELSE 0 END)"
                                s_SqlString = s_SqlString & "ELSE 0 END))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            End If
                        End If

                    End If
                    ' Adds commas between the interval columns and a space after the last one, so
                    ' the FROM that follows does not run into the final alias.
                    If li_j < Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & ", "
                    If li_j = Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & " "
                Next
                ' The source table, or the copied table, is read under the alias EmpProjData,
                ' which every later clause refers to.
                s_SqlString = s_SqlString & "FROM " & ls_TempTable & "  EmpProjData   "
                ' The Employee join is added only for Amounts views.
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "Left JOIN Employee E ON E.EmployeeID=EmpProjData.EmployeeID  "
                End If
                ' TE holds actual time per project over the whole window, from the first
                ' interval's start to the last interval's end. Amounts views sum TEHOURS times
                ' TEBillRate times WUD, while hours views sum aHOURS.
                s_SqlString = s_SqlString & "LEFT JOIN (SELECT ProjectID,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If
                s_SqlString = s_SqlString & "FROM TIMEENTRY WHERE TEDATE>='" & sa_FromDate.GetValue(1) & "' AND TEDATE<='" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "' GROUP BY ProjectID  "
                s_SqlString = s_SqlString & " ) TE "
                s_SqlString = s_SqlString & "ON EmpProjData.ProjectID=TE.ProjectID "
                ' The lower StartDate bound is the first interval's start moved back one year,
                ' found by swapping the year text in the string. For example, "01/05/2024" splits
                ' to year 2024, and replacing "2024" with "2023" gives "01/05/2023". Rows that
                ' started up to a year earlier but reach into the window are still read.
                s_SqlString = s_SqlString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>='" & sa_FromDate(1).Replace(CStr(CInt(sa_FromDate(1).Split("/"c)(2))), CStr(CInt(sa_FromDate(1).Split("/"c)(2)) - 1)) & "' AND StartDate<='" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "')"
                ' Project supplies ProjectName and ProjectStatus. The LEFT JOIN keeps projects
                ' that have no Project row, and the status test at the end accepts their NULL
                ' status.
                s_SqlString = s_SqlString & " Group BY EmpProjData.ProjectID) ProjData LEFT JOIN Project P ON P.ProjectID=Projdata.ProjectID "
                ' Rows are limited to projects listed for the user in EmployeeControl with
                ' ControlType 1. This applies only when security is on, the user is not
                ' SUPERVISOR, and Allocate_EmployeeControl is False. Single quotes in the user ID
                ' are doubled so the ID stays one string literal.
                If (Session("Allocate_EmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    s_SqlString = s_SqlString + "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                    s_SqlString = s_SqlString + "ON ProjData.ProjectID = EC.ControlID "
                End If
                ' Drops any project whose scheduled total across all intervals is zero, even if it
                ' has actual time.
                s_SqlString = s_SqlString & "WHERE " & s_MyCol & " <>0 "
                s_SqlString = s_SqlString & "AND (P.ProjectStatus='Active' OR P.ProjectStatus IS NULL) "
                ' Without the view-all permission, only projects whose P.EmployeeID equals the
                ' session user ID are kept.
                If Session("Allocate_AllowViewAllProjects") = False Then s_SqlString = s_SqlString + " AND  (P.EmployeeID='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "');"
            Else

                ' Jet derived table that attaches a BillRate to each source row. Group rows (flag
                ' -1) are matched through one member employee or activity chosen by TOP 1. The fee
                ' schedule rate used is the one with the lowest PriorityNumber for that project,
                ' fee schedule, employee and activity. When no rate matches, the employee's
                ' EmpBillRate is used.
                ls_TempTable = "(SELECT (IIF ( MAINFSR.BillRate IS NULL , E2.EmpRate , MAINFSR.BillRate )) AS BillRate,E2.* FROM"
                ls_TempTable = ls_TempTable & " (SELECT E.*, EMP.EmpRate,(IIF ( E.IsEmployeeGroup = -1 , (SELECT TOP 1 EmployeeID "
                ls_TempTable = ls_TempTable & " FROM EmployeeGroupDetail WHERE EGID=E.EmployeeID) , E.EmployeeID )) AS EID,(IIF ( E.IsItemGroup = -1 , "
                ls_TempTable = ls_TempTable & " (SELECT TOP 1 ActivityID FROM ActivityGroupDetail WHERE AGID=E.ID) , E.ID )) AS AID FROM " & ls_SourceTbl & " E "
                ls_TempTable = ls_TempTable & " LEFT JOIN (SELECT Employee.EmpBillRate AS EmpRate, Employee.EmployeeID FROM EMPLOYEE) EMP ON E.EmployeeID=EMP.EmployeeID"
                ls_TempTable = ls_TempTable & " ) E2 LEFT JOIN ( SELECT FSR.* FROM FeeScheduleRates FSR INNER JOIN (SELECT [ProjectID],[FSID],[calcEmployeeID],"
                ls_TempTable = ls_TempTable & " [calcActivityID],MIN([PriorityNumber]) as PNumber FROM [FeeScheduleRates]    group by  ProjectID  ,[FSID],"
                ls_TempTable = ls_TempTable & " [calcEmployeeID] ,[calcActivityID]) FSR2 ON FSR.ProjectID = FSR2.ProjectID AND FSR.FSID = FSR2.FSID AND"
                ls_TempTable = ls_TempTable & "  FSR.[calcEmployeeID]=FSR2.[calcEmployeeID] AND FSR.[calcActivityID]=FSR2.[calcActivityID] "
                ls_TempTable = ls_TempTable & " AND FSR.PriorityNumber = FSR2.PNumber) MAINFSR ON  E2.ProjectID=MAINFSR.ProjectID AND "
                ls_TempTable = ls_TempTable & " e2.eid = mainfsr.calcemployeeid and e2.aid = mainfsr.calcactivityid )"
                ' The Jet parent query mirrors the SQL one, using IIF and ISNULL. Jet requires
                ' parentheses around joined pairs, so the "(" opened after FROM closes after the
                ' Project join.
                s_SqlString = "SELECT ProjData.ProjectID AS ID,ProjectName AS EmpTitle,'' AS EmpName,0 AS StandardHours,[Actual Hours],"
                s_SqlString = s_SqlString & "IsItemGroup, IsEmployeeGroup, "
                s_SqlString = s_SqlString & s_MyCol & " AS SchHours, "
                s_SqlString = s_SqlString & s_Col & " FROM ("
                s_SqlString = s_SqlString & "(Select EmpProjData.ProjectID,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],1 AS SFSBillRate,"
                s_SqlString = s_SqlString & "MIN(EmpProjData.IsItemGroup) as IsItemGroup, MIN(EmpProjData.IsEmployeeGroup) as IsEmployeeGroup, "
                For li_j = 1 To Me.fi_NumberofIntervals
                    ' On Jet, both Start Week View and Smart View sum Units by StartDate. Only the
                    ' detail views use the segmented hour columns here.
                    If Me.ddMode.SelectedItem.Text = "Start Week View" Or Me.ddMode.SelectedItem.Text = "Smart View" Then
                        If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            s_SqlString = s_SqlString & "SUM(IIF ( StartDate>=#" & sa_FromDate(li_j) & "# AND StartDate<=#" & sa_ToDate(li_j) & "#  ,  Units*1.00  , 0  ))   as MyCOL" & li_j
                        Else
                            s_SqlString = s_SqlString & "SUM(IIF ( StartDate>=#" & sa_FromDate.GetValue(li_j) & "# AND StartDate<=#" & sa_ToDate.GetValue(li_j) & "#  ,  Units  , 0  ))   as MyCOL" & li_j
                        End If

                    Else
                        If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & "SUM((IIF ( Week1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek1*1.00 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF ( Week3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek3*1.00 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF (  WeeksWeek2 > 0 ,"
                                s_SqlString = s_SqlString & "(IIF ( Week2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Week2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , (HoursWeek2/WeeksWeek2)*1.00 , 0 ))"
                                s_SqlString = s_SqlString & ", 0 )))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            Else
                                s_SqlString = s_SqlString & "SUM((IIF ( Month1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth1*1.00 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF ( Month3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth3*1.00 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF (  MonthsMonth2 > 0 ,"
                                s_SqlString = s_SqlString & "(IIF ( Month2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Month2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , (HoursMonth2/MonthsMonth2)*1.00 , 0 ))"
                                s_SqlString = s_SqlString & ", 0 )))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            End If
                        Else
                            If ls_Col.ToUpper = "WEEK" Then
                                s_SqlString = s_SqlString & "SUM((IIF ( Week1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek1 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF ( Week3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek3 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF (  WeeksWeek2 > 0 ,"
                                s_SqlString = s_SqlString & "(IIF ( Week2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Week2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek2/WeeksWeek2 , 0 ))"
                                s_SqlString = s_SqlString & ", 0 )))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            Else
                                s_SqlString = s_SqlString & "SUM((IIF ( Month1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth1 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF ( Month3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth3 , 0 ))"
                                s_SqlString = s_SqlString & "+ (IIF (  MonthsMonth2 > 0 ,"
                                s_SqlString = s_SqlString & "(IIF ( Month2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Month2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth2/MonthsMonth2 , 0 ))"
                                s_SqlString = s_SqlString & ", 0 )))"
                                s_SqlString = s_SqlString & "AS MyCol" & li_j
                            End If
                        End If


                    End If
                    If li_j < Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & ", "
                    If li_j = Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & " "
                Next
                ' In Amounts views the Employee join is wrapped in its own parentheses to satisfy
                ' Jet's join syntax.
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "FROM (" & ls_TempTable & "  EmpProjData    "
                    s_SqlString = s_SqlString & "Left JOIN Employee E ON E.EmployeeID=EmpProjData.EmployeeID)  "
                Else
                    s_SqlString = s_SqlString & "FROM " & ls_TempTable & "  EmpProjData    "
                End If

                s_SqlString = s_SqlString & "LEFT JOIN (SELECT ProjectID,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If
                ' Jet date literals are wrapped in # instead of quotes. The window bounds are the
                ' same as in the SQL version.
                s_SqlString = s_SqlString & "FROM TIMEENTRY WHERE TEDATE>=#" & sa_FromDate.GetValue(1) & "# AND TEDATE<=#" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "#  GROUP BY ProjectID  "
                s_SqlString = s_SqlString & " ) TE "
                s_SqlString = s_SqlString & "ON EmpProjData.ProjectID=TE.ProjectID "
                s_SqlString = s_SqlString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>=#" & sa_FromDate(1).Replace(CStr(CInt(sa_FromDate(1).Split("/"c)(2))), CStr(CInt(sa_FromDate(1).Split("/"c)(2)) - 1)) & "# AND StartDate<=#" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "#)"
                s_SqlString = s_SqlString & " Group BY EmpProjData.ProjectID) ProjData   LEFT JOIN Project P ON P.ProjectID=Projdata.ProjectID)  "
                ' The Jet filters compare the upper-cased user ID, with single quotes doubled.
                If (Session("Allocate_EmployeeControl") = False) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                    s_SqlString = s_SqlString + "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID").ToUpper), "'", "''") & "') EC "
                    s_SqlString = s_SqlString + "ON ProjData.ProjectID = EC.ControlID "
                End If
                s_SqlString = s_SqlString & "WHERE " & s_MyCol & " <>0 "
                s_SqlString = s_SqlString & "AND  (P.ProjectStatus='Active' OR P.ProjectStatus IS NULL)"
                If Session("Allocate_AllowViewAllProjects") = False Then s_SqlString = s_SqlString + " AND  (P.EmployeeID='" & Replace(CStr(Session("gs_UserID").ToUpper), "'", "''") & "');"

            End If
            ' The parent query runs on the session connection, and its result is kept in the
            ' member fdt_ParentTable.
            fdt_ParentTable = gf_GetDataTable2(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), s_SqlString, False)
            ' The child query returns one row per project, employee and activity. EID repeats
            ' ProjectID, and the relation below uses it to place each child row under the parent
            ' row with that project ID.
            If CType(Session("gs_DataProvider"), String).ToUpper = "SQL" Then
                s_SqlString = "SET DATEFIRST " & CStr(i_WeekBeginDay) & "; "
                ' The name falls back to the EmployeeID when the employee has no name row to
                ' concatenate.
                s_SqlString = s_SqlString & "SELECT ProjData.EmployeeID,ISNULL(EmpFName + ' ' + EmpLName,ProjData.EmployeeID) AS Name,ProjectID AS EID,ProjectID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours],IsItemGroup, IsEmployeeGroup,  "
                s_SqlString = s_SqlString & s_MainQclFlds & " AS SchHours, "
                s_SqlString = s_SqlString & s_QclFlds & " FROM "
                ' The child intervals always sum raw hours, with no Amounts branch. In Amounts
                ' views the rates are applied to these rows in code, and SFSBillRate stays 1.
                s_SqlString = s_SqlString & " (Select EmpProjData.EmployeeID,EmpProjData.ProjectID,EmpProjData.ID ,MAX(ISnull(actHrs,0)) AS [Actual Hours],1 AS SFSBillRate,"
                For li_j = 1 To Me.fi_NumberofIntervals
                    If Me.ddMode.SelectedItem.Text = "Start Week View" Then
                        s_SqlString = s_SqlString & "SUM(CASE WHEN StartDate>='" & sa_FromDate.GetValue(li_j) & "' AND StartDate<='" & sa_ToDate.GetValue(li_j) & "'  THEN  Units  ELSE 0  END)   as MYCOL" & li_j
                    ElseIf Me.ddMode.SelectedItem.Text = "Smart View" Then
                        If ls_Col.ToUpper = "WEEK" Then
                            s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate.GetValue(li_j) & "' OR ActualEndDate< '" & sa_FromDate.GetValue(li_j) & "') THEN 0 ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND ActualStartDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN W1Hours ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate.GetValue(li_j) & "' AND ActualEndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN W3Hours ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate.GetValue(li_j) & "' THEN " & NumberOfWorkingDays & "*HoursPerDay ELSE 0 END END END END)) AS MYCOL" & li_j
                        Else
                            s_SqlString = s_SqlString & " SUM((CASE WHEN (ActualStartDate > '" & sa_ToDate.GetValue(li_j) & "' OR ActualEndDate< '" & sa_FromDate.GetValue(li_j) & "') THEN 0 ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualStartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND ActualStartDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN M1Hours ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualEndDate >= '" & sa_FromDate.GetValue(li_j) & "' AND ActualEndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN M3Hours ELSE "
                            s_SqlString = s_SqlString & " CASE WHEN ActualEndDate > '" & sa_FromDate.GetValue(li_j) & "' THEN M2Hours ELSE 0 END END END END)) AS MYCOL" & li_j
                        End If
                    Else
                        If ls_Col.ToUpper = "WEEK" Then
                            s_SqlString = s_SqlString & "SUM((CASE WHEN Week1StartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND Week1EndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursWeek1 ELSE 0 END)"
                            s_SqlString = s_SqlString & "+ (CASE WHEN Week3StartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND Week3EndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursWeek3 ELSE 0 END)"
                            s_SqlString = s_SqlString & "+ (CASE WHEN  WeeksWeek2 > 0 THEN"
                            s_SqlString = s_SqlString & "(CASE WHEN Week2StartDate <= '" & sa_FromDate.GetValue(li_j) & "' AND Week2EndDate >= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursWeek2/WeeksWeek2 ELSE 0 END)"
                            s_SqlString = s_SqlString & "ELSE 0 END))"
                            s_SqlString = s_SqlString & " AS MyCol" & li_j
                        Else
                            s_SqlString = s_SqlString & "SUM((CASE WHEN Month1StartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND Month1EndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursMonth1 ELSE 0 END)"
                            s_SqlString = s_SqlString & "+ (CASE WHEN Month3StartDate >= '" & sa_FromDate.GetValue(li_j) & "' AND Month3EndDate <= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursMonth3 ELSE 0 END)"
                            s_SqlString = s_SqlString & "+ (CASE WHEN  MonthsMonth2 > 0 THEN"
                            s_SqlString = s_SqlString & "(CASE WHEN Month2StartDate <= '" & sa_FromDate.GetValue(li_j) & "' AND Month2EndDate >= '" & sa_ToDate.GetValue(li_j) & "' THEN HoursMonth2/MonthsMonth2 ELSE 0 END)"
                            s_SqlString = s_SqlString & "ELSE 0 END))"
                            s_SqlString = s_SqlString & " AS MyCol" & li_j
                        End If
                    End If
                    If li_j < fi_NumberofIntervals Then s_SqlString = s_SqlString & ", "
                    If li_j = fi_NumberofIntervals Then s_SqlString = s_SqlString & " "
                Next
                ' Group flags are aggregated per project, employee and activity. The rate step
                ' reads them to choose a lookup method.
                s_SqlString = s_SqlString & "  ,Min(IsEmployeeGroup) as IsEmployeeGroup, Min(IsItemGroup) as IsItemGroup FROM " & ls_TempTable & "  EmpProjData  LEFT JOIN "
                s_SqlString = s_SqlString & "(SELECT ProjectID,EmployeeID,ACtivityid,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If

                s_SqlString = s_SqlString & "FROM TIMEENTRY WHERE TEDATE>='" & sa_FromDate.GetValue(1) & "' AND TEDATE<='" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "' "
                s_SqlString = s_SqlString & "GROUP BY ProjectID,EmployeeID,ActivityID   "
                ' The second half credits time entered by each member of an employee group to the
                ' group's EGID. This lets allocations made to a group match its members' actual
                ' time.
                s_SqlString = s_SqlString & "UNION ALL "
                s_SqlString = s_SqlString & " SELECT ProjectID,EG.EGID as EmployeeID,ActivityID,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If
                s_SqlString = s_SqlString & "FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>='" & sa_FromDate.GetValue(1) & "' "
                s_SqlString = s_SqlString & "AND TEDATE<='" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "' GROUP BY ProjectID,EGID,ActivityID  "
                s_SqlString = s_SqlString & " ) TE "
                ' Actual time is matched on project, activity (EmpProjData.ID) and employee
                ' together.
                s_SqlString = s_SqlString & "ON EmpProjData.ProjectID=TE.ProjectID AND te.ActivityID=EmpProjData.id AND EmpProjData.EmployeeID=TE.EmployeeID "
                s_SqlString = s_SqlString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>='" & sa_FromDate(1).Replace(CStr(CInt(sa_FromDate(1).Split("/"c)(2))), CStr(CInt(sa_FromDate(1).Split("/"c)(2)) - 1)) & "' AND StartDate<='" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "')"
                s_SqlString = s_SqlString & "Group BY EmpProjData.ProjectID,EmpProjData.EmployeeID,EmpProjData.ID) ProjData  "
                s_SqlString = s_SqlString & "Left JOIN Activity A ON A.ActivityID=ProjData.ID "
                s_SqlString = s_SqlString & " LEFT JOIN  Employee  E ON E.EmployeeID=ProjData.EmployeeID"
                ' Child rows with a zero scheduled total across all intervals are removed.
                s_SqlString = s_SqlString & " WHERE " & s_MainQclFlds & " <>0"
            Else
                ' The Jet child query has the same shape, with IIF and ISNULL in place of ISNULL
                ' and string concatenation.
                s_SqlString = "SELECT ProjData.EmployeeID,IIF(ISNULL(EmpFName),ProjData.EmployeeID,EmpFName+' ' +EmpLName)  AS Name,ProjectID AS EID,ProjectID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours],IsItemGroup, IsEmployeeGroup, "
                s_SqlString = s_SqlString & s_MainQclFlds & " AS SchHours, "
                s_SqlString = s_SqlString & s_QclFlds & " FROM "
                s_SqlString = s_SqlString & " ((Select EmpProjData.EmployeeID,EmpProjData.ProjectID,EmpProjData.ID ,"
                s_SqlString = s_SqlString & "MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],1 AS SFSBillRate,"
                For li_j = 1 To Me.fi_NumberofIntervals
                    ' The Jet child uses the StartDate sum only in Start Week View. Smart View and
                    ' the detail views both use the segment columns here.
                    If Me.ddMode.SelectedItem.Text = "Start Week View" Then
                        s_SqlString = s_SqlString & "SUM(IIF ( StartDate>=#" & sa_FromDate.GetValue(li_j) & "# AND StartDate<=#" & sa_ToDate.GetValue(li_j) & "#  ,  Units  , 0  ))   as MYCOL" & li_j
                    Else
                        If ls_Col.ToUpper = "WEEK" Then
                            s_SqlString = s_SqlString & "SUM((IIF ( Week1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek1 , 0 ))"
                            s_SqlString = s_SqlString & "+ (IIF ( Week3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Week3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek3 , 0 ))"
                            s_SqlString = s_SqlString & "+ (IIF (  WeeksWeek2 > 0 ,"
                            s_SqlString = s_SqlString & "(IIF ( Week2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Week2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , HoursWeek2/WeeksWeek2 , 0 ))"
                            s_SqlString = s_SqlString & ", 0 )))"
                            s_SqlString = s_SqlString & " AS MyCol" & li_j
                        Else
                            s_SqlString = s_SqlString & "SUM((IIF ( Month1StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month1EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth1 , 0 ))"
                            s_SqlString = s_SqlString & "+ (IIF ( Month3StartDate >= #" & sa_FromDate.GetValue(li_j) & "# AND Month3EndDate <= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth3 , 0 ))"
                            s_SqlString = s_SqlString & "+ (IIF (  MonthsMonth2 > 0 ,"
                            s_SqlString = s_SqlString & "(IIF ( Month2StartDate <= #" & sa_FromDate.GetValue(li_j) & "# AND Month2EndDate >= #" & sa_ToDate.GetValue(li_j) & "# , HoursMonth2/MonthsMonth2 , 0 ))"
                            s_SqlString = s_SqlString & ", 0 )))"
                            s_SqlString = s_SqlString & " AS MyCol" & li_j
                        End If
                    End If
                    If li_j < Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & ", "
                    If li_j = Me.fi_NumberofIntervals Then s_SqlString = s_SqlString & " "
                Next
                s_SqlString = s_SqlString & " ,Min(EmpProjData.IsEmployeeGroup) as IsEmployeeGroup, Min(EmpProjData.IsItemGroup) as IsItemGroup FROM  " & ls_TempTable & "  EmpProjData     LEFT JOIN "
                s_SqlString = s_SqlString & "(SELECT ProjectID,EmployeeID,ActivityID,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If
                s_SqlString = s_SqlString & "FROM TIMEENTRY WHERE TEDATE>=#" & sa_FromDate.GetValue(1) & "# AND TEDATE<=#" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "#  GROUP BY ProjectID,EmployeeID,ActivityID "
                s_SqlString = s_SqlString & "UNION ALL "
                s_SqlString = s_SqlString & " SELECT ProjectID,EG.EGID as EmployeeID,ActivityID,"
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    s_SqlString = s_SqlString & "SUM(TEHOURS * TEBillRate * WUD) as ActHrs "
                Else
                    s_SqlString = s_SqlString & "SUM(aHOURS) as ActHrs "
                End If
                s_SqlString = s_SqlString & "FROM EmployeeGroupDetail EG "
                s_SqlString = s_SqlString & "INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>=#" & sa_FromDate.GetValue(1) & "# "
                s_SqlString = s_SqlString & "AND TEDATE<=#" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "# GROUP BY  ProjectID,EGID,ActivityID   "
                s_SqlString = s_SqlString & " ) TE "
                s_SqlString = s_SqlString & "ON EmpProjData.ProjectID=TE.ProjectID AND te.ActivityID=EmpProjData.id  AND EmpProjData.EmployeeID=TE.EmployeeID "
                s_SqlString = s_SqlString & "WHERE EmpProjdata.IsExpense = 0 AND (StartDate>=#" & sa_FromDate(1).Replace(CStr(CInt(sa_FromDate(1).Split("/"c)(2))), CStr(CInt(sa_FromDate(1).Split("/"c)(2)) - 1)) & "# AND StartDate<=#" & sa_ToDate.GetValue(Me.fi_NumberofIntervals) & "#)"
                s_SqlString = s_SqlString & "Group BY EmpProjData.ProjectID,EmpProjData.EmployeeID,EmpProjData.ID) ProjData   "
                s_SqlString = s_SqlString & "LEFT JOIN Activity A ON A.ActivityID=ProjData.ID )   "
                s_SqlString = s_SqlString & " LEFT JOIN  Employee  E ON E.EmployeeID=ProjData.EmployeeID"
                s_SqlString = s_SqlString & " WHERE " & s_MainQclFlds & " <>0"
            End If
            ' Without the view-all permission, child rows are limited to the user's own rows. Both
            ' sides are upper-cased, so the match ignores case.
            If Session("Allocate_AllowViewAllProjects") = False Then
                If CType(Session("gs_DataProvider"), String).ToUpper = "SQL" Then
                    s_SqlString = s_SqlString + " AND UPPER(ProjData.EmployeeID) = '" & Replace(CType(Session("gs_UserID"), String).ToUpper, "'", "''") & "'"
                Else
                    s_SqlString = s_SqlString + " AND UCASE(ProjData.EmployeeID) = '" & Replace(CType(Session("gs_UserID"), String).ToUpper, "'", "''") & "'"
                End If
            End If
            ' The child query result is kept in the member fdt_ChildTable, which the rate loop and
            ' the relation use next.
            fdt_ChildTable = gf_GetDataTable2(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), s_SqlString, False)

            ' Any error while applying rates is passed on to the outer handler, and the grid is
            ' not bound.
            Try
                ' Only Amounts views turn the child hours into money here. Hours views skip this
                ' block entirely.
                If Me.ddViewByCalView.SelectedItem.Text.EndsWith("Amounts") Then
                    If fdt_ChildTable IsNot Nothing Then
                        For li_l = 0 To fdt_ChildTable.Rows.Count - 1
                            li_IsItemgroup = fdt_ChildTable.Rows(li_l)("isItemGroup")
                            li_IsEmployeegroup = fdt_ChildTable.Rows(li_l)("isEmployeeGroup")
                            ' Rows with both group flags at -1, or with flags that differ, get
                            ' their rate from fp_getGroupRates. Rows whose flags are equal and not
                            ' -1, such as both 0, use gp_GetCorrectRates.
                            If (li_IsItemgroup = -1 And li_IsEmployeegroup = -1) Or li_IsItemgroup <> li_IsEmployeegroup Then
                                fp_getGroupRates(fdt_ChildTable.Rows(li_l)("EmployeeID"), fdt_ChildTable.Rows(li_l)("ID"), fdt_ChildTable.Rows(li_l)("ProjectID"), ldec_BillRate)
                            Else
                                Dim sEmpid As String = fdt_ChildTable.Rows(li_l)("EmployeeID")
                                Dim sActid As String = fdt_ChildTable.Rows(li_l)("ID")
                                Dim sProjid As String = fdt_ChildTable.Rows(li_l)("ProjectID")
                                Dim bUseStdCost As Boolean = False
                                ' The lookup starts from the previous row's rate and standard
                                ' cost. The results are read back from dBillrate and StdCost into
                                ' the variables that carry over to the next row.
                                Dim dBillrate As Decimal = ldec_BillRate
                                Dim StdCost As Decimal = ld_StdCost
                                Dim sSTDCostFilter As String = ""
                                Dim sRateFilter As String = ""
                                Dim sRateCurID As String = ""
                                Dim sSTDCostCurID As String = ""
                                Dim sRateMainout As Double = 0
                                ' The -9999 values are the starting values passed into
                                ' gp_GetCorrectRates for the rate outputs.
                                Dim sRateRegTime As Double = -9999
                                Dim sStdCostRegTime As Double = -9999
                                Dim sRateOvtime As Double = -9999
                                gp_GetCorrectRates(sEmpid, sActid, sProjid, bUseStdCost, dBillrate, StdCost, sSTDCostFilter, sRateFilter, sRateCurID, sSTDCostCurID, sRateMainout, sRateRegTime, sStdCostRegTime, sRateOvtime)
                                ld_StdCost = StdCost
                                ldec_BillRate = dBillrate
                            End If
                            ' Every interval and the total are multiplied by the row's rate. For
                            ' example, Week1 = 8 hours at a rate of 100 becomes 800.
                            For li_n = 1 To fi_NumberofIntervals
                                fdt_ChildTable.Rows(li_l)("Week" & li_n) = Convert.ToDouble(fdt_ChildTable.Rows(li_l)("Week" & li_n)) * ldec_BillRate
                            Next
                            fdt_ChildTable.Rows(li_l)("SchHours") = Convert.ToDouble(fdt_ChildTable.Rows(li_l)("SchHours")) * ldec_BillRate
                        Next
                    End If

                    ' The parent rows are rebuilt from the rated child rows. For each project,
                    ' each WeekN and SchHours becomes the DataTable.Compute sum over child rows
                    ' whose ProjectID equals the parent ID. The parent's Actual Hours keeps the
                    ' amount from SQL.
                    For li_k = 0 To fdt_ParentTable.Rows.Count - 1
                        For li_n = 1 To fi_NumberofIntervals
                            ls_ColumnName = "Week" & li_n
                            ls_ColumnValue = fdt_ChildTable.Compute("SUM(" & ls_ColumnName & ")", "ProjectID ='" & fdt_ParentTable.Rows(li_k)("ID") & "'")
                            fdt_ParentTable.Rows(li_k)(ls_ColumnName) = Convert.ToDouble(ls_ColumnValue)
                        Next
                        ls_ColumnValue = fdt_ChildTable.Compute("SUM(SchHours)", "ProjectID ='" & fdt_ParentTable.Rows(li_k)("ID") & "'")
                        fdt_ParentTable.Rows(li_k)("SchHours") = Convert.ToDouble(ls_ColumnValue)
                    Next
                End If
            Catch ex As Exception
                ' Rethrowing with a bare Throw keeps the original stack trace for the outer
                ' logger.
                Throw
            End Try
            ' Runs after the rates are applied and before pruning, with both tables and the
            ' "Project" grouping.
            Me.fp_AddMissingRows(fdt_ParentTable, fdt_ChildTable, "Project")

            If fdt_ParentTable IsNot Nothing Then
                For li_k = 0 To fdt_ParentTable.Rows.Count - 1
                    ' A parent row is removed only when its scheduled total and its actual hours
                    ' are both zero.
                    If fdt_ParentTable.Rows(li_k).Item("SchHours") = 0 AndAlso fdt_ParentTable.Rows(li_k).Item("Actual Hours") = 0 Then
                        fdt_ParentTable.Rows(li_k).Delete()
                    End If
                Next
            End If

            If fdt_ChildTable IsNot Nothing Then
                For li_k = 0 To fdt_ChildTable.Rows.Count - 1
                    ' Child rows are pruned by the same rule as parent rows.
                    If fdt_ChildTable.Rows(li_k).Item("SchHours") = 0 AndAlso fdt_ChildTable.Rows(li_k).Item("Actual Hours") = 0 Then
                        fdt_ChildTable.Rows(li_k).Delete()
                    End If
                Next
            End If


            ' The tables are added to the shared fds_Allocation only when both queries returned
            ' data.
            If fdt_ParentTable IsNot Nothing AndAlso fdt_ChildTable IsNot Nothing Then
                fds_Allocation.Tables.Add(fdt_ParentTable)
                fds_Allocation.Tables.Add(fdt_ChildTable)
                With fds_Allocation
                    ' Relations.Item returns Nothing when no relation has that name, so Remove
                    ' runs only when the dataset already holds one.
                    If .Relations.Item("dt_SunTable") IsNot Nothing Then
                        .Relations.Remove("dt_SunTable")
                    End If
                    ' The relation finds the tables by the names Table1 and Table2, so the loaded
                    ' tables must carry those names. Passing False for createConstraints adds no
                    ' unique or foreign key constraints, so a child row without a matching parent
                    ' does not raise an error.
                    .Relations.Add("dt_SunTable", .Tables.Item("Table1").Columns("ID"), .Tables.Item("Table2").Columns("EID"), False)
                End With
            End If

            ' Only Table1, the parent table, is given to the grid. The child rows are reached
            ' through the dt_SunTable relation.
            Me.gridCalview.DataSource = fds_Allocation.Tables("Table1")
            Me.gridCalview.DataBind()
            ' Binding has finished before the disposal. If either query returned Nothing, these
            ' Dispose calls throw, and the table drop still runs in the Finally block.
            fds_Allocation.Dispose()
            ' Each table is disposed after fds_Allocation, once binding has finished.
            fdt_ParentTable.Dispose()
            fdt_ChildTable.Dispose()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page continues after a failed load.
            gp_LogExceptionHandler(ex, False, "")

        Finally
            Try
                ' Drops the copied table when Smart View made one, or when Jet copied a detail
                ' query. Start Week View on Jet reads EmployeeProjectData directly, and that table
                ' is never dropped.
                If Not String.IsNullOrEmpty(ls_SourceTbl) AndAlso ((CType(Session("gs_DataProvider"), String).ToUpper = "JET" AndAlso ls_SourceTbl <> "EmployeeProjectData") OrElse Me.ddMode.SelectedItem.Text = "Smart View") Then
                    gf_ExecuteQuery(CType(Session.Item("cnGlobal"), OleDb.OleDbConnection), "Drop Table " & ls_SourceTbl & ";")
                End If
            Catch exDrop As Exception
                ' A failed drop is logged separately, so an error raised inside Finally does not
                ' escape the method.
                gp_LogExceptionHandler(exDrop, False, "")
            End Try
        End Try

    End Sub

#End Region

End Class
End Namespace
