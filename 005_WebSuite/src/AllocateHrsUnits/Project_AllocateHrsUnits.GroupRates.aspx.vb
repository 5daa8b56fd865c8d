' Part of the hours-and-units allocation page, with helpers for rates, hour capping, calendar
' paging, conflict warnings and date ranges. The bill-rate lookup finds the project's active fee
' schedule and takes the highest-priority matching row, falling back to the employee's own rate.
' Two capping routines spread hours over the WEEK1 to WEEKn columns so that no interval exceeds a
' week or month limit. The ddInterval choice sets both the cap and the shape of the date range.
' fs_FirstDay, set from the week-start setting, aligns weekly ranges. Session("gs_DataProvider")
' selects SQL Server syntax or IIF/#date# syntax for the queries built against
' Session("cnGlobal").
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Web.HttpServerUtility
Imports System.Math
Imports WebSuite.StaticFileNames
Imports System.DBNull

Namespace AllocateHrsUnits
    Partial Public Class Project_AllocateHrsUnits
        Inherits BasePage

#Region " Page Variables "
#End Region

        'This procedure gets the bill rate for an employee and activity from the project's fee schedule
        'and if no rate is found there then uses the employee's own bill rate
        Private Sub fp_getGroupRates(ByVal EmployeeID As String, ByVal ID As String, ByVal ProjectID As String, ByRef ls_Brate As Double)
            Dim ls_Data As DataTable
            Dim ls_Emprate As Double
            Dim ls_testFS As String
            Dim ls_SQLStr As String

            Try
                ' The rate is cleared first so that a missing fee schedule or an unmatched row
                ' falls through to the employee's own rate below. On an exception, a zero rate
                ' still falls back to the employee rate read so far.
                ls_Brate = 0
                ' Single quotes are doubled so each ID can sit inside a quoted SQL literal below;
                ' for example ab'c becomes ab''c.
                EmployeeID = Replace(EmployeeID, "'", "''")
                ID = Replace(ID, "'", "''")
                ProjectID = Replace(ProjectID, "'", "''")
                ls_SQLStr = "SELECT EmpBillRate FROM Employee WHERE EmployeeID = '" & EmployeeID & "';"
                ls_Data = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLStr, True)
                If Not ls_Data Is Nothing Then
                    If ls_Data.Rows.Count > 0 Then
                        ' Kept as the fallback rate. If the employee has no row, ls_Emprate stays
                        ' 0.
                        ls_Emprate = Convert.ToDouble(ls_Data.Rows(0)("EmpBillRate"))
                    End If
                End If
                ' An empty FSID means the project has no fee schedule, so the whole query below is
                ' skipped and only the employee rate can apply.
                ls_testFS = gf_ExecuteQueryScalar("SELECT FSID from Project WHERE ProjectID ='" & ProjectID & "'", Session("cnGlobal"))
                If ls_testFS <> "" Then
                    ls_testFS = Replace(ls_testFS, "'", "''")
                    ' A missing session value throws here, and the Catch still applies the
                    ' employee-rate fallback.
                    If Session("gs_DataProvider").ToUpper = "SQL" Then
                        ' In this branch BillRate is the direct multiplier times the employee cost
                        ' rate when a multiplier is set. For example, 2.5 × 40 gives 100.
                        ' Otherwise it is the schedule's bill rate, or the employee bill rate when
                        ' that is 0, rounded to two places.
                        ls_SQLStr = "SELECT TOP 1 SFS.projectid, SFS.fsid, " &
                                    " SFS.calcemployeeid, SFS.calcactivityid,  " &
                                    " SFS.egid, SFS.agid,  " &
                                    " Round(( CASE  WHEN SFS.fsdirectmulti IS NOT NULL  " &
                                    " AND SFS.fsdirectmulti <> 0 THEN ( " &
                                    " SFS.fsdirectmulti * employee.empcostrate ) "

                        ls_SQLStr = ls_SQLStr &
                                    "   ELSE    CASE  WHEN SFS.billrate = 0 THEN employee.empbillrate " &
                                    " ELSE SFS.billrate  End  " &
                                    " END ), 2) AS BillRate, " &
                                    " Round(( CASE  WHEN SFS.costrate IS NULL " &
                                    " OR SFS.costrate = 0 THEN  " &
                                    " employee.empcostrate * employee.overheadfactor "

                        ls_SQLStr = ls_SQLStr &
                                    " ELSE SFS.costrate   END ), 2) AS CostRate, " &
                                    " Round(( CASE  WHEN SFS.fsotmulti IS NULL  " &
                                    " OR SFS.fsotmulti = 0 THEN employee.empotbillrate " &
                                    " ELSE billrate * SFS.fsotmulti  END ), 2) AS OTBillRate,  " &
                                    " Round(( CASE "

                        ' The inner subquery expands group rows: a detail row with an employee
                        ' group yields one row per member through employeegroupdetail, and an
                        ' activity group does the same through activitygroupdetail. Rows without a
                        ' group keep their own employee or activity ID.
                        ls_SQLStr = ls_SQLStr &
                                    "   WHEN SFS.fsotmulti IS NULL  " &
                                    " OR SFS.fsotmulti = 0 " &
                                    "THEN employee.empotcostrate " &
                                    " ELSE costrate * SFS.fsotmulti  END ), 2) AS OTCostRate,  " &
                                    " SFS.fsotmulti, " &
                                    " SFS.fsdirectmulti,  " &
                                    " SFS.fsbrmarkup, " &
                                    " SFS.prioritynumber," &
                                    " employee.overheadfactor   " &
                                    " FROM employee  " &
                                    " RIGHT JOIN " &
                                    "(SELECT fsd.fsid,   " &
                                    "  Prj.projectid,  " &
                                    " ( CASE  WHEN fsd.egid IS NULL " &
                                    " OR fsd.egid = '' THEN fsd.employeeid  " &
                                    "ELSE employeegroupdetail.employeeid " &
                                    " END )        AS calcEmployeeID, "

                        ls_SQLStr = ls_SQLStr &
                                    "    ( CASE  " &
                                    " WHEN fsd.agid IS NULL  " &
                                    " OR fsd.agid = '' THEN fsd.activityid  " &
                                    " ELSE activitygroupdetail.activityid  END )        AS calcActivityID, " &
                                    " fsd.egid, " &
                                    "fsd.agid,  fsd.fsbillrate AS BillRate,  fsd.fscostrate AS CostRate   , " &
                                    " fsd.fsotmulti, " &
                                    " fsdirectmulti, " &
                                    " prioritynumber, " &
                                    " fsbrmarkup, FS.status"

                        ' The INNER JOIN keeps only detail rows of the project's schedule, and
                        ' only while it is Active, so every other schedule drops out before the
                        ' WHERE clause.
                        ls_SQLStr = ls_SQLStr &
                                    "   FROM employee   RIGHT JOIN (((((feescheduledetail fsd " &
                                    "    INNER JOIN feeschedule FS  " &
                                    " ON FS.fsid = FSD.fsid " &
                                    " AND FS.status = 'Active'	and fs.FSID = '" & ls_testFS & "'	 )  " &
                                    "LEFT JOIN activitygroupdetail   " &
                                    " ON fsd.agid = "

                        ls_SQLStr = ls_SQLStr &
                                    "    activitygroupdetail.agid) " &
                                    "  LEFT JOIN employeegroupdetail  " &
                                    " ON fsd.egid = employeegroupdetail.egid)   " &
                                    "  LEFT JOIN employee AS Employee_1   " &
                                    "    ON fsd.employeeid =   " &
                                    " Employee_1.employeeid) " &
                                    "LEFT JOIN (SELECT P.projectid,  fsid  " &
                                    "FROM   project P  INNER JOIN (SELECT "

                        ' Prj only includes projects that have at least one row in
                        ' employeeprojectdata. The WHERE clause then accepts a row when the group
                        ' ID or the expanded ID equals the passed employee or activity ID.
                        ls_SQLStr = ls_SQLStr &
                                    " DISTINCT  " &
                                    " ProjectID    FROM  employeeprojectdata) PED   " &
                                    "ON P.projectid = PED.projectid)  Prj " &
                                    "ON Prj.fsid = fs.fsid) " &
                                    "ON employee.employeeid = employeegroupdetail.employeeid) SFS " &
                                    "ON employee.employeeid = SFS.calcemployeeid   " &
                                    "WHERE" &
                                    " (SFS.EGID ='" & EmployeeID & "' OR sfs.calcemployeeid = '" & EmployeeID & "')" &
                                    " AND (SFS.AGID ='" & ID & "' OR sfs.calcactivityid = '" & ID & "')"
                        ' TOP 1 with this ORDER BY returns the row with the lowest PriorityNumber.
                        ' A specific-employee row and a group row therefore compete only on
                        ' priority.
                        ls_SQLStr = ls_SQLStr & " ORDER By SFS.PriorityNumber"
                    Else
                        ' The IIF branch computes BillRate differently: direct multiplier × cost
                        ' rate × overhead factor, for example 2.5 × 40 × 1.2 = 120. Otherwise it
                        ' is the schedule's BillRate as stored, with a zero rate left to the
                        ' fallback below.
                        ls_SQLStr = "SELECT TOP 1 SFS.ProjectID, SFS.FSID, SFS.calcEmployeeID, SFS.calcActivityID, SFS.EGID, SFS.AGID, " &
                                    "ROUND((IIF ( SFS.FSDirectMulti IS NOT NULL " &
                                    "AND SFS.FSDirectMulti <> 0 , " &
                                    "(SFS.FSDirectMulti * Employee.EmpCostRate * Employee.OverheadFactor) , " &
                                    "SFS.BillRate )),2) AS BillRate, " &
                                    "ROUND((IIF " &
                                    "( SFS.CostRate IS NULL OR SFS.CostRate = 0 , " &
                                    "Employee.EmpCostRate * Employee.Overheadfactor , " &
                                    "SFS.CostRate )),2) AS CostRate, " &
                                    "ROUND((IIF ( SFS.FSOTMulti IS NULL OR SFS.FSOTMulti = 0 , " &
                                    "Employee.EmpOTBillRate , " &
                                    "BillRate*SFS.FSOTMulti )),2) AS OTBillRate, " &
                                    "ROUND((IIF ( SFS.FSOTMulti IS NULL OR SFS.FSOTMulti = 0 , " &
                                    "Employee.EmpOTCostRate , " &
                                    "CostRate*SFS.FSOTMulti )),2) AS OTCostRate, " &
                                    "SFS.FSOTMulti, SFS.FSDirectMulti, SFS.FSBRmarkup, SFS.PriorityNumber, Employee.Overheadfactor"

                        ls_SQLStr = ls_SQLStr &
                                    " FROM Employee RIGHT JOIN (SELECT fsd.FSID, Project.ProjectID,  " &
                                    "	(IIF ( fsd.EGID IS NULL OR fsd.EGID = '' , " &
                                    "fsd.EmployeeID , EmployeeGroupDetail.EmployeeID )) AS calcEmployeeID,  " &
                                    "	(IIF ( fsd.AGID IS NULL OR fsd.AGID = '' , " &
                                    "fsd.ActivityID , ActivityGroupDetail.ActivityID )) AS calcActivityID,  " &
                                    "	fsd.EGID, fsd.AGID, fsd.FSBillRate AS BillRate, fsd.FSCostRate AS CostRate,  " &
                                    "	fsd.FSOTMulti, FSDirectMulti, PriorityNumber, FSBRMarkup,FS.Status " &
                                    " 	FROM Employee   	RIGHT JOIN (((((FeeScheduleDetail " &
                                    "fsd INNER JOIN FeeSchedule FS ON FS.FSID=FSD.FSID ) "
                        ls_SQLStr = ls_SQLStr &
                                    " LEFT JOIN ActivityGroupDetail   	" &
                                    "ON fsd.AGID =ActivityGroupDetail.AGID)   	LEFT JOIN EmployeeGroupDetail ON   	" &
                                    "fsd.EGID = EmployeeGroupDetail.EGID)   	" &
                                    "LEFT JOIN Employee AS Employee_1 ON   	fsd.EmployeeID = Employee_1.EmployeeID)   	" &
                                    "LEFT JOIN Project ON   	fsd.FSID = Project.FSID) ON   " &
                                    "	Employee.EmployeeID = EmployeeGroupDetail.EmployeeID   )  AS SFS ON Employee.EmployeeID = SFS.calcEmployeeID"

                        ' Unlike the SQL branch, the Active status and FSID are filtered here in
                        ' WHERE rather than in the join.
                        ls_SQLStr = ls_SQLStr &
                                    " WHERE SFS.Status='Active' AND " &
                                    " (SFS.EGID ='" & EmployeeID & "' OR sfs.calcemployeeid = '" & EmployeeID & "')" &
                                    " AND (SFS.AGID ='" & ID & "' OR sfs.calcactivityid = '" & ID & "')"
                        ls_SQLStr = ls_SQLStr & "AND SFS.FSID='" & ls_testFS & "'"
                        ls_SQLStr = ls_SQLStr & " ORDER By SFS.PriorityNumber"
                    End If
                    ls_Data = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLStr, True)
                    If Not ls_Data Is Nothing Then
                        If ls_Data.Rows.Count > 0 Then
                            ls_Brate = Convert.ToDouble(ls_Data.Rows(0)("BillRate"))
                        End If
                    End If
                End If
                ' A zero covers three cases: no fee schedule, no matching row, or a matching row
                ' whose rate is 0.
                If ls_Brate = 0 Then
                    ls_Brate = ls_Emprate
                End If

            Catch ex As Exception
                ' If the exception came before the employee rate was read, ls_Emprate is still 0
                ' and the result stays 0.
                If ls_Brate = 0 Then
                    ls_Brate = ls_Emprate
                End If
            End Try
        End Sub

        '********************************************************************
        '
        ' Purpose: This procedure caps the hours of each interval and carries
        '          the hours over the cap into the following intervals

        '**********************************************************************
        Private Function fp_EarlyFinishQueryBuild(pDataTable As DataTable) As DataTable

            Try

                Dim i As Integer
                Dim lint_ctr As Integer
                Dim ldec_OverFlow As Double
                ' The cap per interval is 40 hours for weeks and 9 × 20 = 180 when the interval is
                ' Month.
                Dim ldec_ToSubtract As Decimal = 40

                If ddInterval.SelectedItem.Text = "Month" Then
                    ldec_ToSubtract = 9 * 20
                End If

                ' Loop through each record in the datatable
                For i = 0 To pDataTable.Rows.Count - 1
                    ' Overflow is tracked per row and starts again at 0 for each record.
                    ldec_OverFlow = 0
                    ' Loop through every interval, and make sure that
                    ' this intervals totals are not over the hours of one interval
                    If pDataTable.Rows(i)("WEEK1") > ldec_ToSubtract Then
                        ldec_OverFlow = pDataTable.Rows(i)("WEEK1") - ldec_ToSubtract
                        pDataTable.Rows(i)("WEEK1") = ldec_ToSubtract
                    End If

                    ' Trace with a cap of 40: WEEK1 = 50, WEEK2 = 35, WEEK3 = 10. WEEK1 becomes 40
                    ' with overflow 10. WEEK2 becomes 40 and overflow drops to 5. WEEK3 becomes 15
                    ' and overflow resets to 0.
                    For lint_ctr = 2 To fi_NumberofIntervals
                        If pDataTable.Rows(i)("WEEK" & lint_ctr) > ldec_ToSubtract Then
                            ldec_OverFlow += pDataTable.Rows(i)("WEEK" & lint_ctr) - ldec_ToSubtract
                            pDataTable.Rows(i)("WEEK" & lint_ctr) = ldec_ToSubtract
                        Else
                            If pDataTable.Rows(i)("WEEK" & lint_ctr) + ldec_OverFlow > ldec_ToSubtract Then
                                ' Here the value is at most the cap, so value minus cap is zero or
                                ' negative. The overflow shrinks by the room this interval had
                                ' free.
                                ldec_OverFlow += pDataTable.Rows(i)("WEEK" & lint_ctr) - ldec_ToSubtract
                                pDataTable.Rows(i)("WEEK" & lint_ctr) = ldec_ToSubtract
                            Else
                                pDataTable.Rows(i)("WEEK" & lint_ctr) += ldec_OverFlow
                                ldec_OverFlow = 0
                            End If
                        End If
                    Next
                Next i

                ' Overflow still left after the last interval is not written to any column. If an
                ' exception occurs, no Return runs, so the function yields Nothing.
                Return pDataTable

            Catch ex As Exception
            End Try

        End Function

        Private Function fp_EarlyFinishDetailQueryBuild(pDataTable As DataTable) As DataTable
            Try
                Dim i As Integer
                Dim ls_EmployeeID As String
                Dim lint_ctr As Integer
                ' Keyed by EID plus "WEEK" plus the interval number, for example E1WEEK3. Each
                ' entry holds the hours already placed for that employee in that interval across
                ' all earlier rows.
                Dim ldec_OverFlow As New Dictionary(Of String, Decimal)
                Dim ldec_Found As Decimal
                Dim ldec_ToSubtract As Decimal = 40

                If ddInterval.SelectedItem.Text = "Month" Then
                    ldec_ToSubtract = 9 * 20
                End If

                ' Loop through each record in the datatable
                For i = 0 To pDataTable.Rows.Count - 1
                    ls_EmployeeID = pDataTable.Rows(i)("EID")
                    ' Found carries a row's excess forward into its later intervals. It resets for
                    ' each row, and anything left after the last interval is dropped.
                    ldec_Found = 0
                    ' Loop through every interval, and make sure that
                    ' this employee's intervals totals are not over the hours of one interval
                    For lint_ctr = 1 To fi_NumberofIntervals
                        ' Keys start at 0 the first time an employee and interval pair is seen.
                        If Not ldec_OverFlow.ContainsKey(ls_EmployeeID & "WEEK" & lint_ctr) Then ldec_OverFlow.Add(ls_EmployeeID & "WEEK" & lint_ctr, 0)
                        ' When the employee's interval is already full, the whole value is moved
                        ' into Found and the cell becomes 0.
                        If ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) = ldec_ToSubtract Then
                            ldec_Found += pDataTable.Rows(i)("WEEK" & lint_ctr)
                            pDataTable.Rows(i)("WEEK" & lint_ctr) = 0
                        Else
                            ' Trace with a cap of 40 for one employee: row 1 has WEEK1 = 30, so 30
                            ' is placed. Row 2 has WEEK1 = 20 and WEEK2 = 5. Its WEEK1 becomes 10
                            ' and Found becomes 10. Its WEEK2 then takes 5 + 10 = 15.
                            If pDataTable.Rows(i)("WEEK" & lint_ctr) + ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) > ldec_ToSubtract Then
                                ldec_Found += pDataTable.Rows(i)("WEEK" & lint_ctr) - (ldec_ToSubtract - ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr))
                                pDataTable.Rows(i)("WEEK" & lint_ctr) = (ldec_ToSubtract - ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr))
                                ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) += pDataTable.Rows(i)("WEEK" & lint_ctr)
                            Else
                                ' On this path the value plus the placed hours fits under the cap.
                                ' The subtraction below is therefore zero or negative, and Found
                                ' shrinks by the room filled.
                                If pDataTable.Rows(i)("WEEK" & lint_ctr) + ldec_Found + ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) > ldec_ToSubtract Then
                                    ldec_Found += pDataTable.Rows(i)("WEEK" & lint_ctr) - (ldec_ToSubtract - ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr))
                                    pDataTable.Rows(i)("WEEK" & lint_ctr) = (ldec_ToSubtract - ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr))
                                    ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) += pDataTable.Rows(i)("WEEK" & lint_ctr)
                                Else
                                    pDataTable.Rows(i)("WEEK" & lint_ctr) += ldec_Found
                                    ldec_Found = 0
                                    ldec_OverFlow(ls_EmployeeID & "WEEK" & lint_ctr) += pDataTable.Rows(i)("WEEK" & lint_ctr)
                                End If
                            End If
                        End If

                    Next
                Next i
                ' On an exception nothing is returned, so the caller receives Nothing.
                Return pDataTable

            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' Moves the anchor date 49 days forward, then saves the settings and refills the calendar
        ''' from the new date.
        ''' </summary>
        Private Sub fp_NextSevenWeeks()
            Dim ldte_date As Date

            ' CDate parses the text with the current culture. An unparsable value throws, since
            ' this method has no handler.
            ldte_date = CDate(txtPeriodIncluding.Text)
            Dim lstr_Date As String = gf_ConvertDateToString(ldte_date.Day, ldte_date.Month, ldte_date.Year)
            ' 49 days is exactly seven weeks, so the new date falls on the same weekday as the old
            ' one.
            Dim ldte_dateFuture As Date = DateAdd(DateInterval.Day, 49, DateValue(lstr_Date))
            txtPeriodIncluding.Text = CStr(ldte_dateFuture)
            fp_SaveCalViewUserSettings()
            fp_fillCalView()
        End Sub

        ''' <summary>
        ''' Mirrors fp_NextSevenWeeks, moving the anchor date 49 days back, then saving the settings
        ''' and refilling the calendar the same way.
        ''' </summary>
        Private Sub fp_PreviousSevenWeeks()
            Dim ldte_date As Date

            ldte_date = CDate(txtPeriodIncluding.Text)
            Dim lstr_Date As String = gf_ConvertDateToString(ldte_date.Day, ldte_date.Month, ldte_date.Year)
            Dim ldte_dateFuture As Date = DateAdd(DateInterval.Day, -49, DateValue(lstr_Date))
            txtPeriodIncluding.Text = CStr(ldte_dateFuture)
            fp_SaveCalViewUserSettings()
            fp_fillCalView()
        End Sub

        ''' <summary>
        ''' When conflict checking is ticked, counts the employee's other assignments whose date
        ''' range covers the start date, and shows an alert if there are any.
        ''' </summary>
        Private Sub fp_InformAboutConflicts(ByVal pStartDate As String, ByVal pEmployeeID As String, ByVal pLineID As String)
            Dim ls_lineItemID As String
            Dim ls_SQL As String
            Dim li_TotalConflicts As Int32
            Dim ls_Text As String

            If chk_Conflict.Checked Then

                If Not pStartDate Is DBNull.Value Then
                    If Not pEmployeeID Is DBNull.Value Then

                        ' An empty line ID adds no exclusion, so every assignment of the employee
                        ' is counted.
                        ls_lineItemID = Replace(pLineID.ToString, "'", "''")

                        ls_SQL = "SELECT COUNT(*) FROM " &
                            "EmployeeProjectData WHERE "

                        ls_SQL += "(EmployeeID = '" & Replace(pEmployeeID.ToString, "'", "''") & "') "

                        ' The value must be exactly "SQL" here, whereas fp_getGroupRates compares
                        ' it in upper case. Other providers use #date# literals and the {guid
                        ' {...}} form for LineID.
                        If Session("gs_DataProvider") = "SQL" Then
                            ' Both bounds are inclusive, so an assignment that starts or ends on
                            ' the start date counts as a conflict.
                            ls_SQL += "AND ((StartDate <= '" & MakeUSDATE(pStartDate, False) & "') and " &
                                    "(EndDate >= '" & MakeUSDATE(pStartDate, False) & "'))"
                            If ls_lineItemID <> "" Then
                                ls_SQL += " AND (LineID <> '" & ls_lineItemID & "');"
                            End If

                        Else
                            ls_SQL += "AND ((StartDate <= #" & MakeUSDATE(pStartDate, False) & "#) and " &
                                    "(EndDate >= #" & MakeUSDATE(pStartDate, False) & "#))"
                            If ls_lineItemID <> "" Then
                                ls_SQL += " AND (LineID <> {guid {" & ls_lineItemID & "}});"
                            End If
                        End If


                        ' The scalar COUNT is converted to Int32 for the comparisons below.
                        li_TotalConflicts = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"), True)

                        If li_TotalConflicts > 0 Then
                            ' One conflict gives "There is already a task assigned to …". Three
                            ' give "There are 3 tasks assigned to …".
                            If li_TotalConflicts > 1 Then
                                ls_Text = "There are " & CStr(li_TotalConflicts) & " tasks " &
                                    "assigned "
                            Else
                                ls_Text = "There is already a task assigned "
                            End If
                            ls_Text += "to " & pEmployeeID & " that conflicts with the "
                            ls_Text = ls_Text & "date of this task."
                            Alert.Show(ls_Text, , , , Page.Title)
                        End If
                    End If
                End If
            End If

        End Sub

        ' Gets the first day of the week from the settings and converts it
        ' to a day number (1 - 7).
        Private Sub fp_GetDefaults()

            ' Initialize the first day of the week.
            fs_FirstDay = "2"
            ' The setting defaults to the culture's DayNames(0), which in .NET is the Sunday name.
            ' The day name is converted to a number and kept in the session.
            Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection),
                 "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0),
                 False, "", False))
            Dim days As String()
            ' Get the first day of the week for this user
            days = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames

            If Trim(Session("FirstDayOfWeek")) = "" Then
                fs_FirstDayStr = days(0)
            Else
                ' A stored number n from 1 to 7 picks days(n − 1). For example, 2 picks days(1),
                ' the Monday name.
                fs_FirstDayStr = days(CDec(Session("FirstDayOfWeek")) - 1)
            End If

            ' Converts the start day of the week to a number (1 - 7).
            Select Case fs_FirstDayStr.ToLower
                Case days(1).ToLower
                    fs_FirstDay = "2"
                Case days(2).ToLower
                    fs_FirstDay = "3"
                Case days(3).ToLower
                    fs_FirstDay = "4"
                Case days(4).ToLower
                    fs_FirstDay = "5"
                Case days(5).ToLower
                    fs_FirstDay = "6"
                Case days(6).ToLower
                    fs_FirstDay = "7"
                Case Else
                    fs_FirstDay = "1"
            End Select

        End Sub

        'gets the dates for a given month
        Private Function fp_GetDateFilter(ByVal pDate As Date, Optional ByRef fromDate As String = "", Optional ByRef toDate As String = "", Optional ByVal pMakeUSDATE As Boolean = True) As String
            Dim li_Diff As Int16
            Dim ls_MinDate As String = "01/01/1900"
            Dim ls_MaxDate As String = "01/01/2099"

            ' The date goes through a culture-formatted string, and CDate reads it back below.
            ls_MinDate = pDate
            If ddInterval.SelectedValue = "Month" Then
                Dim ld_tempdate As Date = ls_MinDate
                ' In Month mode the start moves back to day 1 of its month. For example, day 15
                ' moves back 14 days.
                If ld_tempdate.Day <> 1 Then
                    ls_MinDate = DateAdd(DateInterval.Day, -1 * CDate(ls_MinDate).Day + 1, CDate(ls_MinDate))
                End If
                ' The end is one day before the same day 11 months later, so the range starts on
                ' day 1 and covers eleven calendar months.
                ls_MaxDate = DateAdd(DateInterval.Month, 11, CDate(ls_MinDate))
                ls_MaxDate = DateAdd(DateInterval.Day, -1, CDate(ls_MaxDate))
                fromDate = ls_MinDate
                toDate = ls_MaxDate
            Else
                ' Trace with a first day of Monday (2): a Wednesday (4) gives a diff of −2, which
                ' lands on Monday. A Sunday (1) gives +1, the following Monday, and the −7 step
                ' then returns to the Monday before. The range therefore always contains pDate.
                If Not CInt(Weekday(CDate(ls_MinDate), FirstDayOfWeek.Sunday)) = CInt(fs_FirstDay) Then
                    li_Diff = -1 * (Weekday(CDate(ls_MinDate), FirstDayOfWeek.Sunday) - CInt(fs_FirstDay))
                    ls_MinDate = DateAdd(DateInterval.Day, li_Diff, CDate(ls_MinDate))
                    If (li_Diff > 0) Then
                        ' Adjust to minus 1 week and use first of week value
                        ls_MinDate = DateAdd(DateInterval.Day, -7, CDate(ls_MinDate))
                    End If
                End If
                ' The end is the start plus six days, giving a seven-day range.
                ls_MaxDate = DateAdd("d", 6, CDate(ls_MinDate))
                ' Callers receive the range through the ByRef fromDate and toDate, as strings in
                ' the current culture's date format.
                fromDate = ls_MinDate
                fromDate = ls_MinDate
                toDate = ls_MaxDate
            End If
            If pMakeUSDATE Then
                ls_MinDate = MakeUSDATE(ls_MinDate, False)
                ls_MaxDate = MakeUSDATE(ls_MaxDate, False)
            End If
        End Function

    End Class
End Namespace
