' Splits one time entry's hours into a normal part and an overtime or comp-time part, using the
' employee's standard day, week and comp-time limits and the hours already logged in the TimeEntry
' table. A caller sets EmployeeDataTable, aHours and TimeEntryDate, and optionally ActivityCode,
' FirstDayOfWeek and the leave flag, then calls CalculateOverTimeCompTime and reads back aHours,
' ExtraHours, IsOTEntry and IsCompTimeEntry. The constructor loads the leave activity codes, and
' CalculateStartDateEndDate turns the entry date into the week or comp-time window that
' GetLoggedHours sums over. Every query runs through gf_ExecuteQueryScalar on the connection
' passed to the constructor.
Namespace BQTimeEntry
    Public Class CalculateCompTimeOverTime
        Private _connection As System.Data.SqlClient.SqlConnection = Nothing
        ''' <summary>
        ''' Per-day, per-week and comp-time limits loaded from the employee row; a value of 0
        ''' switches that limit's check off in CalculateOverTimeCompTime.
        ''' </summary>
        Private _PerDayHours As Double = 0.0
        Private _PerWeekHours As Double = 0.0
        Private _CompTimeHours As Double = 0.0
        Private _CompTimeFrequency As CompTimeFrequency = CompTimeFrequency.Weekly
        Private _DBtype As DataBaseType = DataBaseType.MSAccess
        Private _EmpDataTable As DataTable = Nothing
        ''' <summary>
        ''' Hours of the entry being checked; after a calculation it holds only the normal part,
        ''' while _ExtraHours holds the overtime or comp-time part.
        ''' </summary>
        Private _aHours As Double = 0.0
        Private _ExtraHours As Double = 0.0
        Private _IsOTChecked As Boolean = False
        Private _IsOTEntry As Boolean = False
        Private _CompTime As Boolean = False
        Private _TEDate As Date = Now
        ''' <summary>
        ''' Start and end of the current window, rebuilt from _TEDate by CalculateStartDateEndDate.
        ''' </summary>
        Private _StartDate As Date
        Private _EndDate As Date
        ''' <summary>
        ''' Uses Weekday numbering with Sunday = 1, the same numbering the window code compares
        ''' against.
        ''' </summary>
        Private _FirstDayOfWeek As Integer = vbSunday
        ''' <summary>
        ''' Sums filled by GetLoggedHours for the entry's day, its week and its comp-time window.
        ''' </summary>
        Private _AlreadyLoggedHoursDay As Double = 0.0
        Private _AlreadyLoggedHoursPerWeek As Double = 0.0
        Private _AlreadyLoggedHoursCTFrequency As Double = 0.0
        ''' <summary>
        ''' Five slots, of which slots 0 to 3 receive the vacation, sick, holiday and comp leave
        ''' codes.
        ''' </summary>
        Private _CustomizableActivityCodes() As String = New String(4) {}
        Private _ActivityCode As String = String.Empty
        Private _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL As Boolean = False

        ''' <summary>
        ''' Loads the leave codes at construction, so the connection must already be usable here; a
        ''' failed lookup just keeps the default code.
        ''' </summary>
        Public Sub New(Connection As SqlClient.SqlConnection, DataBaseType As DataBaseType)
            _connection = Connection
            _DBtype = DataBaseType
            GetCustomizableActivityCodes()
        End Sub
        Public WriteOnly Property EmployeeDataTable As DataTable
            Set(value As DataTable)
                _EmpDataTable = value
                ' Every limit comes from row 0 only, so the table needs at least one row; an empty
                ' cell becomes 0, which turns that limit's check off.
                _PerDayHours = IIf(_EmpDataTable.Rows(0)("StandardDayHours").ToString = "", 0, _EmpDataTable.Rows(0)("StandardDayHours"))
                _PerWeekHours = IIf(_EmpDataTable.Rows(0)("StandardHours").ToString = "", 0, _EmpDataTable.Rows(0)("StandardHours"))
                _CompTimeHours = IIf(_EmpDataTable.Rows(0)("CompTimeHours").ToString = "", 0, _EmpDataTable.Rows(0)("CompTimeHours"))
                ' A null AutoOTCheck becomes False, so only the comp-time branch of the
                ' calculation can run.
                _IsOTChecked = IIf(_EmpDataTable.Rows(0)("AutoOTCheck") Is System.DBNull.Value, 0, _EmpDataTable.Rows(0)("AutoOTCheck"))
                ' A null frequency becomes the enum member with value 1. The window dates are not
                ' rebuilt here, but GetLoggedHours rebuilds them before it queries.
                _CompTimeFrequency = IIf(IsDBNull(_EmpDataTable.Rows(0)("CompTimeFreq")), 1, _EmpDataTable.Rows(0)("CompTimeFreq"))

            End Set
        End Property
        Public WriteOnly Property ActivityCode As String
            Set(value As String)
                _ActivityCode = value
            End Set
        End Property
        Public ReadOnly Property EmpPerDayHours As Double
            Get
                Return _PerDayHours
            End Get
        End Property
        Public ReadOnly Property EmpPerWeekHours As Double
            Get
                Return _PerWeekHours
            End Get
        End Property
        Public ReadOnly Property IsOTEntry As Boolean
            Get
                Return _IsOTEntry
            End Get
        End Property
        Public ReadOnly Property IsCompTimeEntry As Boolean
            Get
                Return _CompTime
            End Get
        End Property
        Public ReadOnly Property CompTimeHours As Double
            Get
                Return _CompTimeHours
            End Get
        End Property
        Public ReadOnly Property CompTimeFrequency As CompTimeFrequency
            Get
                Return _CompTimeFrequency
            End Get
        End Property
        Public Property aHours As Double
            Get
                Return _aHours
            End Get
            Set(ByVal value As Double)
                _aHours = value
                ' The calculation overwrites _aHours with the normal part. Clearing ExtraHours
                ' here means each calculation starts from newly entered hours, so set aHours again
                ' before every recalculation; otherwise the split is applied to an already split
                ' value.
                _ExtraHours = 0.0
            End Set
        End Property
        Public ReadOnly Property ExtraHours As Double
            Get
                Return _ExtraHours
            End Get
        End Property
        Public Property TimeEntryDate As Date
            Get
                Return _TEDate
            End Get
            Set(value As Date)
                _TEDate = value
                ' Rebuilds the window at once so StartDate and EndDate follow the new date.
                _StartDate = _TEDate
                CalculateStartDateEndDate()
            End Set
        End Property
        Public Property IGNORE_OTRatesFor_COMP_VAC_SICK_HOL As Boolean
            Get
                Return _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
            End Get
            Set(ByVal value As Boolean)
                _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = value
            End Set
        End Property
        Public WriteOnly Property FirstDayOfWeek As Integer
            Set(value As Integer)
                _FirstDayOfWeek = value
                ' Rebuilds the window because the weekly and bi-weekly cases align on this day.
                CalculateStartDateEndDate()
            End Set
        End Property
        Private Sub CalculateStartDateEndDate()

            ' Resets the start to the entry date so every case works from the entry itself and not
            ' from a window computed earlier.
            _StartDate = CStr(_TEDate)
            Select Case _CompTimeFrequency
                Case CompTimeFrequency.BiWeekly
                    ' Example with a Monday week start (2): a Wednesday (4) gives -(4 - 2) = -2,
                    ' which is the Monday before. A Sunday (1) gives +1, which is the next Monday,
                    ' so 7 days are taken off to land on the Monday before.
                    If Weekday(_StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) <> _FirstDayOfWeek Then
                        Dim lintDays As Short = CType(-1 * (Weekday(_StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) - _FirstDayOfWeek), Short)
                        _StartDate = DateAdd(DateInterval.Day, lintDays, _StartDate)
                        If lintDays > 0 Then
                            _StartDate = DateAdd(DateInterval.Day, -7, _StartDate)
                        End If
                    End If
                    ' The 14 days begin at the start of the entry's own week, so a Wednesday entry
                    ' with a Monday start covers that Monday through the Sunday of the following
                    ' week.
                    _EndDate = DateAdd("d", 13, _StartDate)

                Case CompTimeFrequency.Daily
                    _EndDate = _StartDate

                Case CompTimeFrequency.Monthly
                    ' The day of the month minus one is stepped back, e.g. 18 February 2024 gives
                    ' 17 days back to 1 February; adding one month and taking off one day gives 29
                    ' February.
                    Dim Days As Short = CType(Val(CStr(DatePart(DateInterval.Day, _StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))) - 1, Short)
                    _StartDate = DateAdd(DateInterval.Day, -1 * Days, _StartDate)
                    _EndDate = DateAdd(DateInterval.Month, 1, _StartDate)
                    _EndDate = DateAdd(DateInterval.Day, -1, _EndDate)

                Case CompTimeFrequency.SemiMonthly
                    ' Day-first date strings are built only for exactly this pattern; otherwise the
                    ' dates are built from their parts. The halves are the 1st
                    ' to the 15th and the 16th to the month's last day.
                    If System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = "d/MM/yyyy" Then
                        ' Example: an entry on 20 March falls in the second half, giving 16 March
                        ' to 31 March.
                        If _StartDate.Day < 16 Then
                            _StartDate = CDate("#1/" & _StartDate.Month & "/" & _StartDate.Year & "#")
                            _EndDate = CDate("#15/" & _StartDate.Month & "/" & _StartDate.Year & "#")
                        Else
                            _StartDate = CDate("#16/" & _StartDate.Month & "/" & _StartDate.Year & "#")
                            _EndDate = CDate("#" & System.DateTime.DaysInMonth(_StartDate.Year, _StartDate.Month) & "/" & _StartDate.Month & "/" & _StartDate.Year & "#")
                        End If
                    Else
                        If _StartDate.Day < 16 Then
                            _StartDate = New Date(_StartDate.Year, _StartDate.Month, 1)
                            _EndDate = New Date(_StartDate.Year, _StartDate.Month, 15)
                        Else
                            _StartDate = New Date(_StartDate.Year, _StartDate.Month, 16)
                            _EndDate = New Date(_StartDate.Year, _StartDate.Month, System.DateTime.DaysInMonth(_StartDate.Year, _StartDate.Month))
                        End If
                    End If

                Case CompTimeFrequency.Weekly
                    If Weekday(_StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) <> _FirstDayOfWeek Then
                        Dim lintDays As Short = CType(-1 * (Weekday(_StartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) - _FirstDayOfWeek), Short)
                        _StartDate = DateAdd(DateInterval.Day, lintDays, _StartDate)
                        If lintDays > 0 Then
                            _StartDate = DateAdd(DateInterval.Day, -7, _StartDate)
                        End If
                    End If
                    _EndDate = DateAdd("d", 6, _StartDate)


                Case CompTimeFrequency.Yearly
                    ' Both literals name the same calendar days whatever the culture: 1 January to
                    ' 31 December of the entry's year.
                    _StartDate = CDate("#1/1/" & _StartDate.Year & "#")
                    _EndDate = CDate("#December 31 " & _StartDate.Year & "#")
                ' Any other frequency leaves the start at the entry date and keeps the previous
                ' end date.
                Case Else

            End Select
        End Sub
        ''' <summary>
        ''' Sums an employee's hours on one project and activity across all dates. Apostrophes are
        ''' doubled so the ids fit inside the quoted SQL literals, and an empty scalar result is
        ''' read as zero hours.
        ''' </summary>
        Public Function GetLoggedHours(ByVal EmployeeID As String, ByVal ProjectID As String, ByVal ActivityID As String) As Double
            Dim Value As String = String.Empty
            Dim CommandString As String = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                     "WHERE EmployeeID = '" & Replace(EmployeeID, "'", "''") & "' AND ProjectID = '" & Replace(ProjectID, "'", "''") & "' AND " & _
                     "ActivityID='" & Replace(ActivityID, "'", "''") & "';"
            Dim OvertimeDay As String = gf_ExecuteQueryScalar(CommandString, _connection, True)

            If String.IsNullOrEmpty(OvertimeDay) Then
                Return 0.0
            Else
                Return CDbl(OvertimeDay)
            End If

        End Function
        ''' <summary>
        ''' Fills the three logged-hour sums that CalculateOverTimeCompTime compares against the
        ''' limits: the entry's day, its week and its comp-time window. _EmpDataTable must be set
        ''' first, because the employee id is read from its first row.
        ''' </summary>
        Protected Sub GetLoggedHours()
            Dim CommandString As String = String.Empty
            Dim EmployeeID As String = Replace(Convert.ToString(_EmpDataTable.Rows(0)("EmployeeID")), "'", "''")
            _StartDate = _TEDate
            ' SQL Server takes quoted date literals and Access takes # delimiters; with any other
            ' database type the command stays empty apart from the appended filters.
            If _DBtype = DataBaseType.SQL Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                "WHERE EmployeeID = '" & EmployeeID & "' AND TimeEntry.TEDate = '" & MakeUSDATE(_StartDate) & "'"

            ElseIf _DBtype = DataBaseType.MSAccess Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                "WHERE EmployeeID = '" & EmployeeID & "' AND TimeEntry.TEDate = #" & MakeUSDATE(_StartDate) & "#"

            End If
            ' When the leave flag is set, hours booked to the four default leave activities are
            ' left out of the daily sum, so leave does not push later work into overtime.
            If _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL Then
                CommandString += " AND (TimeEntry.ActivityID <> '" & gs_DefaultGENHOL & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENVAC & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENSICK & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENCOMP & "')"
            End If
            CommandString += ";"
            Dim OvertimeDay As String = gf_ExecuteQueryScalar(CommandString, _connection, True)


            If String.IsNullOrEmpty(OvertimeDay) Then
                _AlreadyLoggedHoursDay = 0.0
            Else
                _AlreadyLoggedHoursDay = CDbl(OvertimeDay)
            End If

            ' The weekly limit always uses a one-week window, whatever the comp-time frequency, so
            ' the frequency is switched to Weekly only for this query and restored before the
            ' third sum.
            Dim CurrentCompTimeFrequency = _CompTimeFrequency
            _CompTimeFrequency = CompTimeFrequency.Weekly
            Call CalculateStartDateEndDate()

            If _DBtype = DataBaseType.SQL Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                                "WHERE EmployeeID = '" & EmployeeID & "' AND " & _
                                "TimeEntry.TEDate BETWEEN '" & MakeUSDATE(_StartDate) & "' AND '" & MakeUSDATE(_EndDate) & "'"
            ElseIf _DBtype = DataBaseType.MSAccess Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                                "WHERE EmployeeID = '" & EmployeeID & "' AND " & _
                                "TimeEntry.TEDate BETWEEN #" & MakeUSDATE(_StartDate) & "# AND #" & MakeUSDATE(_EndDate) & "#"

            End If
            ' The same leave exclusion applied to the weekly sum.
            If _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL Then
                CommandString += " AND (TimeEntry.ActivityID <> '" & gs_DefaultGENHOL & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENVAC & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENSICK & "' "
                CommandString += " AND TimeEntry.ActivityID <> '" & gs_DefaultGENCOMP & "')"
            End If
            CommandString += ";"


            OvertimeDay = gf_ExecuteQueryScalar(CommandString, _connection, True)

            If String.IsNullOrEmpty(OvertimeDay) Then
                _AlreadyLoggedHoursPerWeek = 0.0
            Else
                _AlreadyLoggedHoursPerWeek = CDbl(OvertimeDay)
            End If

            ' Restoring the employee's own frequency and rebuilding the window gives the range
            ' that is compared with CompTimeHours.
            _CompTimeFrequency = CType(CurrentCompTimeFrequency, BQWCFAPIClass.BQTimeEntry.CompTimeFrequency)
            Call CalculateStartDateEndDate()

            If _DBtype = DataBaseType.SQL Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                                            "WHERE EmployeeID = '" & EmployeeID & "' AND TimeEntry.TEDate BETWEEN '" & _
                                            MakeUSDATE(_StartDate) & "' AND '" & MakeUSDATE(_EndDate) & "';"

            ElseIf _DBtype = DataBaseType.MSAccess Then
                CommandString = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry " & _
                                            "WHERE EmployeeID = '" & EmployeeID & "' AND TimeEntry.TEDate BETWEEN #" & _
                                             MakeUSDATE(_StartDate) & "# AND #" & MakeUSDATE(_EndDate) & "#;"
            End If

            OvertimeDay = gf_ExecuteQueryScalar(CommandString, _connection, True)

            If String.IsNullOrEmpty(OvertimeDay) Then
                _AlreadyLoggedHoursCTFrequency = 0.0
            Else
                _AlreadyLoggedHoursCTFrequency = CDbl(OvertimeDay)
            End If

        End Sub
        ''' <summary>
        ''' Starts from built-in codes and replaces each one with its BQSTable parameter when that
        ''' parameter is present and not blank. Each lookup has its own Try so that one failure does
        ''' not stop the others.
        ''' </summary>
        Private Sub GetCustomizableActivityCodes()
            Dim objCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
            _CustomizableActivityCodes(0) = "GEN:VAC"
            _CustomizableActivityCodes(1) = "GEN:SICK"
            _CustomizableActivityCodes(2) = "GEN:HOL"
            _CustomizableActivityCodes(3) = "GEN:COMP"
            Dim objReturnValue As Object
            Try
                objCommand.CommandText = "SELECT ParamValue FROM BQSTable WHERE ParamName = 'ACTIVITY_COMP' ;"
                ' The command object only carries the query text; appending "" turns a Nothing
                ' result into an empty string so that Trim can be called on it.
                objReturnValue = gf_ExecuteQueryScalar(objCommand.CommandText, _connection, True) & ""
                If objReturnValue.Trim() <> "" Then
                    _CustomizableActivityCodes(3) = CType(objReturnValue, String)
                End If
            Catch
            End Try

            Try
                objCommand.CommandText = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_HOL';"
                objReturnValue = gf_ExecuteQueryScalar(objCommand.CommandText, _connection, True) & ""
                If objReturnValue.Trim() <> "" Then
                    _CustomizableActivityCodes(2) = CType(objReturnValue, String)
                End If
            Catch
            End Try

            Try
                objCommand.CommandText = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_SICK';"
                objReturnValue = gf_ExecuteQueryScalar(objCommand.CommandText, _connection, True) & ""
                If objReturnValue.Trim() <> "" Then
                    _CustomizableActivityCodes(1) = CType(objReturnValue, String)
                End If
            Catch
            End Try

            Try
                objCommand.CommandText = "SELECT ParamValue FROM BQSTable WHERE ParamName ='ACTIVITY_VAC';"
                objReturnValue = gf_ExecuteQueryScalar(objCommand.CommandText, _connection, True) & ""
                If objReturnValue.Trim() <> "" Then
                    _CustomizableActivityCodes(0) = CType(objReturnValue, String)
                End If
            Catch
            End Try

        End Sub
        ''' <summary>
        ''' Moves the entered hours between the normal part and the overtime or comp-time part. It
        ''' checks the day limit, then the week limit, which replaces the day result when it
        ''' triggers, then the comp-time limit, and finally folds the split back for leave
        ''' activities.
        ''' </summary>
        Public Sub CalculateOverTimeCompTime()
            ' All three start at the entered hours, and lastEntOTHours keeps that original value
            ' for the weekly and comp-time checks after the daily check has run.
            Dim lastEntOTHours As Double = _aHours    ' Last entered overtime hours
            Dim lastEntNORHours As Double = _aHours   ' Last entered Non-Overtime hours
            Dim NETOvertimeHours As Double         ' Net overtime hours to be calculated
            Dim OT_NOT_Hours As Double = _aHours      ' overtime not calculated yet
            _IsOTEntry = False
            _CompTime = False
            GetLoggedHours()
            ' ok so we have Employee per day hours, alredy logg for the day, per week Hours, alredy logg for the week, comp time
            ' hour, already logg for the comp time
            Dim NETCompTimeHours As Double
            Dim RemainingHours As Double


            If _IsOTChecked Then  ' if overtime check in employee data set 

                ' Daily example: a limit of 8, 6 already logged and 4 entered gives 10 > 8,
                ' leaving 2 normal hours and 2 overtime hours; had more than 8 already been
                ' logged, all 4 would be overtime.
                If (_aHours + _AlreadyLoggedHoursDay <= _PerDayHours) Or _PerDayHours = 0 Then
                    ' no over time check
                Else
                    'overtime hours should be 
                    If _AlreadyLoggedHoursDay > _PerDayHours Then
                        _IsOTEntry = True
                        lastEntNORHours = 0.0 ' last Entered hours should be OVERTIME HOURS
                        NETOvertimeHours = _aHours
                    Else
                        RemainingHours = _PerDayHours - _AlreadyLoggedHoursDay    ' get normal hours
                        NETOvertimeHours = _aHours - RemainingHours
                        lastEntNORHours = RemainingHours
                        _IsOTEntry = True
                    End If


                End If
                'Check for Over time by week
                If _PerWeekHours > 0 Then 'if weekly hours a given for that week
                    ' Weekly example: a limit of 40, 39 already logged and 4 entered gives 1
                    ' normal and 3 overtime, replacing whatever the daily check set, even when the
                    ' daily check found no overtime.
                    If (lastEntOTHours + _AlreadyLoggedHoursPerWeek <= _PerWeekHours) Or _PerWeekHours = 0 Then
                        ' no over time check
                    Else
                        'overtime hours should be 
                        If _AlreadyLoggedHoursPerWeek > _PerWeekHours Then
                            _IsOTEntry = True
                            NETOvertimeHours = lastEntOTHours 'all
                            lastEntNORHours = 0.0

                        Else
                            RemainingHours = _PerWeekHours - _AlreadyLoggedHoursPerWeek
                            NETOvertimeHours = lastEntOTHours - RemainingHours
                            lastEntNORHours = RemainingHours
                            _IsOTEntry = True
                        End If

                    End If
                End If
                'end of weekly hours a given for that week
                If _CompTimeHours > 0 Then
                    ' Comp example: a limit of 45, 43 already logged and 4 entered gives 2 hours
                    ' left in OT_NOT_Hours and 2 in NETCompTimeHours.
                    If (lastEntOTHours + _AlreadyLoggedHoursCTFrequency <= _CompTimeHours) Or _CompTimeHours = 0 Then
                        ' no over time check
                        NETCompTimeHours = 0.0
                    Else
                        If _AlreadyLoggedHoursCTFrequency > _CompTimeHours Then
                            OT_NOT_Hours = lastEntOTHours ' all hours are overtime hours after completed time given week hours
                            NETCompTimeHours = 0
                        Else
                            RemainingHours = _CompTimeHours - _AlreadyLoggedHoursCTFrequency
                            NETCompTimeHours = lastEntOTHours - RemainingHours
                            OT_NOT_Hours = RemainingHours
                        End If
                        'only if user enter OT hours till completing the Comp Time hours for that specific frequency
                        ' _AlreadyLoggedHoursCTFrequency > will label the Employee not extra hours 
                        If NETCompTimeHours > NETOvertimeHours Or _AlreadyLoggedHoursCTFrequency > _CompTimeHours And NETOvertimeHours = 0.0 Then
                            _CompTime = True
                        Else
                            _CompTime = False
                        End If
                    End If


                End If
                ' Overtime takes priority for the split; the comp split is only written back when
                ' no overtime was found. With neither limit crossed, OT_NOT_Hours still holds the
                ' entered hours and NETCompTimeHours is 0, so the entry stays as it was.
                If _IsOTEntry Then
                    _aHours = lastEntNORHours
                    _ExtraHours = NETOvertimeHours
                Else
                    _aHours = OT_NOT_Hours
                    _ExtraHours = NETCompTimeHours
                End If

            Else 'at least Comp Time hours enter check no OT Check 
                ' With overtime checking off, NETOvertimeHours is still 0, so any comp part above
                ' 0, or a window already over its limit, marks the entry as comp time.
                If _CompTimeHours > 0.0 Then
                    If (lastEntOTHours + _AlreadyLoggedHoursCTFrequency <= _CompTimeHours) Or _CompTimeHours = 0 Then
                        ' no over time check
                        NETCompTimeHours = 0.0
                    Else
                        If _AlreadyLoggedHoursCTFrequency > _CompTimeHours Then
                            ' Here all entered hours stay in aHours and ExtraHours becomes 0,
                            ' while the comp-time flag is still set by the test below.
                            OT_NOT_Hours = lastEntOTHours ' all hours are overtime hours after completed time given week hours
                            NETCompTimeHours = 0
                        Else
                            RemainingHours = _CompTimeHours - _AlreadyLoggedHoursCTFrequency
                            NETCompTimeHours = lastEntOTHours - RemainingHours
                            OT_NOT_Hours = RemainingHours
                        End If
                        'only if user enter OT hours till completing the Comp Time hours for that specific frequency
                        ' _AlreadyLoggedHoursCTFrequency > will label the Employee not extra hours 
                        If NETCompTimeHours > NETOvertimeHours Or _AlreadyLoggedHoursCTFrequency > _CompTimeHours And NETOvertimeHours = 0.0 Then
                            _CompTime = True
                        Else
                            _CompTime = False
                        End If
                        ' The hours are written back only when the comp limit is crossed;
                        ' otherwise aHours and ExtraHours keep the values they had on entry.
                        _aHours = OT_NOT_Hours
                        _ExtraHours = NETCompTimeHours

                    End If
                End If

            End If

            'Exception no Over time for specifid Activity Code
            If _IsOTEntry Then
                ' For a leave activity with the leave flag set, the overtime split is undone:
                ' normal plus overtime gives back the entered total, e.g. 2 + 2 = 4 in aHours and
                ' 0 in ExtraHours.
                For iCounter As Integer = 0 To _CustomizableActivityCodes.Length - 2
                    If (_ActivityCode = _CustomizableActivityCodes(iCounter)) And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL Then
                        _IsOTEntry = False
                        _aHours = lastEntNORHours + NETOvertimeHours
                        _ExtraHours = 0.0
                        Exit For
                    End If
                Next

            End If

            If _CompTime Then
                ' Length - 2 checks slots 0 to 3, the four leave codes, as the overtime loop
                ' above does.
                For iCounter As Integer = 0 To _CustomizableActivityCodes.Length - 2
                    If (_ActivityCode = _CustomizableActivityCodes(iCounter)) And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL Then
                        _CompTime = False
                        ' Rejoins the comp split in the same way, e.g. 2 + 2 = 4 entered hours
                        ' back in aHours.
                        _aHours = OT_NOT_Hours + NETCompTimeHours
                        _ExtraHours = 0.0
                        Exit For
                    End If
                Next
            End If
        End Sub
    End Class
End Namespace
