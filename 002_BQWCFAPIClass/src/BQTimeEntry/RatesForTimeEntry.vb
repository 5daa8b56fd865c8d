' Works out the bill rate and cost rate for one time entry from project, activity and employee
' rows that the caller supplies, reading fee schedule data through the shared connection. The
' caller sets ProjectTable, ActivityTable and EmployeeTable, plus IsOverTime and the ignore flag,
' before calling GetRates. GetRates picks a fee schedule ID, either the project's FSID or one
' chosen by gf_GetCorrectFSID, and tries GetRatesFromFeeSchedule. If there is no schedule, or no
' matching detail row, it falls back by ACRateSwitch to activity rates, which may fall through to
' employee rates, or straight to employee rates. All paths write into the shared _BillRate and
' _CostRate fields, which GetRates does not clear first, so a branch that assigns no rate keeps
' the value from construction or an earlier call.
Option Strict Off
Option Explicit On
Imports BQWCFAPIClass.mdlGlobal
Namespace BQTimeEntry
''' <summary>
''' Option Strict Off is relied on throughout: numbers are stored in string variables, compared with
''' "" and with numbers, and converted back implicitly, so an empty string stands for a missing
''' value.
''' </summary>
Public Class RatesForTimeEntry
    ''' <summary>
    ''' Every query in the class uses this connection, including those passed to the gf_ helpers;
    ''' the class never opens or closes it.
    ''' </summary>
    Dim _connection As SqlClient.SqlConnection = Nothing

    Private _IsOT As Boolean = False
    ''' <summary>
    ''' When True together with IsOverTime, the activity and employee fallbacks use regular rates
    ''' instead of overtime rates; the fee schedule path does not read it.
    ''' </summary>
    Private _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL As Boolean = False 'bug 53879: In TimeEntry, invoice charges an OT bill multiplier for regular time entry
    ''' <summary>
    ''' Result fields filled by whichever lookup path runs and copied out by GetRates.
    ''' </summary>
    Private _BillRate As Double = 0
    Private _CostRate As Double = 0
    ''' <summary>
    ''' Replaced by the matched fee schedule row's FSMemo, with null becoming an empty string; left
    ''' unchanged when no schedule row matches.
    ''' </summary>
    Private _Memo As String = String.Empty
    Private _EmployeeID As String = String.Empty
    Private _ProjectID As String = String.Empty
    Private _ActivityID As String = String.Empty

    Private _ProjectTable As DataTable = Nothing
    Private _ActivityTable As DataTable = Nothing
    Private _EmployeeTable As DataTable = Nothing

    ''' <summary>
    ''' Scratch value shared by the lookup methods; each use overwrites it before reading.
    ''' </summary>
    Private ls_TempRate As String = String.Empty

    ''' <summary>
    ''' Raw fee schedule IDs from the project row, with null stored as an empty string, used to
    ''' decide how the schedule ID is chosen.
    ''' </summary>
    Private _FSID As String = String.Empty
    Private _DFSID As String = String.Empty
    ''' <summary>
    ''' Set from the matched fee schedule row's Classification when that column is not null, then
    ''' always passed through gf_Classification_priority_Chk at the end of GetRates.
    ''' </summary>
    Private _Classification As String = String.Empty

    Public Property IsOverTime() As Boolean
        Get
            IsOverTime = _IsOT
        End Get
        Set(ByVal Value As Boolean)
            _IsOT = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds a meaningful value only after GetRates has run.
    ''' </summary>
    Public ReadOnly Property BillRate() As Double
        Get
            BillRate = _BillRate
        End Get
    End Property
    Public ReadOnly Property CostRate() As Double
        Get
            CostRate = _CostRate
        End Get
    End Property
    Public Property IGNORE_OTRatesFor_COMP_VAC_SICK_HOL() As Boolean
        Get
            Return _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
        End Get
        Set(ByVal Value As Boolean)
            _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = Value
        End Set
    End Property
    Public Property ProjectTable() As DataTable
        Get
            Return _ProjectTable
        End Get
        Set(ByVal Value As DataTable)
            _ProjectTable = Value
            _ProjectID = CStr(_ProjectTable.Rows(0).Item("ProjectID"))
        End Set
    End Property
    Public Property ActivityTable() As DataTable
        Get
            Return _ActivityTable
        End Get
        Set(ByVal Value As DataTable)
            _ActivityTable = Value
            _ActivityID = CStr(_ActivityTable.Rows(0).Item("ActivityID"))
        End Set
    End Property
    Public Property EmployeeTable() As DataTable
        Get
            Return _EmployeeTable
        End Get
        Set(ByVal Value As DataTable)
            _EmployeeTable = Value
            _EmployeeID = CStr(_EmployeeTable.Rows(0).Item("EmployeeID"))
        End Set
    End Property
    Public Property Memo() As String
        Get
            Return _Memo
        End Get
        Set(ByVal Value As String)
            _Memo = Value
        End Set
    End Property
    Public Property Classification() As String
        Get
            Return _Classification
        End Get
        Set(ByVal Value As String)
            _Classification = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stores the connection; the tables and flags must be set through the properties before
    ''' GetRates.
    ''' </summary>
    Public Sub New(ByVal connection As SqlClient.SqlConnection)
        MyBase.New()
        _connection = connection
    End Sub
    ''' <summary>
    ''' Loads fee schedule detail rows for FSID that match the current activity and employee, either
    ''' directly or through their groups, and uses only the first row. It returns False, with no
    ''' field changed, when nothing matches. Otherwise it sets memo and classification and takes one
    ''' of three paths: the schedule has a bill rate; overtime with a multiplier but no schedule
    ''' bill rate; or employee rates with a markup or direct multiplier.
    ''' </summary>
    Private Function GetRatesFromFeeSchedule(ByVal FSID As String) As Boolean
        Dim _ProjectBillRateMulti As String = String.Empty
        Dim _ProjectCostRateMulti As String = String.Empty
        Dim _ActBillRate As String = String.Empty
        Dim _ActCostRate As String = String.Empty
        Dim ls_TempOTMulti As String = String.Empty
        Dim ls_TempDirectBillRate As String = String.Empty
        Dim ls_TempMarkup As String = String.Empty
        Dim ls_FSMemo As String = String.Empty
        Dim ls_TempOTBillRate As String = ""
        Dim ls_SQL As String = ""
        'Jira WW-2376 get bill rate and cost rate of employee which is present in resource ID
        'Jira WW-2834
        Dim bUseEmployeeRates As Boolean = False
        ' With this flag False, every "= 0 And bUseEmployeeRates = False" test below is just a
        ' zero test, so a zero fee schedule rate falls back to the employee's rate.
        bUseEmployeeRates = False

        ' WW-2834 note: previously this method had logic to execute differently if TimeEntryRatesBreakdownType = 1
        ' however: the default from the database is always 0 so this logic never got executed.
        ' also if 1 is manually entered as the TimeEntryRatesBreakdownType the WELLEZA screen creates 0 when saving it
        'end

        ls_TempOTBillRate = "SELECT fsd.FSID, fsd.ActivityID, fsd.FSBillRate, fsd.FSCostRate, fsd.FSOTMulti, "
        ls_TempOTBillRate &= "fsd.EmployeeID, fsd.FSDirectMulti, fsd.EGID, fsd.AGID, fsd.FSBRMarkup, fsd.FSMinHours,fsd.FSMemo,fsd.Classification, "
        ls_TempOTBillRate &= "ActivityGroupDetail.ActivityID , EmployeeGroupDetail.EmployeeID, "
        ' When the detail row names an employee group, employee figures come from the matched
        ' group member (Employee); otherwise they come from the employee named on the row
        ' (Employee_1).
        ls_TempOTBillRate &= "CASE WHEN fsd.EGID IS NULL THEN Employee_1.EmpBillRate  ELSE Employee.EmpBillRate END As EmpBillRate, "
        ' Cost rates are multiplied by OverheadFactor in SQL, so the EmpCostRate and EmpOTCostRate
        ' columns read below already include overhead.
        ls_TempOTBillRate &= "CASE WHEN fsd.EGID IS NULL THEN Employee_1.EmpCostRate*Employee_1.OverheadFactor  ELSE Employee.EmpCostRate*Employee.OverheadFactor END As EmpCostRate, "
        ls_TempOTBillRate &= "CASE WHEN fsd.EGID IS NULL THEN Employee_1.EmpOTBillRate  ELSE Employee.EmpOTBillRate END As EmpOTBillRate, "
        ls_TempOTBillRate &= "CASE WHEN fsd.EGID IS NULL THEN Employee_1.EmpOTCostRate*Employee_1.OverheadFactor  ELSE Employee.EmpOTCostRate*Employee.OverheadFactor END As EmpOTCostRate " ' WW-2834
        ' The outer RIGHT JOIN keeps detail rows that have no employee group, so rows that name an
        ' employee directly still come back.
        ls_TempOTBillRate &= " FROM Employee RIGHT JOIN (((FeeScheduleDetail AS fsd LEFT JOIN ActivityGroupDetail "
        ls_TempOTBillRate &= "ON fsd.AGID = ActivityGroupDetail.AGID) LEFT JOIN EmployeeGroupDetail ON "
        ls_TempOTBillRate &= "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
        ls_TempOTBillRate &= "fsd.EmployeeID = Employee_1.EmployeeID) ON "
        ls_TempOTBillRate &= "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
        ' A row matches when both the activity and the employee match, each either directly on the
        ' row or through its group; ascending PriorityNumber puts the row with the smallest number
        ' first, and only that row is used.
        ls_TempOTBillRate &= " WHERE ((FSID = @FSID) "
        ls_TempOTBillRate &= " AND ((fsd.ActivityID = @ActivityID OR "
        ls_TempOTBillRate &= "ActivityGroupDetail.ActivityID = @ActivityID) AND "
        ls_TempOTBillRate &= "(fsd.EmployeeID = @EmployeeID OR "
        ls_TempOTBillRate &= "EmployeeGroupDetail.EmployeeID = @EmployeeID))) Order By PriorityNumber;"
        Dim adapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand(ls_TempOTBillRate, _connection)
        cmd.Parameters.AddWithValue("@FSID", FSID)
        ' IDs are trimmed because the values read from the tables may carry padding.
        cmd.Parameters.AddWithValue("@ActivityID", _ActivityID.Trim)
        cmd.Parameters.AddWithValue("@EmployeeID", _EmployeeID.Trim)
        adapter.SelectCommand = cmd
        adapter.Fill(ds, "FSDetail")
        ' No match returns False so the caller can fall back to activity or employee rates.
        If ds.Tables("FSDetail").Rows.Count = 0 Then
            Return False
        End If

        With ds.Tables("FSDetail")

            ' Appending "" turns a DBNull column into an empty string, so an empty string below
            ' means the column was null.
            _ProjectBillRateMulti = .Rows(0).Item("FSBillRate") & ""
            _ProjectCostRateMulti = .Rows(0).Item("FSCostRate") & ""
            ls_TempOTMulti = .Rows(0).Item("FSOTMulti") & ""
            ls_TempDirectBillRate = .Rows(0).Item("FSDirectMulti") & ""
            ls_TempMarkup = .Rows(0).Item("FSBRMarkup") & ""
            ''START: WW-2376 get bill rate and cost rate of employee which is present in resource ID


            ' WW - 3230 FS on invoice not payable hours
            If (.Rows(0).Item("Classification") IsNot DBNull.Value) Then
                _Classification = CStr(.Rows(0).Item("Classification"))
            End If
            'END


            ls_FSMemo = .Rows(0).Item("FSMemo") & ""
            _Memo = ls_FSMemo

            ' A non-empty FSBillRate means the schedule sets the bill rate itself; the overtime
            ' multiplier only applies on this path when FSOTMulti is present and not "0".
            If _ProjectBillRateMulti <> "" Then
                Select Case _IsOT
                    Case True
                        ' Example: FSBillRate 100 with FSOTMulti 1.5 gives a bill rate of 150.00;
                        ' a missing or "0" multiplier skips to the plain schedule rates below.
                        If ls_TempOTMulti <> "" And ls_TempOTMulti <> "0" Then 'BugBug 45721
                            _ActBillRate = .Rows(0).Item("FSBillRate") & ""
                            If _ActBillRate = "" Then
                                ' An empty or zero schedule bill rate falls back to the employee's
                                ' regular bill rate, not the overtime one, before the multiplier
                                ' is applied.
                                _ActBillRate = .Rows(0).Item("EmpBillRate")
                            ElseIf _ActBillRate = "0" And bUseEmployeeRates = False Then
                                _ActBillRate = .Rows(0).Item("EmpBillRate")
                            End If
                            _BillRate = CDbl(CDec(CDbl(_ActBillRate) * CDbl(.Rows(0).Item("FSOTMulti")))) ' Bug 51422 - OT multi should only apply to bill rates from the Fee Schedule
                            ' FormatNumber returns a string rounded to two places, which is
                            ' converted back on assignment, e.g. 123.456 becomes 123.46.
                            _BillRate = FormatNumber(_BillRate, 2)
                            _ActCostRate = .Rows(0).Item("FSCostRate") & ""
                            If _ActCostRate = "" Then
                                ' Cost falls back to the employee's overtime cost, which already
                                ' includes overhead, and is then also multiplied by FSOTMulti.
                                _ActCostRate = .Rows(0).Item("EmpOTCostRate") & ""
                            ElseIf _ActCostRate = "0" And bUseEmployeeRates = False Then ' merged changes WW-2834
                                _ActCostRate = .Rows(0).Item("EmpOTCostRate") & ""
                            End If
                            _ActCostRate = Trim(_ActCostRate) & ""
                            ' If the cost is still empty or "0" after the fallback, _CostRate is
                            ' left as it was.
                            If _ActCostRate <> "" AndAlso Not (_ActCostRate = "0" And bUseEmployeeRates = False) Then 'WW-2834  'Jira WW-2376
                                _CostRate = CDbl(CDec(CDbl(_ActCostRate) * CDbl(.Rows(0).Item("FSOTMulti")))) 'Cost rate should always be the multi and not the non-multi Cost rate
                            End If
                        Else
                            ' Overtime with no usable multiplier uses the schedule rates unchanged
                            ' and unrounded; a null FSCostRate leaves the cost rate as it was.
                            _BillRate = CDec(.Rows(0).Item("FSBillRate"))
                            If Not IsDBNull(.Rows(0).Item("FSCostRate")) Then
                                _CostRate = CDec(.Rows(0).Item("FSCostRate"))
                            End If
                        End If
                    Case Else
                        ' Regular time: the bill rate is the schedule rate rounded to two places.
                        _BillRate = CDec(.Rows(0).Item("FSBillRate"))
                        _BillRate = FormatNumber(_BillRate, 2)
                        If Not IsDBNull(.Rows(0).Item("FSCostRate")) Then
                            ' A zero schedule cost means the employee's cost with overhead is used
                            ' instead, and the Employee table is queried directly when the joined
                            ' value is null.
                            If CDec(.Rows(0).Item("FSCostRate")) = 0 And bUseEmployeeRates = False Then 'WW-2834 ' Jira WW-2376  'For time in Fee Schedule get employee cost rate
                                If Not IsDBNull(.Rows(0).Item("EmpCostRate")) Then
                                    _CostRate = CDec(.Rows(0).Item("EmpCostRate"))
                                Else
                                    ' ls_TempDirectBillRate is reused here to hold the employee
                                    ' cost; the comparison with 0 is numeric under Option Strict
                                    ' Off.
                                    ls_TempDirectBillRate = gf_ExecuteQueryScalar("SELECT (EmpCostRate*OverheadFactor) FROM Employee WHERE EmployeeID = '" & Replace(_EmployeeID.Trim, "'", "''") & "';", _connection, True)
                                    If ls_TempDirectBillRate <> "" AndAlso ls_TempDirectBillRate <> 0 Then
                                        _CostRate = ls_TempDirectBillRate
                                    Else
                                        _CostRate = 0 ' Bug51382
                                    End If
                                    ' When the project's ACRateSwitch is -1, a non-empty
                                    ' AC_CostRate from the activity overrides the employee cost
                                    ' just found.
                                    If _ProjectTable.Rows(0).Item("ACRateSwitch") = -1 Then
                                        ls_TempRate = CStr(_ActivityTable.Rows(0).Item("AC_CostRate"))
                                        If ls_TempRate <> "" Then
                                            _CostRate = CDec(ls_TempRate)
                                        End If
                                    End If
                                End If
                            Else
                                ' A non-zero schedule cost is used as is, without any multiplier.
                                _CostRate = CDec(.Rows(0).Item("FSCostRate")) ' For non overtime: All the uses of Cost rate from fee schedule details should be the non-multi cost reate if it exists.
                            End If
                        Else
                            If Not IsDBNull(.Rows(0).Item("EmpCostRate")) Then
                                _CostRate = CDec(.Rows(0).Item("EmpCostRate"))
                            End If
                        End If
                End Select
            ElseIf _IsOT And ls_TempOTMulti <> "" Then
                _ActBillRate = .Rows(0).Item("FSBillRate") & ""
                If _ActBillRate = "" Then
                    _ActBillRate = .Rows(0).Item("EmpBillRate")
                End If
                _BillRate = CDec(CDbl(_ActBillRate) * CDbl(.Rows(0).Item("FSOTMulti")))
                _ActCostRate = .Rows(0).Item("FSCostRate") & ""
                If _ActCostRate = "" Then
                    _ActCostRate = .Rows(0).Item("EmpOTCostRate") & ""
                ElseIf _ActCostRate = "0" And bUseEmployeeRates = False Then 'WW-2834 ' Jira WW-2376
                    _ActCostRate = .Rows(0).Item("EmpOTCostRate") & ""
                End If
                _ActCostRate = Trim(_ActCostRate) & ""
                If _ActCostRate <> "" AndAlso Not (_ActCostRate = "0" And bUseEmployeeRates = False) Then 'WW-2834 ' Jira WW-2376
                    ' Example: EmpOTCostRate 30 with overhead 1.2 gives 36 from the query, and
                    ' with FSOTMulti 1.5 the cost rate becomes 54.
                    _CostRate = CDec(CDbl(_ActCostRate) * CDbl(.Rows(0).Item("FSOTMulti")))
                End If
            Else
                ' Bill rate is derived from the employee: markup over the bill rate, e.g. 80 ×
                ' 1.25 = 100.00; otherwise the direct multiplier over the cost with overhead, e.g.
                ' 40 × 2.5 = 100.00; otherwise the plain employee bill rate.
                If ls_TempMarkup <> "" Then
                    _BillRate = CDec(CDbl(.Rows(0).Item("EmpBillRate")) * CDbl(.Rows(0).Item("FSBRMarkup")))
                ElseIf ls_TempDirectBillRate <> "" Then
                    _BillRate = CDec(CDbl(.Rows(0).Item("EmpCostRate")) * CDbl(.Rows(0).Item("FSDirectMulti")))
                Else
                    _BillRate = CDec(CDbl(.Rows(0).Item("EmpBillRate")))
                End If
                _BillRate = FormatNumber(_BillRate, 2)
                ' Cost uses the schedule value unless it is zero or null, in which case the
                ' employee cost with overhead is used if present.
                If Not IsDBNull(.Rows(0).Item("FSCostRate")) Then 'BugBug 45721
                    If CDec(.Rows(0).Item("FSCostRate")) = 0 And bUseEmployeeRates = False Then ' Jira WW-2376
                        If Not IsDBNull(.Rows(0).Item("EmpCostRate")) Then
                            _CostRate = CDec(.Rows(0).Item("EmpCostRate"))
                        End If
                    Else
                        _CostRate = CDec(.Rows(0).Item("FSCostRate"))
                    End If
                ElseIf Not IsDBNull(.Rows(0).Item("EmpCostRate")) Then
                    _CostRate = CDec(.Rows(0).Item("EmpCostRate"))
                End If
            End If

        End With

        Return True

    End Function
    ''' <summary>
    ''' Activity-first fallback. Overtime reads the activity's OTBR, with zero or null meaning the
    ''' employee's overtime bill rate, and the employee's overtime cost times overhead. Regular time
    ''' reads AC_BillRate and AC_CostRate, with zero meaning the employee's values. The
    ''' employee-table logic runs last if neither rate came out positive.
    ''' </summary>
    Private Sub GetRatesFromActivityTable()

        If _IsOT = True And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False Then
            ' IIf evaluates both arguments; a null OTBR becomes 0, which then selects the
            ' employee's overtime bill rate.
            ls_TempRate = IIf(_ActivityTable.Rows(0).Item("OTBR") Is DBNull.Value, 0, _ActivityTable.Rows(0).Item("OTBR"))
            If ls_TempRate <> "" Then
                If CDec(ls_TempRate) = 0 Then
                    _BillRate = _EmployeeTable.Rows(0).Item("EmpOTBillRate")
                Else
                    _BillRate = CDec(ls_TempRate)
                End If
            End If

            ' A null OverHeadFactor counts as 1, e.g. EmpOTCostRate 30 with overhead 1.2 gives 36;
            ' a zero result leaves _CostRate unchanged.
            ls_TempRate = _EmployeeTable.Rows(0).Item("EmpOTCostRate") * IIf(_EmployeeTable.Rows(0).Item("OverHeadFactor") Is DBNull.Value, 1, _EmployeeTable.Rows(0).Item("OverHeadFactor"))
            If ls_TempRate <> "" Then
                If CDec(ls_TempRate) <> 0 Then
                    _CostRate = CDec(ls_TempRate)
                End If
            End If
        ElseIf (_IsOT And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL) Or _IsOT = False Then
            ls_TempRate = _ActivityTable.Rows(0).Item("AC_BillRate")
            If ls_TempRate <> "" Then
                If CDec(ls_TempRate) = 0 Then
                    _BillRate = _EmployeeTable.Rows(0).Item("EmpBillRate")
                Else
                    _BillRate = CDec(ls_TempRate)
                End If
            End If

            ls_TempRate = _ActivityTable.Rows(0).Item("AC_CostRate")
            If ls_TempRate <> "" Then
                If CDec(ls_TempRate) = 0 Then
                    ' Example: AC_CostRate 0, EmpCostRate 40 and OverHeadFactor 1.5 give a cost
                    ' rate of 60.
                    _CostRate = _EmployeeTable.Rows(0).Item("EmpCostRate") * IIf(_EmployeeTable.Rows(0).Item("OverHeadFactor") Is DBNull.Value, 1, _EmployeeTable.Rows(0).Item("OverHeadFactor"))
                Else
                    _CostRate = CDec(ls_TempRate)
                End If
            End If
        End If

        ' This runs only when neither rate is positive, e.g. activity and employee values were all
        ' zero; the employee-table logic then overwrites both rates.
        If _BillRate <= 0 And _CostRate <= 0 Then GetRatesFromEmployeeTable()


    End Sub
    ''' <summary>
    ''' Employee-only rates. Overtime takes EmpOTBillRate and EmpOTCostRate, using EmpCostRate when
    ''' the overtime cost is zero. Regular time takes EmpBillRate and EmpCostRate. Cost is
    ''' multiplied by OverHeadFactor in both cases, with null counting as 1.
    ''' </summary>
    Private Sub GetRatesFromEmployeeTable()

        If _IsOT = True And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = False Then
            ' A null overtime bill rate becomes 0 through IIf, so the EmpBillRate branch below
            ' runs only when the column converts to an empty string.
            ls_TempRate = IIf(_EmployeeTable.Rows(0).Item("EmpOTBillRate") Is DBNull.Value, 0, _EmployeeTable.Rows(0).Item("EmpOTBillRate"))
            If ls_TempRate <> "" Then
                _BillRate = CDec(ls_TempRate)
            Else
                ls_TempRate = _EmployeeTable.Rows(0).Item("EmpBillRate")
                If ls_TempRate <> "" Then
                    _BillRate = CDec(ls_TempRate)
                End If
            End If

            ' Example: EmpOTCostRate 0, EmpCostRate 40 and overhead 1.5 give 40 here and 60 after
            ' the multiplication below.
            ls_TempRate = IIf(_EmployeeTable.Rows(0).Item("EmpOTCostRate") Is DBNull.Value, 0, _EmployeeTable.Rows(0).Item("EmpOTCostRate"))
            If ls_TempRate <> "" Then
                _CostRate = CDec(ls_TempRate)
                If _CostRate = 0 Then
                    ls_TempRate = CStr(_EmployeeTable.Rows(0).Item("EmpCostRate"))
                    If ls_TempRate <> "" Then
                        _CostRate = CDec(ls_TempRate)
                    End If
                End If
            End If
            _CostRate = _CostRate * IIf(_EmployeeTable.Rows(0).Item("OverHeadFactor") Is DBNull.Value, 1, _EmployeeTable.Rows(0).Item("OverHeadFactor"))
        ElseIf (_IsOT And _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL) Or _IsOT = False Then
            ' ToString turns a null bill rate into "", which leaves _BillRate unchanged.
            ls_TempRate = _EmployeeTable.Rows(0).Item("EmpBillRate").ToString
            If ls_TempRate <> "" Then
                _BillRate = CDec(ls_TempRate)
            End If

            ls_TempRate = _EmployeeTable.Rows(0).Item("EmpCostRate")
            If ls_TempRate <> "" Then
                _CostRate = CDec(ls_TempRate)
            End If
            _CostRate = _CostRate * IIf(_EmployeeTable.Rows(0).Item("OverHeadFactor") Is DBNull.Value, 1, _EmployeeTable.Rows(0).Item("OverHeadFactor"))
        End If

    End Sub
    ''' <summary>
    ''' Runs the full rate selection and returns the results through the ByRef arguments. It repeats
    ''' the steps of the parameterless overload, so a change to one needs the same change in the
    ''' other.
    ''' </summary>
    Public Sub GetRates(ByRef BillRate As Double, ByRef CostRate As Double)

        Dim ls_TempFSID As String = String.Empty
        Dim ls_ProjectRetainAmount As Double = IIf(IsDBNull(_ProjectTable.Rows(0).Item("calc_RetainerPaid")), 0, _ProjectTable.Rows(0).Item("calc_RetainerPaid")) - IIf(IsDBNull(_ProjectTable.Rows(0).Item("ProjectRetainApply")), 0, _ProjectTable.Rows(0).Item("ProjectRetainApply"))

        'ProjectNonBillableFSID is no longer available. Use only FSID, FSID2
        _FSID = IIf(IsDBNull(_ProjectTable.Rows(0).Item("FSID")), String.Empty, _ProjectTable.Rows(0).Item("FSID"))
        _DFSID = IIf(IsDBNull(_ProjectTable.Rows(0).Item("FSID2")), String.Empty, _ProjectTable.Rows(0).Item("FSID2"))

        ' If FSID2 is set, with or without FSID, gf_GetCorrectFSID chooses between them; FSID
        ' alone is used directly; if neither is set the ID stays empty and the fallbacks run.
        If Not _FSID.Equals(String.Empty) And Not _DFSID.Equals(String.Empty) Then
            ls_TempFSID = gf_GetCorrectFSID(_ProjectTable.Rows(0).Item("ProjectID"))
        ElseIf Not _FSID.Equals(String.Empty) And _DFSID.Equals(String.Empty) Then
            ls_TempFSID = _FSID
        ElseIf _FSID.Equals(String.Empty) And Not _DFSID.Equals(String.Empty) Then
            ls_TempFSID = gf_GetCorrectFSID(_ProjectTable.Rows(0).Item("ProjectID"))
        End If

        If ls_TempFSID.Length > 0 Then
            ' A fee schedule with no matching detail row falls back the same way as having no
            ' schedule at all.
            If Not GetRatesFromFeeSchedule(ls_TempFSID) Then
                ' -1 tries the activity rates first; any other value, including null, goes
                ' straight to employee rates.
                Select Case _ProjectTable.Rows(0).Item("ACRateSwitch")
                    Case -1  'Grab from Activity then Employee
                        GetRatesFromActivityTable()
                    Case Else 'Always Grab from Employee
                        GetRatesFromEmployeeTable()
                End Select
            End If
        Else
            Select Case _ProjectTable.Rows(0).Item("ACRateSwitch")
                Case -1  'Grab from Activity then Employee
                    GetRatesFromActivityTable()
                Case Else 'Always Grab from Employee
                    GetRatesFromEmployeeTable()
            End Select
        End If

        'BEGIN: WW-3230 FS on invoice not payable hours
        _Classification = gf_Classification_priority_Chk(_Classification, _ProjectID, _EmployeeID, _connection)
        'END: WW-3230 FS on invoice not payable hours

        BillRate = _BillRate
        CostRate = _CostRate

    End Sub
    ''' <summary>
    ''' Chooses between the project's two fee schedules by reading FSID and FSID2 from the Project
    ''' table, not from ProjectTable. With no FSID2 it returns FSID. With FSID2 set, the project's
    ''' trigger type compares unbilled billable time against a threshold, or checks for a retainer,
    ''' and picks FSID2 once the threshold is reached. It returns an empty string when both IDs are
    ''' empty or the project query yields no table.
    ''' </summary>
    Public Function gf_GetCorrectFSID(pProjectID As String) As String

        'Added a function to grab which FSID should be used
        Dim dtTemp As DataTable
        Dim ls_ProjectFSID As String = ""
        Dim ls_TempProjectFSID1 As String
        Dim ls_TempProjectFSID2 As String
        Dim ldec_TEAmount As String
        Dim ldec_TempValue As String

        ' Row 0 is read below without a row count check, so the project must exist.
        dtTemp = gf_GetDataTable("SELECT FSID, FSID2 FROm Project WHERE ProjectID = '" & Replace(pProjectID, "'", "''") & "';", _connection)     ' ,ProjectNonBillableFSID
        If dtTemp IsNot Nothing Then

            'Bug 52298 - Blank error message is displayed while selecting a Payables
            ls_TempProjectFSID1 = CStr(dtTemp.Rows(0).Item("FSID") & "")
            ls_TempProjectFSID2 = CStr(dtTemp.Rows(0).Item("FSID2") & "")

            'BEGIN: Change to Project.FSID2 logic as Project.FSID2 is always a Must Bill FS and Project.ProjectNonBillableFSID is no longer available.

            If ls_TempProjectFSID1 = "" And ls_TempProjectFSID2 = "" Then

                Return String.Empty
            ElseIf ls_TempProjectFSID2 <> "" Then       'NonBillable FSID exists so we make some decisions
                Dim dtRecurrType As DataTable
                dtRecurrType = gf_GetDataTable("SELECT DelayFSTriggerType, DelayFSTriggerValue,ProjectBillSchedFreq,ProjectBillSchedRecurrAmt,ProjectConType " &
                                                           "FROM Project WHERE ProjectID = '" & Replace(pProjectID, "'", "''") & "';", _connection)

                If dtRecurrType IsNot Nothing Then

                    Dim ProjectBillSched As String = CStr(dtRecurrType.Rows(0).Item("ProjectBillSchedFreq") & "")
                    Dim ls_TempProjectContType As String = CStr(dtRecurrType.Rows(0).Item("ProjectConType") & "")
                    Dim ProjectRecurrAmt As Decimal
                    Dim DelayFSTriggerType As Short
                    Dim DelayFSTriggerValue As Decimal


                    If Not IsDBNull(dtRecurrType.Rows(0).Item("ProjectBillSchedRecurrAmt")) Then
                        ProjectRecurrAmt = CDec(dtRecurrType.Rows(0).Item("ProjectBillSchedRecurrAmt"))
                    Else
                        ProjectRecurrAmt = 0
                    End If

                    ' A null trigger type counts as 0, which lands in the Case Else branch below.
                    If Not IsDBNull(dtRecurrType.Rows(0).Item("DelayFSTriggerType")) Then
                        DelayFSTriggerType = CShort(dtRecurrType.Rows(0).Item("DelayFSTriggerType"))
                    Else
                        DelayFSTriggerType = 0
                    End If

                    If Not IsDBNull(dtRecurrType.Rows(0).Item("DelayFSTriggerValue")) Then
                        DelayFSTriggerValue = CDec(dtRecurrType.Rows(0).Item("DelayFSTriggerValue"))
                        'Purpose of this code: If DelayFSTriggerValue money field is not filled then DelayFSTriggerValue hours field (stored in ProjectRecurrAmt) is used in determining which FS to invoke against for external time.
                    ElseIf DelayFSTriggerType = 0 Then
                        DelayFSTriggerValue = ProjectRecurrAmt
                    Else
                        DelayFSTriggerValue = 0
                    End If

                    'BEGIN: WW-1102
                    'Purpose of this code: If DelayFSTriggerValue hours field is not filled then DelayFSTriggerValue money field (stored in DelayFSTriggerValue) is used in determining which FS to invoke against for external time.
                    If ProjectRecurrAmt = 0 And DelayFSTriggerValue > 0 Then
                        ProjectRecurrAmt = DelayFSTriggerValue
                    End If
                    'END: WW-1102

                    Select Case DelayFSTriggerType
                        Case 1
                            ' Case 1 sums hours × bill rate for billable time (TEBill = -1) that
                            ' is not yet billed (status N, null or empty). The scalar comes back
                            ' as a string and is compared numerically; e.g. 40 hours at 100 = 4000
                            ' against a 5000 threshold keeps FSID.
                            ldec_TEAmount = gf_ExecuteQueryScalar("SELECT SUM(TEHours*TEBillRate) FROM TimeEntry " &
                                "WHERE (TEBill = -1) AND (ProjectID = '" & Replace(pProjectID, "'", "''") & "') " &
                                    "AND ((TEBillStatus = 'N') OR (TEBillStatus is Null) OR (TEBillStatus = ''));", _connection, True)         'Excludes time in a hold BatchID bug 50397

                            ' An empty result falls back to the billable FSID.
                            If ldec_TEAmount <> "" Then
                                If ldec_TEAmount >= ProjectRecurrAmt Then
                                    ls_ProjectFSID = ls_TempProjectFSID2 'Return the NonBillable FSID - ProjectNonBillableFSID
                                Else
                                    ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                                End If
                            Else
                                ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                            End If

                        Case 2
                            ' Case 2 compares unbilled billable hours with the trigger value, e.g.
                            ' 120 hours against 100 selects FSID2.
                            ldec_TempValue = gf_ExecuteQueryScalar("SELECT SUM(TEHours) FROM TimeEntry " &
                                "WHERE (TEBill = -1) AND (ProjectID = '" & Replace(pProjectID, "'", "''") & "') " &
                                    "AND ((TEBillStatus = 'N') OR (TEBillStatus is Null) OR (TEBillStatus = ''));", _connection, True)        'Excludes time in a hold BatchID bug 50397

                            If ldec_TempValue <> "" Then
                                If ldec_TempValue >= DelayFSTriggerValue Then
                                    ls_ProjectFSID = ls_TempProjectFSID2 'Return the NonBillable FSID - ProjectNonBillableFSID
                                Else
                                    ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                                End If
                            Else
                                ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                            End If

                        Case 3
                            ' Case 3 uses the same amount sum as Case 1 but compares it with
                            ' DelayFSTriggerValue instead of ProjectRecurrAmt.
                            ldec_TempValue = gf_ExecuteQueryScalar("SELECT SUM(TEHours*TEBillRate) FROM TimeEntry " &
                                "WHERE (TEBill = -1) AND (ProjectID = '" & Replace(pProjectID, "'", "''") & "') " &
                                    "AND ((TEBillStatus = 'N') OR (TEBillStatus is Null) OR (TEBillStatus = ''));", _connection, True)        'Excludes time in a hold BatchID bug 50397

                            If ldec_TempValue <> "" Then
                                If ldec_TempValue >= DelayFSTriggerValue Then
                                    ls_ProjectFSID = ls_TempProjectFSID2 'Return the NonBillable FSID - ProjectNonBillableFSID
                                Else
                                    ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                                End If
                            Else
                                ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                            End If

                        Case Else  'Possibly Always Invoice Against Nonbillable

                            'BEGIN: Change to Project.FSID2 logic as Project.FSID2 is always a Must Bill FS and Project.ProjectNonBillableFSID is no longer available.
                            'BEGIN: WW-2733 If project has retainer applied then select FSId as the project will provide only time entered and is billable
                            If (gp_CheckRetainer(pProjectID, _connection) > 0) Then
                                ls_ProjectFSID = ls_TempProjectFSID1    'Return the Billable FSID - FSID
                            Else
                                ls_ProjectFSID = ls_TempProjectFSID2
                            End If
                    End Select
                    dtTemp = Nothing        'Release memeory

                Else
                    ' If the trigger settings query returns no table, FSID is returned.
                    ls_ProjectFSID = ls_TempProjectFSID1 'Return the Billable FSID - FSID
                End If
                dtRecurrType = Nothing        'Release memeory
                Return ls_ProjectFSID
            Else    'No NonBillable FSID so always invoice against Billable
                Return ls_TempProjectFSID1 'Return the Billable FSID - FSID
            End If
            'END: Change to Project.FSID2 logic as Project.FSID2 is always a Must Bill FS and Project.ProjectNonBillableFSID is no longer available.
        Else
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' Same selection as the ByRef overload; the caller reads the BillRate and CostRate properties
    ''' afterwards.
    ''' </summary>
    Public Sub GetRates()

        Dim ls_TempFSID As String = String.Empty
        Dim ls_ProjectRetainAmount As Double = IIf(IsDBNull(_ProjectTable.Rows(0).Item("calc_RetainerPaid")), 0, _ProjectTable.Rows(0).Item("calc_RetainerPaid")) - IIf(IsDBNull(_ProjectTable.Rows(0).Item("ProjectRetainApply")), 0, _ProjectTable.Rows(0).Item("ProjectRetainApply"))

        'ProjectNonBillableFSID is no longer available. Use only FSID, FSID2
        _FSID = IIf(IsDBNull(_ProjectTable.Rows(0).Item("FSID")), String.Empty, _ProjectTable.Rows(0).Item("FSID"))
        _DFSID = IIf(IsDBNull(_ProjectTable.Rows(0).Item("FSID2")), String.Empty, _ProjectTable.Rows(0).Item("FSID2"))

        If Not _FSID.Equals(String.Empty) And Not _DFSID.Equals(String.Empty) Then
            ls_TempFSID = gf_GetCorrectFSID(_ProjectTable.Rows(0).Item("ProjectID"))
        ElseIf Not _FSID.Equals(String.Empty) And _DFSID.Equals(String.Empty) Then
            ls_TempFSID = _FSID
        ElseIf _FSID.Equals(String.Empty) And Not _DFSID.Equals(String.Empty) Then
            ls_TempFSID = gf_GetCorrectFSID(_ProjectTable.Rows(0).Item("ProjectID"))
        End If

        If ls_TempFSID.Length > 0 Then
            If Not GetRatesFromFeeSchedule(ls_TempFSID) Then
                Select Case _ProjectTable.Rows(0).Item("ACRateSwitch")
                    Case -1  'Grab from Activity then Employee
                        GetRatesFromActivityTable()
                    Case Else 'Always Grab from Employee
                        GetRatesFromEmployeeTable()
                End Select
            End If
        Else
            Select Case _ProjectTable.Rows(0).Item("ACRateSwitch")
                Case -1  'Grab from Activity then Employee
                    GetRatesFromActivityTable()
                Case Else 'Always Grab from Employee
                    GetRatesFromEmployeeTable()
            End Select
        End If

        ' Classification is resolved here as well, so both overloads leave the same field state.
        _Classification = gf_Classification_priority_Chk(_Classification, _ProjectID, _EmployeeID, _connection)

    End Sub
End Class
End Namespace
