' Works out whether a schedule caps the hours or expense units that an employee or vendor may log
' against a project item on a given day, and how much has already been logged against that cap.
' gp_ControlHoursUnits tries four schedule shapes in EmployeeProjectData, in this order: single
' resource with single item, single resource with an item group, resource group with single item,
' and group with group. The first shape whose active rows sum to a positive amount wins. For that
' shape it sums the matching TimeEntry or ExpenseLog rows between the schedule's earliest start
' and latest end, skipping the entry named by strTEELID when one is given, and returns both
' numbers through ByRef parameters. Each query is built as text for either the SQL provider or the
' Access-style provider that the session selects, and runs on the session's shared connection.
' EscapeSqlText and GuidLiteralText prepare values before they are put into that text.
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions


Partial Public Module mdlGProc

    ''' <summary>
    ''' IsExpense is 0 for hours (TimeEntry) and -1 for units (ExpenseLog). strID is the activity or
    ''' expense item, and strTEELID is the time or expense entry being saved, if any. The ByRef
    ''' outputs are only written when a schedule is found, or on the final fall-through and in the
    ''' Catch. A caller should therefore initialise them and should read ControlHoursUnitsPresent
    ''' before it trusts ControlHoursUnits or HoursUnitsAlreadyLogged. StartDate and EndDate return
    ''' the span used for the logged sum.
    ''' </summary>
    Public Sub gp_ControlHoursUnits(ByVal strProjectID As String, ByVal strEmpVendID As String, ByVal strID As String, ByVal IsExpense As Integer, ByRef HoursUnitsAlreadyLogged As Double, ByRef ControlHoursUnits As Double, ByRef ControlHoursUnitsPresent As Boolean, ByVal strTEELID As String, ByVal pDate As String, Optional ByRef StartDate As String = "", Optional ByRef EndDate As String = "")

        Try

            Dim strSQL As String
            Dim dt As DataTable
            ' iHoursUnits and iHUAL hold numbers as strings. Values from DataRow and the scalar
            ' call are converted implicitly and read back with CDbl, or assigned to the Double
            ' outputs.
            Dim iHoursUnits As String
            Dim iHUAL As String
            Dim strEGID As String
            Dim strAGID As String
            Dim strXGID As String

            ' An empty pDate means the check is made as of today.
            If pDate = "" Then
                Dim TodayDate As Date = Today
                pDate = TodayDate.ToString()
            End If

            ' A pDate that cannot be parsed makes Convert.ToDateTime throw, and control goes
            ' straight to the Catch before any output is set.
            Dim TheDate As Date = Convert.ToDateTime(pDate)
            ' The time part is dropped so that every schedule filter below compares against a date
            ' only, in the US format that MakeUSDATE produces.
            pDate = MakeUSDATE(TheDate.Date, False)

            ' All four inputs are escaped once here. Every later Trim(...) in the query text
            ' therefore embeds a value with its single quotes already doubled and must not be
            ' escaped again.
            strProjectID = EscapeSqlText(strProjectID)
            strEmpVendID = EscapeSqlText(strEmpVendID)
            strID = EscapeSqlText(strID)
            strTEELID = EscapeSqlText(strTEELID)

            ' Tier one reads schedule rows for exactly this resource and this item. SUM gives the
            ' cap, and MIN/MAX give the widest span of the rows that are active on pDate.
            strSQL = "SELECT SUM(Units) as Hours, Min(StartDate) as mStartDate, Max(EndDate) as mEndDate FROM EmployeeProjectData "
            ' IsExpense goes into the text as a bare number, so 0 and -1 match the flag values
            ' stored in EmployeeProjectData.
            strSQL = strSQL & "WHERE ((IsExpense=" & IsExpense & ") AND (ProjectID='" & Trim(strProjectID) & "') "

            'IF ITS NOT A GROUPING TRANSACTION THEN MAKE SURE THAT THEY ARE SINGLE RECORDS
            If String.IsNullOrEmpty(strTEELID) Then
                ' With no entry id, only plain rows count: group flags NULL or 0. When strTEELID
                ' is supplied this restriction is left off, so rows flagged as groups with the
                ' same EmployeeID and ID also add to the sum.
                strSQL = strSQL & " AND (IsEmployeeGroup IS NULL OR IsEmployeeGroup=0) AND (IsItemGroup IS NULL OR IsItemGroup = 0) "
            End If

            ' The session's gs_DataProvider value picks the literal syntax. "SQL" gets quoted date
            ' strings; anything else gets #date# literals as used by Access/Jet.
            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                ' A row is active when pDate lies inside its span, and a NULL bound counts as
                ' open. Example: on a mid-month pDate, a row with no StartDate and an EndDate at
                ' month end qualifies.
                strSQL = strSQL & "AND (StartDate <= '" & pDate & "' OR StartDate IS NULL) "
                strSQL = strSQL & "AND (EndDate >= '" & pDate & "' OR EndDate IS NULL) "
            Else
                strSQL = strSQL & "AND (StartDate <= #" & pDate & "# OR StartDate IS NULL) "
                strSQL = strSQL & "AND (EndDate >= #" & pDate & "# OR EndDate IS NULL) "
            End If
            strSQL = strSQL & "AND (EmployeeID='" & Trim(strEmpVendID) & "') AND (ID='" & Trim(strID) & "')) "
            ' Because the aggregate has no GROUP BY, HAVING returns no row at all when nothing
            ' matches or the total is not positive. Rows.Count is then 0 and the code falls
            ' through to the next tier.
            strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            ' gf_GetDataTable2 runs on the OleDbConnection kept in session under cnGlobal. A
            ' Nothing result is treated like an empty one and moves on to tier two.
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL, True)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    'GET THE NUMBER HOURS/UNITS SCHEDULED FOR THIS SUCKAH
                    If IsDBNull(dt.Rows(0).Item("Hours")) = False Then
                        ' Hours arrives as a number and is stored as text; CDbl below turns it
                        ' back into a Double.
                        iHoursUnits = dt.Rows(0).Item("Hours")
                    Else : iHoursUnits = "0"
                    End If

                    'GET THE STARTDATE
                    If IsDBNull(dt.Rows(0).Item("mStartDate")) = False Then
                        ' MIN and MAX skip NULLs. Example: two active rows of 20 and 10 units, one
                        ' with an end date and one without, give Hours 30 and mEndDate equal to
                        ' that single end date. The fixed far-past start is used only when every
                        ' StartDate is NULL.
                        StartDate = dt.Rows(0).Item("mStartDate")
                    Else : StartDate = "01/01/1990"
                    End If

                    'GET THE ENDDATE
                    If IsDBNull(dt.Rows(0).Item("mEndDate")) = False Then
                        ' The far-future end default applies only when every matching row has a
                        ' NULL EndDate, so the logged sum has no practical upper bound.
                        EndDate = dt.Rows(0).Item("mEndDate")
                    Else : EndDate = "01/01/2090"
                    End If

                    'IF THE NUMBER OF UNITS SCHEDULED IS GREATER THAN ZERO THEN FIND THE NUMBER OF UNITS BURNED
                    If CDbl(iHoursUnits) > 0 Then
                        'TELL THE WORLD IT IS OK TO CHECK AND SEND BACK THE DAX
                        ControlHoursUnitsPresent = True
                        ' From here on, the caller sees a cap equal to the scheduled total, and
                        ' the logged amount is filled in before the Exit Sub.
                        ControlHoursUnits = CDbl(iHoursUnits)
                        'SINGLE EMPLOYEE AND ACTIVITY OR EXPENSE
                        If IsExpense = 0 Then
                            ' The logged-hours query for tier one covers this employee, project
                            ' and activity within the schedule span.
                            strSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry "
                            strSQL = strSQL & "WHERE ((ProjectID='" & Trim(strProjectID) & "') AND (EmployeeID='" & Trim(strEmpVendID) & "') "
                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                ' StartDate and EndDate come from the schedule rows, not from
                                ' pDate. Hours logged on any day of the schedule's span count
                                ' toward the cap, not just those on pDate.
                                strSQL = strSQL & "AND (TEDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (TEDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (TEDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (TEDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If
                            strSQL = strSQL & "AND ActivityID='" & Trim(strID) & "' "
                            ' The entry being saved is excluded, so editing it does not count its
                            ' old hours against the new value.
                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    ' For the SQL provider the id is wrapped in braces as a quoted
                                    ' string, using the escaped text exactly as passed.
                                    strSQL = strSQL & "AND TEID <> '{" & Trim(strTEELID) & "}' "
                                Else
                                    ' For the Access-style provider the id must parse as a GUID
                                    ' and is written as a {guid {...}} literal. Text that does not
                                    ' parse throws and lands in the Catch.
                                    strSQL = strSQL & "AND TEID <> {guid {" & GuidLiteralText(strTEELID) & "}} "
                                End If
                            End If
                            strSQL = strSQL & ");"
                        ElseIf IsExpense = -1 Then
                            ' The expense version sums ExpenseLog.ELUnits for this employee,
                            ' project and expense item within the schedule span.
                            strSQL = "SELECT SUM(ExpenseLog.ELUnits) FROM ExpenseLog "
                            strSQL = strSQL & "WHERE (ProjectID='" & Trim(strProjectID) & "' "
                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (ELDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (ELDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (ELDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (ELDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If

                            ' Both branches add the same employee and item filters. They differ
                            ' only in how the ELID exclusion is written.
                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND EmployeeID='" & Trim(strEmpVendID) & "' AND ExpID='" & Trim(strID) & "' "
                                If strTEELID <> "" Then strSQL = strSQL & "AND ELID <> '{" & Trim(strTEELID) & "}' "
                                strSQL = strSQL & ");"
                            Else
                                strSQL = strSQL & "AND EmployeeID='" & Trim(strEmpVendID) & "' AND ExpID='" & Trim(strID) & "' "
                                If strTEELID <> "" Then strSQL = strSQL & "AND ELID <> {guid {" & GuidLiteralText(strTEELID) & "}}"
                                strSQL = strSQL & ");"
                            End If

                        End If


                        ' An empty scalar result is recorded as zero logged. Any other text is
                        ' converted to Double on assignment.
                        iHUAL = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
                        If iHUAL <> "" Then
                            HoursUnitsAlreadyLogged = iHUAL
                        Else : HoursUnitsAlreadyLogged = 0

                        End If
                        ' The first tier that yields a positive schedule ends the search. A plain
                        ' single-resource schedule therefore takes precedence over any group
                        ' schedule for the same resource and item.
                        Exit Sub
                    End If
                End If
            End If

            ' Tier two looks for a single-resource schedule whose item is flagged as a group:
            ' IsEmployeeGroup 0 and IsItemGroup non-zero.
            If IsExpense = 0 Then

                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                ' AGXGID returns the largest matching schedule ID. When several group rows match,
                ' only that one group id drives the logged-hours query below.
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "

                ' The join to ActivityGroupDetail is added only when strTEELID is given. The WHERE
                ' clause below then refers to ActivityGroupDetail.ActivityID, which exists only
                ' with that join.
                If String.IsNullOrEmpty(strTEELID) = False Then strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON EmployeeProjectData.ID = ActivityGroupDetail.AGID "

                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "
                strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & pDate & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & pDate & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & pDate & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & pDate & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                'IF THE TEELID IS BLANK THEN USE ID BECAUSE THIS TRANSACTION IS NOT A GROUPED TRANSACTION
                If String.IsNullOrEmpty(strTEELID) Then
                    ' Without an entry id, strID itself must be the scheduled row's ID. This is
                    ' the case where the group item is the one being charged directly.
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "

                    'IF THE TEELID IS NOT BLANK THEN USE ActivityGroupDetail.ActivityID BECAUSE THIS IS A GROUPED TRANSACTION 
                    '  THIS IS ESSENTIAL BECAUSE PEOPLE HAVE SCHEDULED MORE ACTIVITIES IN A GROUP THEN THEY HAVE CREATED. SO IF 
                    '  ActivityGroupDetail.ActivityID DO NOT HAVE ACTIVITY THEN THEY ARE NOT CONTROLLED.
                Else
                    ' With an entry id, strID is an activity and must be listed in the group's
                    ' ActivityGroupDetail rows. An activity missing from the group's detail finds
                    ' no schedule in this tier.
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ActivityGroupDetail.ActivityID = '" & Trim(strID) & "')) "
                End If
                ' As in tier one, HAVING drops the row when the group total is not positive, so
                ' the next tier is tried.
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            Else

                ' The expense form of tier two links item groups through ExpenseGroupDetail.XGID
                ' and matches the expense item by ExpID.
                strSQL = "SELECT Sum(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "
                If String.IsNullOrEmpty(strTEELID) = False Then strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON EmployeeProjectData.ID = ExpenseGroupDetail.XGID "

                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "

                'IF IT IS A GROUPED RECORD THEN ONLY PREVENT THEM FROM USING THE ORIGINATION EMPLOYEEID...THIS JUST PREVENTS ONE SIDE FROM OVERSPENDING
                'WE ALSO WANT TO OPEN UP THE UNIT LIMITS FOR GROUPED TRANSACTIONS
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                Else
                    ' Here the employee filter is written without a table prefix, while the
                    ' non-grouped branch uses EmployeeProjectData.EmployeeID.
                    strSQL = strSQL & "AND (EmployeeID='" & Trim(strEmpVendID) & "') "
                End If

                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & pDate & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & pDate & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & pDate & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & pDate & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                'IF THE TEELID IS BLANK THEN USE ID BECAUSE THIS TRANSACTION IS NOT A GROUPED TRANSACTION
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "
                    'IF THE TEELID IS NOT BLANK THEN USE ExpenseGroupDetail.ExpID BECAUSE THIS IS A GROUPED TRANSACTION 
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ExpenseGroupDetail.ExpID = '" & Trim(strID) & "')) "
                End If
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            End If

            ' dt is reused for each tier's schedule query; only the row from the latest query is
            ' read.
            dt = Nothing
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL, True)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    'GET THE NUMBER HOURS/UNITS SCHEDULED FOR THIS SUCKAH
                    If IsDBNull(dt.Rows(0).Item("Hours")) = False Then
                        ' The field handling here repeats tier one: NULL totals read as zero, and
                        ' NULL bounds take the far-past and far-future defaults.
                        iHoursUnits = dt.Rows(0).Item("Hours")
                    Else : iHoursUnits = "0"
                    End If

                    'GET THE STARTDATE
                    If IsDBNull(dt.Rows(0).Item("mStartDate")) = False Then
                        StartDate = dt.Rows(0).Item("mStartDate")
                    Else : StartDate = "01/01/1990"
                    End If

                    'GET THE ENDDATE
                    If IsDBNull(dt.Rows(0).Item("mEndDate")) = False Then
                        EndDate = dt.Rows(0).Item("mEndDate")
                    Else : EndDate = "01/01/2090"
                    End If

                    'IF THE NUMBER OF UNITS SCHEDULED IS GREATER THAN ZERO THEN FIND THE NUMBER OF UNITS BURNED
                    If CDbl(iHoursUnits) > 0 Then
                        'TELL THE WORLD IT IS OK TO CHECK AND SEND BACK THE DAX
                        ControlHoursUnitsPresent = True
                        ControlHoursUnits = CDbl(iHoursUnits)

                        'ADD GROUP TO GROUP W/ THE CONTROL VALUE SET TO THE SUM OF BOTH RECORDS                    
                        If IsExpense = 0 Then
                            ' Appending "" turns a DBNull group id into an empty string instead of
                            ' raising an error during conversion.
                            strAGID = dt.Rows(0).Item("AGXGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                            ' The logged sum covers every activity listed under the group, not
                            ' only strID. The whole item group shares one cap.
                            strSQL = strSQL & "FROM TimeEntry INNER JOIN ActivityGroupDetail ON TimeEntry.ActivityID = ActivityGroupDetail.ActivityID "
                            ' The group id is re-escaped here because it comes from the database
                            ' rather than from the already-escaped inputs.
                            strSQL = strSQL & "WHERE (ActivityGroupDetail.AGID='" & EscapeSqlText(CStr(strAGID)) & "') "

                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If

                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If

                            ' Logged hours still come from this employee and project only, because
                            ' this tier's schedule belongs to a single resource.
                            strSQL = strSQL & "AND (TimeEntry.ProjectID='" & Trim(strProjectID) & "') AND (TimeEntry.EmployeeID='" & Trim(strEmpVendID) & "');"

                        ElseIf IsExpense = -1 Then
                            ' For expenses the same MAX(ID) column carries the expense group id,
                            ' used here as an XGID.
                            strXGID = dt.Rows(0).Item("AGXGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                            ' Units logged against any expense item in the group count together
                            ' toward the group's cap.
                            strSQL = strSQL & "FROM ExpenseLog INNER JOIN ExpenseGroupDetail ON ExpenseLog.ExpID = ExpenseGroupDetail.ExpID "
                            strSQL = strSQL & "WHERE ((ExpenseGroupDetail.XGID='" & EscapeSqlText(CStr(strXGID)) & "') "

                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If
                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If
                            ' As for time, the expense sum is limited to this employee and
                            ' project.
                            strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & Trim(strProjectID) & "') AND (ExpenseLog.EmployeeID='" & Trim(strEmpVendID) & "'));"
                        End If

                        iHUAL = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
                        If iHUAL <> "" Then
                            HoursUnitsAlreadyLogged = iHUAL
                        Else : HoursUnitsAlreadyLogged = 0

                        End If
                        ' Tier two was found, so the group-resource tiers below are skipped.
                        Exit Sub
                    End If
                End If
            End If

            ' Tier three covers a resource group scheduled on a single item: IsEmployeeGroup
            ' non-zero and IsItemGroup 0.
            If IsExpense = 0 Then

                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                ' EGID returns the largest EmployeeID among the matching schedule rows. For a
                ' group schedule that value is the employee group's id.
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID FROM EmployeeProjectData "
                ' With an entry id, schedule rows are matched through EmployeeGroupDetail, so a
                ' member of the group finds the group's schedule.
                If String.IsNullOrEmpty(strTEELID) = False Then strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID "

                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "

                'IF ITS A GROUPED TRANSACTION THEN  USE EmployeeGroupDetail.EmployeeID AS THE INNER GROUP TO BREAK THEM UP
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                Else
                    ' The member's own id is checked against the detail rows. Without an entry id,
                    ' strEmpVendID must equal the schedule's EmployeeID directly.
                    strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & Trim(strEmpVendID) & "') "
                End If

                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & pDate & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & pDate & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & pDate & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & pDate & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If

                ' The item must be strID itself, since in this tier the item side is not grouped.
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup = 0) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            Else

                strSQL = "SELECT Sum(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID FROM EmployeeProjectData "
                ' The expense form of tier three uses the same EmployeeGroupDetail link as the
                ' time form.
                If String.IsNullOrEmpty(strTEELID) = False Then strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID "

                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "

                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                Else
                    strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & Trim(strEmpVendID) & "') "
                End If

                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & pDate & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & pDate & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & pDate & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & pDate & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If

                ' Like the time form, this requires a group resource and a single item whose ID is
                ' strID.
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup = 0) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            End If

            dt = Nothing
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL, True)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    'GET THE NUMBER HOURS/UNITS SCHEDULED FOR THIS SUCKAH
                    If IsDBNull(dt.Rows(0).Item("Hours")) = False Then
                        iHoursUnits = dt.Rows(0).Item("Hours")
                    Else : iHoursUnits = "0"
                    End If

                    'GET THE STARTDATE
                    If IsDBNull(dt.Rows(0).Item("mStartDate")) = False Then
                        StartDate = dt.Rows(0).Item("mStartDate")
                    Else : StartDate = "01/01/1990"
                    End If

                    'GET THE ENDDATE
                    If IsDBNull(dt.Rows(0).Item("mEndDate")) = False Then
                        EndDate = dt.Rows(0).Item("mEndDate")
                    Else : EndDate = "01/01/2090"
                    End If

                    'IF THE NUMBER OF UNITS SCHEDULED IS GREATER THAN ZERO THEN FIND THE NUMBER OF UNITS BURNED
                    If CDbl(iHoursUnits) > 0 Then
                        'TELL THE WORLD IT IS OK TO CHECK AND SEND BACK THE DAX
                        ControlHoursUnitsPresent = True
                        ControlHoursUnits = CDbl(iHoursUnits)

                        'ADD GROUP TO GROUP W/ THE CONTROL VALUE SET TO THE SUM OF BOTH RECORDS
                        If IsExpense = 0 Then
                            ' The group id taken from the schedule row selects which group's
                            ' members share the cap.
                            strEGID = dt.Rows(0).Item("EGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                            ' Joining through EmployeeGroupDetail makes time logged by every
                            ' member of the group count toward one shared cap.
                            strSQL = strSQL & "FROM TimeEntry INNER JOIN EmployeeGroupDetail ON TimeEntry.EmployeeID = EmployeeGroupDetail.EmployeeID "
                            strSQL = strSQL & "WHERE (EmployeeGroupDetail.EGID='" & EscapeSqlText(CStr(strEGID)) & "') "

                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If
                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If
                            ' The logged sum is limited to this project and activity, but it does
                            ' not filter on the calling employee, so other members' hours are
                            ' included.
                            strSQL = strSQL & "AND (TimeEntry.ProjectID='" & Trim(strProjectID) & "') AND (TimeEntry.ActivityID='" & Trim(strID) & "');"


                        ElseIf IsExpense = -1 Then
                            ' The same EGID column gives the employee group for the expense form.
                            strEGID = dt.Rows(0).Item("EGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                            ' Expense units logged by every member of the group are summed
                            ' together.
                            strSQL = strSQL & "FROM ExpenseLog INNER JOIN EmployeeGroupDetail ON ExpenseLog.EmployeeID = EmployeeGroupDetail.EmployeeID "
                            strSQL = strSQL & "WHERE ((EmployeeGroupDetail.EGID='" & EscapeSqlText(CStr(strEGID)) & "') "

                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If
                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If
                            ' The filters are project and expense item only, so all members' units
                            ' count against the group's cap.
                            strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & Trim(strProjectID) & "') AND (ExpenseLog.ExpID ='" & Trim(strID) & "'));"
                        End If

                        iHUAL = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))
                        If iHUAL <> "" Then
                            HoursUnitsAlreadyLogged = iHUAL
                        Else : HoursUnitsAlreadyLogged = 0
                        End If

                        ' Tier three was found, so tier four is not queried.
                        Exit Sub
                    End If
                End If
            End If

            ' Tier four covers a resource group scheduled on an item group, the last shape tried
            ' before the check reports that no control exists.
            If IsExpense = 0 Then

                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "
                Else
                    ' Both joins are needed to resolve a member employee and a member activity.
                    ' The parentheses around the first join follow the nesting that Access/Jet
                    ' requires when several joins are chained.
                    strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM (EmployeeProjectData "
                    strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID) "
                    strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON EmployeeProjectData.ID = ActivityGroupDetail.AGID "
                End If

                ' The project and IsExpense filters match those of the earlier tiers.
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "

                'IF ITS A GROUPED TRANSACTION THEN  USE EmployeeGroupDetail.EmployeeID AS THE INNER GROUP TO BREAK THEM UP
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                Else
                    ' With an entry id, the caller must be listed in the employee group's detail
                    ' rows.
                    strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & Trim(strEmpVendID) & "') "
                End If

                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(pDate, False) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(pDate, False) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(pDate, False) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(pDate, False) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If

                'IF THE TEELID IS LEFT YOU ARE CREATING THE GROUP OBJECT OR YOU ARE CREATING SINGLE RESOURCE. THIS IS SO YOU CAN CREATE SINGLE RESOURCE ENTRIES WITH NON CONFORMING DATA INTO NEW OR EXISTING GROUPS
                If String.IsNullOrEmpty(strTEELID) Then
                    ' Without an entry id, strID is compared with the schedule row's own ID, so
                    ' the group item being charged is matched directly.
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "
                Else
                    'IF THE TEELID IS LEFT YOU ARE ADDING A NEW ITEM TO AN EXISTING GROUP SO THIS FUNCTION HAS TO ENSURE THAT THE PARENT EMPLOYEE GROUP IS NOT
                    'SPENDING ACTIVITIES THAT ARE NOT SCHEDULED FOR THAT ACTIVITY GROUP EITHER
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ActivityGroupDetail.ActivityID = '" & Trim(strID) & "')) "
                End If
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            Else

                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "
                Else
                    strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM (EmployeeProjectData "
                    strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID) "
                    ' The expense form joins ExpenseGroupDetail on XGID in place of
                    ' ActivityGroupDetail.
                    strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON EmployeeProjectData.ID = ExpenseGroupDetail.XGID "
                End If

                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & Trim(strProjectID) & "') "

                If String.IsNullOrEmpty(strTEELID) Then
                    strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & Trim(strEmpVendID) & "') "
                Else
                    strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & Trim(strEmpVendID) & "') "
                End If

                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(pDate, False) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(pDate, False) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(pDate, False) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(pDate, False) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If

                'IF THE TEELID IS LEFT YOU ARE CREATING THE GROUP OBJECT OR YOU ARE CREATING SINGLE RESOURCE. THIS IS SO YOU CAN CREATE SINGLE RESOURCE ENTRIES WITH NON CONFORMING DATA INTO NEW OR EXISTING GROUPS
                If String.IsNullOrEmpty(strTEELID) Then
                    ' For expenses, both group flags must be exactly -1 here, whereas the time
                    ' form accepts any non-zero flag.
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = -1) AND (EmployeeProjectData.IsItemGroup = -1) AND (EmployeeProjectData.ID = '" & Trim(strID) & "')) "
                Else
                    'IF THE TEELID IS LEFT YOU ARE ADDING A NEW ITEM TO AN EXISTING GROUP SO THIS FUNCTION HAS TO ENSURE THAT THE PARENT EMPLOYEE GROUP IS NOT
                    'SPENDING ACTIVITIES THAT ARE NOT SCHEDULED FOR THAT ACTIVITY GROUP EITHER
                    strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = -1) AND (EmployeeProjectData.IsItemGroup = -1) AND (ExpenseGroupDetail.ExpID = '" & Trim(strID) & "')) "
                End If
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"

            End If

            dt = Nothing
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), strSQL, True)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then

                    'GET THE NUMBER HOURS/UNITS SCHEDULED FOR THIS SUCKAH
                    If IsDBNull(dt.Rows(0).Item("Hours")) = False Then
                        iHoursUnits = dt.Rows(0).Item("Hours")
                    Else : iHoursUnits = "0"
                    End If


                    'GET THE STARTDATE
                    If IsDBNull(dt.Rows(0).Item("mStartDate")) = False Then
                        StartDate = dt.Rows(0).Item("mStartDate")
                    Else : StartDate = "01/01/1990"
                    End If

                    'GET THE ENDDATE
                    If IsDBNull(dt.Rows(0).Item("mEndDate")) = False Then
                        EndDate = dt.Rows(0).Item("mEndDate")
                    Else : EndDate = "01/01/2090"
                    End If

                    'IF THE NUMBER OF UNITS SCHEDULED IS GREATER THAN ZERO THEN FIND THE NUMBER OF UNITS BURNED
                    If CDbl(iHoursUnits) > 0 Then
                        'TELL THE WORLD IT IS OK TO CHECK AND SEND BACK THE DAX
                        ControlHoursUnitsPresent = True
                        ControlHoursUnits = CDbl(iHoursUnits)
                        'ADD GROUP TO GROUP W/ THE CONTROL VALUE SET TO THE SUM OF BOTH RECORDS
                        If IsExpense = 0 Then
                            ' Both group ids come from the same schedule row, so the logged sum
                            ' uses the employee group and activity group paired in that row.
                            strEGID = dt.Rows(0).Item("EGID") & ""
                            strAGID = dt.Rows(0).Item("AGXGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                            ' Two joins restrict the sum to entries made by a member of the
                            ' employee group on an activity in the activity group.
                            strSQL = strSQL & "FROM (TimeEntry INNER JOIN EmployeeGroupDetail ON TimeEntry.EmployeeID = EmployeeGroupDetail.EmployeeID) "
                            strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON TimeEntry.ActivityID = ActivityGroupDetail.ActivityID "
                            strSQL = strSQL & "WHERE (EmployeeGroupDetail.EGID='" & EscapeSqlText(CStr(strEGID)) & "') "
                            strSQL = strSQL & "AND (ActivityGroupDetail.AGID='" & EscapeSqlText(CStr(strAGID)) & "') "

                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If

                            'IF THE STRTEELID IS LEFT THEN ITS A NORMAL TRANSACTION...MORE NORMAL TRANSACTIONS CAN BE ADDED
                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If

                            ' Only the project filter remains, so the cap is shared by every
                            ' member across every listed activity.
                            strSQL = strSQL & "AND (TimeEntry.ProjectID='" & Trim(strProjectID) & "');"

                        ElseIf IsExpense = -1 Then
                            ' The same two columns supply the employee group and the expense group
                            ' for the expense form.
                            strEGID = dt.Rows(0).Item("EGID") & ""
                            strXGID = dt.Rows(0).Item("AGXGID") & ""

                            'THIS IS THE BIG DOG
                            strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                            ' Expense units are counted only when both the spender and the item
                            ' belong to the scheduled groups.
                            strSQL = strSQL & "FROM (ExpenseLog INNER JOIN EmployeeGroupDetail ON ExpenseLog.EmployeeID = EmployeeGroupDetail.EmployeeID) "
                            strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON ExpenseLog.ExpID = ExpenseGroupDetail.ExpID "
                            strSQL = strSQL & "WHERE ((EmployeeGroupDetail.EGID='" & EscapeSqlText(CStr(strEGID)) & "') "

                            strSQL = strSQL & "AND (ExpenseGroupDetail.XGID='" & EscapeSqlText(CStr(strXGID)) & "') "
                            If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(StartDate, False) & "') "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(EndDate, False) & "') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(StartDate, False) & "#) "
                                strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(EndDate, False) & "#) "
                            End If

                            If strTEELID <> "" Then
                                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & Trim(strTEELID) & "}') "
                                Else
                                    strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & GuidLiteralText(strTEELID) & "}}) "
                                End If
                            End If
                            ' Only the project filter follows, so all members and all items of the
                            ' pair share one cap.
                            strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & Trim(strProjectID) & "'));"
                        End If

                        ' The same empty-result rule applies: an empty scalar means nothing has
                        ' been logged yet.
                        iHUAL = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))

                        If iHUAL <> "" Then
                            HoursUnitsAlreadyLogged = iHUAL
                        Else : HoursUnitsAlreadyLogged = 0

                        End If
                        ' Tier four was found, so the final fall-through is skipped.
                        Exit Sub

                    End If
                End If
            End If

            ' None of the four tiers produced a positive schedule, so the item is reported as
            ' uncontrolled. ControlHoursUnits and HoursUnitsAlreadyLogged keep whatever values the
            ' caller passed in.
            ControlHoursUnitsPresent = False
            Exit Sub

        Catch ex As Exception
            ' Any failure is logged, and nothing is rethrown to the caller.
            gp_LogExceptionHandler(ex, True, "")
            ' If a cap was already found before the failure, logged is set equal to it. Example:
            ' cap 40 with 32 logged becomes 40 and 40. If no cap was found,
            ' ControlHoursUnitsPresent keeps the caller's value.
            If ControlHoursUnitsPresent Then HoursUnitsAlreadyLogged = ControlHoursUnits
        End Try
    End Sub

    ''' <summary>
    ''' Doubles each single quote so that the value stays inside a '...' SQL literal. Example: ab'c
    ''' becomes ab''c. Nothing becomes an empty string, which lets the later Trim and concatenation
    ''' run without a null check.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses the trimmed text as a GUID and returns it in the hyphenated form without braces, so
    ''' input written with or without braces gives the same output. Non-GUID text makes Guid.Parse
    ''' throw a FormatException.
    ''' </summary>
    Private Function GuidLiteralText(ByVal value As String) As String
        Return Guid.Parse(Trim(value)).ToString("D")
    End Function


End Module
