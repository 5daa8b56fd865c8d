' Converts clock times to minute-based slot values and back for a time-entry screen, rounds
' decimal hours to a configured increment, and checks that a project, employee and activity exist.
' GetTimeSlotValue turns a time string into a slot index counted from midnight and snapped to the
' nearest increment. ConvertToTimeFormat turns such a minute count back into "hh:mm AM/PM".
' ReqFieldValidator reads the per-thread connection stored by the constructor, so an instance must
' be created on the same thread before it is called.
Option Explicit On

Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math

Namespace BQTimeEntry
Public Class GeneralTimeEntry

#Region "Classwide Data Decalaration"
    ''' <summary>
    ''' This connection is held per thread and is set by every constructor call. A GeneralTimeEntry must be
    ''' created before ReqFieldValidator runs, and the most recent instance's connection on the same
    ''' thread is used.
    ''' </summary>
    <ThreadStatic()> Private Shared _connection As SqlConnection = Nothing
#End Region

#Region "Initializer"
    Public Sub New(ByVal connection As SqlConnection)
        _connection = connection
    End Sub
#End Region

#Region "Interface Methods"

#Region "Populate Start & End Aime Combos"
    Public Shared Sub PopulateStartTimeAndEndTimeCombos_old(ByRef StartTime As Object, ByRef EndTime As Object,
                                                            Optional ByVal Intervel As Double = 15)

        ' Both controls are late bound and get identical lists, so any object whose Items member
        ' has Clear and Add will work.
        StartTime.Items.Clear()
        EndTime.Items.Clear()
        Dim lStartTime As Date = New Date(Date.Today().Year, Date.Today().Month, Date.Today().Day, 0, 0, 0)
        ' Fix truncates the slot count, so an interval of 7 gives 205 + 1 = 206 entries, the last
        ' one 1435 minutes after midnight; an interval of zero makes the division infinite, and
        ' CInt then throws.
        Dim lLastItemPosition As Integer
        ' The loop adds one entry per interval in a day plus one, so the list runs from midnight to
        ' the next midnight inclusive.
        For lLastItemPosition = 0 To CInt(Fix(1440 / Intervel))
            StartTime.Items.Add(lStartTime.ToShortTimeString())
            EndTime.Items.Add(lStartTime.ToShortTimeString())
            lStartTime = lStartTime.AddMinutes(Intervel)
        Next

        lStartTime = Nothing
        lLastItemPosition = 0

    End Sub

#End Region

#Region "Redo Hours"
    Public Shared Function RedoHours(ByVal hours As Double, ByVal fdbl_TimeIncr As Decimal) As Decimal
        ' Errors do not throw here; execution carries on at the next statement.
        On Error Resume Next
        Dim lInternHours As Decimal

        ' Preset to the unrounded hours, so if the final conversion fails under Resume Next, this
        ' value is what gets returned.
        lInternHours = CType(hours, Decimal)

        Dim vInt As Object
        Dim varMin As Object
        Dim intStep As Integer
        Dim decMod As Double

        ' A zero increment returns hours unchanged, and any increment at or below 0.017 hour,
        ' including a negative one, only rounds to two decimals.
        If fdbl_TimeIncr = 0 Then 'the increment is legacy's standard
            vInt = hours
        Else
            If CType(fdbl_TimeIncr, Double) <= 0.017 Then 'at least 6 hundreths of hour
                vInt = FormatNumber(hours, 2)
            Else
                ' Worked example with increment 0.25 and hours 5.10: the fraction 0.10 leaves
                ' remainder 0.10 and step 0, the remainder bumps the step to 1, and the result is
                ' 5 + 0.25 = 5.25; 5.50 has no remainder and stays 5.50.
                vInt = Int(hours) 'Hours
                varMin = hours - Int(hours)
                decMod = CType(varMin Mod fdbl_TimeIncr, Double)
                intStep = CType((varMin - decMod) / fdbl_TimeIncr, Integer)
                ' A remainder at or below 0.0049 counts as already on a step, which absorbs
                ' floating-point noise from hours - Int(hours).
                If decMod > 0.0049 Then '3 ten thousands of hour = 19 seconds
                    intStep += 1
                End If
                ' The value is truncated at four decimals and then rounded half away from zero to
                ' two, so one step of 0.1667 becomes 0.17.
                varMin = Int((intStep * fdbl_TimeIncr) * 10000)
                varMin = Math.Round((varMin / 10000), 2, MidpointRounding.AwayFromZero)
                vInt = CDbl(vInt) + CDbl(varMin)
            End If
        End If

        'THIS WILL REDO OUR INTERNAL HOUR: 5.10 -> 5.16
        lInternHours = CType(vInt, Decimal)


        RedoHours = lInternHours
    End Function
#End Region

#Region "Get Time Slot Value"
    Public Shared Function GetTimeSlotValue(ByVal TTime As String, ByVal mintimeincr As String, ByVal SSTimeIncr As String) As Integer
        On Error Resume Next

        Dim intRetIndex As Integer

        Dim intHours As Integer
        Dim intMinutes As Integer
        Dim strAMPM As Integer = 1
        intRetIndex = 0
        ' The AM/PM marker must be in the third colon-separated part, as in "1:20:00 PM"; anything
        ' without "AM" there is treated as PM.
        Dim ATime As Array = TTime.Split(CType(":", Char))

        If ATime(2).ToString.Contains("AM") Then
            strAMPM = 0
        End If

        intHours = CInt(ATime(0))
        intMinutes = CInt(ATime(1))

        Dim strTimeIncr As String
        Dim intTimeIncr As Integer = 25
        Dim strTempTimeIncr As String = "15"

        ' SSTimeIncr is the slot width in minutes; blank or "0" falls back to 15, and a parsed
        ' value below 1 is also forced to 15 so the Step loops advance.
        If SSTimeIncr <> "0" And SSTimeIncr.Trim <> "" Then
            strTempTimeIncr = SSTimeIncr
        Else
            strTempTimeIncr = "15"
        End If

        strTimeIncr = strTempTimeIncr

        intTimeIncr = CInt(strTimeIncr)

        If intTimeIncr < 1 Then
            intTimeIncr = 15
        End If

        strTimeIncr = mintimeincr

        Dim i As Integer
        Dim j As Integer
        Dim intMin As Integer

        ' Walks the day in clock order (12 AM, 1–11 AM, then 12 PM, 1–11 PM), adding intTimeIncr
        ' to intRetIndex for every slot, so the index equals minutes since midnight only when the
        ' increment divides 60; with 25, each hour adds 75.
        For i = 0 To 1
            For j = 12 To 12
                For intMin = 0 To 59 Step intTimeIncr
                    Select Case i
                        Case 0 'AM

                            ' A minute inside [intMin, intMin + intTimeIncr] returns the slot
                            ' start, or the next slot once at or past the midpoint; with 15,
                            ' "1:20:00 PM" matches slot 15 of hour 1 PM, and 20 < 22.5 gives 795.
                            If intHours = j AndAlso strAMPM = i _
                              AndAlso intMinutes >= intMin AndAlso intMinutes <= (intMin + intTimeIncr) Then


                                If intMinutes >= (intMin + (intMin + intTimeIncr)) / 2 Then
                                    GetTimeSlotValue = intRetIndex + intTimeIncr

                                Else
                                    GetTimeSlotValue = intRetIndex
                                End If
                                Exit Function
                            End If

                        Case 1 'PM
                            GoTo HoursPM

                    End Select
                    ' Case 0 skips the PM copy of the test and Case 1 jumps to it; both copies
                    ' test the same condition, so the labels only decide which one runs before the
                    ' index advances.
                    GoTo RetIndex

HoursPM:

                    If intHours = j AndAlso strAMPM = i _
                              AndAlso intMinutes >= intMin AndAlso intMinutes <= (intMin + intTimeIncr) Then

                        If intMinutes >= (intMin + (intMin + intTimeIncr)) / 2 Then
                            GetTimeSlotValue = intRetIndex + intTimeIncr

                        Else
                            GetTimeSlotValue = intRetIndex
                        End If
                        Exit Function
                    End If
RetIndex:
                    intRetIndex += intTimeIncr

                Next
            Next
            ' Hours 1 to 11 continue the count after hour 12 of the same half-day; if no slot
            ' matches, for example with an hour outside 1–12, the function falls through and
            ' returns 0.
            For j = 1 To 11
                For intMin = 0 To 59 Step intTimeIncr
                    Select Case i
                        Case 0 'AM

                            If intHours = j AndAlso strAMPM = i _
                              AndAlso intMinutes >= intMin AndAlso intMinutes <= (intMin + intTimeIncr) Then


                                If intMinutes >= (intMin + (intMin + intTimeIncr)) / 2 Then
                                    GetTimeSlotValue = intRetIndex + intTimeIncr

                                Else
                                    GetTimeSlotValue = intRetIndex
                                End If
                                Exit Function
                            End If

                        Case 1 'PM
                            GoTo HoursPM2

                    End Select
                    GoTo RetIndex2

HoursPM2:

                    If intHours = j AndAlso strAMPM = i _
                              AndAlso intMinutes >= intMin AndAlso intMinutes <= (intMin + intTimeIncr) Then

                        If intMinutes >= (intMin + (intMin + intTimeIncr)) / 2 Then
                            GetTimeSlotValue = intRetIndex + intTimeIncr

                        Else
                            GetTimeSlotValue = intRetIndex
                        End If
                        Exit Function
                    End If
RetIndex2:
                    intRetIndex += intTimeIncr

                Next
            Next

        Next

    End Function
#End Region

#Region "Required Field Validators for General Time Tab"
    Public Shared Function ReqFieldValidator(ByVal Proj As String, ByVal Act As String, ByVal Emp As String) As Boolean
        'Validate if the project, employee and activity exist
        Dim lEmployees As Object

        ' Single quotes are doubled before each id goes into the SQL literal; the checks run in
        ' the order project, employee, activity, and the first blank or zero count returns False
        ' without running the rest.
        lEmployees = mdlGlobal.gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PROJECT WHERE PROJECTID = '" & Replace(Proj, "'", "''") & "'", _connection, True)

        If lEmployees = "" Or lEmployees = 0 Then
            ReqFieldValidator = False : Exit Function
        End If

        lEmployees = mdlGlobal.gf_ExecuteQueryScalar("SELECT COUNT(*) FROM EMPLOYEE WHERE EMPLOYEEID = '" & Replace(Emp, "'", "''") & "'", _connection, True)

        If lEmployees = "" Or lEmployees = 0 Then
            ReqFieldValidator = False : Exit Function
        End If

        lEmployees = mdlGlobal.gf_ExecuteQueryScalar("SELECT COUNT(*) FROM ACTIVITY WHERE ACTIVITYID = '" & Replace(Act, "'", "''") & "'", _connection, True)

        If lEmployees = "" Or lEmployees = 0 Then
            ReqFieldValidator = False : Exit Function
        End If

        ReqFieldValidator = True
    End Function
#End Region

#End Region

#Region "Convert To Time Formate"
    Public Function ConvertToTimeFormat(ByVal TimeStr As Double) As String
        Dim hour_tmp As Short
        Dim minute_tmp As Short
        ' TimeStr is minutes since midnight, as GetTimeSlotValue produces; 795 gives hour 13 and
        ' minute 15, and so "01:15 PM". CLng rounds a fractional value before the integer
        ' division.
        hour_tmp = CShort(CLng(TimeStr) \ 60)
        minute_tmp = CShort(TimeStr - (hour_tmp * 60))
        If hour_tmp = 0 Then
            Return (Format(12, "00") & ":" & Format(minute_tmp, "00") & " AM")
        ElseIf hour_tmp = 12 Then
            Return (Format(12, "00") & ":" & Format(minute_tmp, "00") & " PM")
        ElseIf hour_tmp >= 1 And hour_tmp <= 11 Then
            Return (Format(hour_tmp, "00") & ":" & Format(minute_tmp, "00") & " AM")
        ElseIf hour_tmp > 12 And hour_tmp <= 23 Then
            Return (Format((hour_tmp - 12), "00") & ":" & Format(minute_tmp, "00") & " PM")
        End If
        ' A count of 1440 or more matches no branch and yields an empty string; 11:53 PM with a
        ' 15-minute increment rounds up to exactly 1440.
        Return String.Empty
    End Function
#End Region


End Class
End Namespace
