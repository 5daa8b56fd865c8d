' Builds the ELDate filter for the EL1 page from the period picked in cmbPeriod and a reference
' date. GetDateFilter works out a start and end date as strings, one case per period text. It then
' passes both through CDate, falling back to today, and either returns a BETWEEN condition or
' hands the two dates back by reference. Week-based periods read Session FirstDayOfWeek or
' FirstDayOfBiWeek, fiscal periods read gs_CoFYBeginDate, and gs_DataProvider picks the literal
' syntax. The refresh link only forwards to fp_Refresh.
Imports BQTimeLock2017Netx64
Imports System.Web
Imports System.Web.UI
Imports System.Math
Imports System.Configuration.ConfigurationManager
Imports Microsoft.Exchange.WebServices.Data
Imports SelreRenLibrary

Partial Public Class EL1
    Inherits BasePage

    ''' <summary>
    ''' The case is chosen from cmbPeriod's trimmed, upper-cased text. When RptPrint is False the
    ''' result is a SQL condition on ELDate. When True it returns an empty string and puts the two
    ''' dates in fromDate and toDate.
    ''' </summary>
    Private Function GetDateFilter(ByVal pPeriod As String, ByVal pDate As Date, Optional ByVal RptPrint As Boolean = False, Optional ByRef fromDate As String = "", Optional ByRef toDate As String = "") As String

        Dim _fromDayOfWeek As Short

        ' Initialize the date range to start at the very beginning to to a very late End.
        Dim FromDate2 As String = "01/01/1900"
        ' If the period text matches no Case, these defaults leave the range at 1900 to 2099.
        Dim ToDate2 As String = "01/01/2099"
        Dim lcPeriod As String = Me.cmbPeriod.SelectedItem.Text.Trim.ToUpper

        Select Case lcPeriod
            Case "DAY"
                FromDate2 = pDate
                ToDate2 = FromDate2
            Case "WEEK"
                ' Whatever date is selected, get the weeks period based on the first day of week set
                ' on the config screen.
                FromDate2 = pDate
                ' Weekday here numbers Sunday as 1 through Saturday as 7, so
                ' Session("FirstDayOfWeek") must use that same numbering.
                If Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) <> CInt(Session("FirstDayOfWeek")) Then
                    _fromDayOfWeek = Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                    ' The offset steps back to the configured day. For a Wednesday (4) with a
                    ' Monday start (2), the offset is -(4-2) = -2, which lands on the Monday
                    ' before.
                    _fromDayOfWeek = -1 * (_fromDayOfWeek - CInt(Session("FirstDayOfWeek")))

                    ' Adjust the date based on the First Day of Week
                    FromDate2 = DateAdd(DateInterval.Day, _fromDayOfWeek, CDate(FromDate2))

                    ' A positive offset means the configured day comes later in the week than
                    ' pDate. For a Sunday (1) with a Monday start (2), the offset +1 gives the
                    ' next Monday, and minus 7 gives the previous Monday.
                    If _fromDayOfWeek > 0 Then
                        FromDate2 = DateAdd(DateInterval.Day, -7, CDate(FromDate2))
                    End If
                End If
                ' Adding 6 days gives an inclusive seven-day range, for example Monday through
                ' Sunday.
                ToDate2 = DateAdd("d", 6, CDate(FromDate2))

            Case "BI-WEEKLY"
                ' * Whatever date is selected, get the 2 week period based on the first day of BI week set
                ' * on the config screen.
                FromDate2 = pDate
                ' Same alignment as WEEK but keyed to FirstDayOfBiWeek. The start is only matched
                ' by weekday, so it is the latest such weekday on or before pDate, not a fixed
                ' fortnight boundary.
                If Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) <> CInt(Session("FirstDayOfBiWeek")) Then
                    _fromDayOfWeek = Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                    _fromDayOfWeek = -1 * (_fromDayOfWeek - CInt(Session("FirstDayOfBiWeek")))

                    ' * adjust the date based on the First Day of Week
                    FromDate2 = DateAdd(DateInterval.Day, _fromDayOfWeek, CDate(FromDate2))
                    If _fromDayOfWeek > 0 Then
                        ' Subtract 7 more days in this case. Otherwise the Current Week is showing next week
                        FromDate2 = DateAdd(DateInterval.Day, -7, CDate(FromDate2))
                    End If
                End If
                ' Adding 13 days gives an inclusive fourteen-day range.
                ToDate2 = DateAdd("d", 13, CDate(FromDate2))

            Case "MONTH"
                ' The month is cool. It always starts on the first and ends on the last regardless.
                FromDate2 = pDate
                ToDate2 = pDate
                Dim intX As Short
                ' intX is the day of the month minus one. For 17 Feb 2024 it is 16, so stepping
                ' back gives 1 Feb. Adding one month and removing one day gives 29 Feb.
                intX = Val(CStr(DatePart(DateInterval.Day, CDate(FromDate2), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))) - 1
                FromDate2 = DateAdd(DateInterval.Day, -1 * intX, CDate(FromDate2))
                ToDate2 = DateAdd(DateInterval.Month, 1, CDate(FromDate2))
                ToDate2 = DateAdd(DateInterval.Day, -1, CDate(ToDate2))

            Case "BI-MONTHLY"
                ' * Whatever date is selected, get the 2 month period based on the first day of week set
                ' * on the config screen.
                FromDate2 = pDate
                If Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) <> CInt(Session("FirstDayOfWeek")) Then
                    _fromDayOfWeek = Weekday(FromDate2, Microsoft.VisualBasic.FirstDayOfWeek.Sunday)
                    _fromDayOfWeek = -1 * (_fromDayOfWeek - CInt(Session("FirstDayOfWeek")))
                    ' * adjust the date based on the First Day of Week
                    FromDate2 = DateAdd(DateInterval.Day, _fromDayOfWeek, CDate(FromDate2))
                    If _fromDayOfWeek > 0 Then
                        ' Subtract 7 more days in this case. Otherwise the Current Week is showing next week
                        FromDate2 = DateAdd(DateInterval.Day, -7, CDate(FromDate2))
                    End If
                End If
                ' The range is 60 days inclusive from the aligned weekday, not two calendar
                ' months.
                ToDate2 = DateAdd("d", 59, CDate(FromDate2))

            Case "SEMI-MONTHLY"
                ' Whatever date is selected, get the 1/2 month period based on the first or 16th
                FromDate2 = pDate
                ToDate2 = pDate
                ' The range is built as text, so the parts must follow the current culture's order
                ' and separator for the later CDate to read them correctly.
                Dim DTS As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DateSeparator
                Dim ShortDMYFmt As String = "d" & DTS & "MM" & DTS & "yyyy"
                Dim ShortDDMMYFmt As String = "dd" & DTS & "MM" & DTS & "yyyy"
                Dim ShortDMMYFmt As String = "d" & DTS & "M" & DTS & "yyyy"
                ' If the date has the format Day/Month/Year then
                If System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = ShortDMYFmt Or
                System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = ShortDDMMYFmt Or System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = ShortDMMYFmt Then
                    ' Days 1 to 15 give the first half. Day 16 onward runs to the month's last
                    ' day. For 20 Feb 2023 in a day-first culture using "/", the range is
                    ' 16/2/2023 to 28/2/2023.
                    If pDate.Day < 16 Then
                        ' Year(FromDate2) converts the string just assigned back to a date to take
                        ' its year, so the built text must be parseable.
                        FromDate2 = "1" & DTS & pDate.Month & DTS & Year(FromDate2)
                        ToDate2 = "15" & DTS & pDate.Month & DTS & Year(FromDate2)
                    Else
                        FromDate2 = "16" & DTS & pDate.Month & DTS & Year(FromDate2)
                        ToDate2 = System.DateTime.DaysInMonth(pDate.Year, pDate.Month) & DTS & pDate.Month & DTS & Year(FromDate2)
                    End If
                Else
                    If pDate.Day < 16 Then
                        FromDate2 = pDate.Month & DTS & "1" & DTS & Year(FromDate2)
                        ToDate2 = pDate.Month & DTS & "15" & DTS & Year(FromDate2)
                    Else
                        FromDate2 = pDate.Month & DTS & "16" & DTS & Year(FromDate2)
                        ToDate2 = pDate.Month & DTS & System.DateTime.DaysInMonth(pDate.Year, pDate.Month) & DTS & Year(FromDate2)
                    End If
                End If

            Case "YEAR"
                FromDate2 = pDate
                ToDate2 = pDate
                ' These English month-name strings are read by CDate further down. The ToDate2
                ' line takes its year from the new FromDate2 text.
                FromDate2 = "Jan 01 " & Year(FromDate2)
                ToDate2 = "December 31 " & Year(FromDate2)

            Case "THIS FISCAL YEAR TO DATE"
                ' The fiscal-year begin date comes from the session and is converted implicitly to
                ' DateTime.
                Dim dat As DateTime = HttpContext.Current.Session("gs_CoFYBeginDate")
                FromDate2 = dat
                FromDate2 = FormatDateTime(FromDate2, DateFormat.ShortDate)
                ToDate2 = FormatDateTime(Now(), DateFormat.ShortDate)

            Case "THIS FISCAL YEAR"
                Dim dat As DateTime = HttpContext.Current.Session("gs_CoFYBeginDate")
                FromDate2 = dat
                FromDate2 = FormatDateTime(FromDate2, DateFormat.ShortDate)
                ToDate2 = DateAdd(DateInterval.Month, 12, dat)
                ToDate2 = DateAdd(DateInterval.Day, -1, CDate(ToDate2))

            Case "THIS FISCAL QUARTER"
                Dim dat As DateTime = HttpContext.Current.Session("gs_CoFYBeginDate")
                FromDate2 = dat
                ' DateDiff by month counts month boundaries crossed, not whole months. With a
                ' begin date of 1 Jul 2023 and today 15 Nov 2023 it gives 4, which selects 1 Oct
                ' to 31 Dec.
                Dim intX As Integer = DateDiff(DateInterval.Month, dat, Today)
                ' A negative count falls into the first quarter. A count of 12 or more matches no
                ' branch, leaving FromDate2 at the begin date and ToDate2 at the 2099 default.
                If intX < 3 Then
                    FromDate2 = dat
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, dat))
                ElseIf intX >= 3 AndAlso intX < 6 Then
                    FromDate2 = DateAdd(DateInterval.Month, 3, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, dat))
                ElseIf intX >= 6 AndAlso intX < 9 Then
                    FromDate2 = DateAdd(DateInterval.Month, 6, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, dat))
                ElseIf intX >= 9 AndAlso intX < 12 Then
                    FromDate2 = DateAdd(DateInterval.Month, 9, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 12, dat))
                End If

            Case "LAST FISCAL YEAR"
                Dim dat As DateTime = HttpContext.Current.Session("gs_CoFYBeginDate")
                ' The previous fiscal year runs from the begin date minus one year to the day
                ' before twelve months later.
                FromDate2 = DateAdd(DateInterval.Year, -1, dat)
                FromDate2 = FormatDateTime(FromDate2, DateFormat.ShortDate)
                ToDate2 = DateAdd(DateInterval.Month, 12, CDate(FromDate2))
                ToDate2 = DateAdd(DateInterval.Day, -1, CDate(ToDate2))

            Case "LAST FISCAL QUARTER"
                Dim dat As DateTime = HttpContext.Current.Session("gs_CoFYBeginDate")
                FromDate2 = dat
                Dim intX As Integer = DateDiff(DateInterval.Month, dat, Today)
                ' Within the first three months, the last quarter is the three months before the
                ' begin date, ending the day before it.
                If intX < 3 Then
                    FromDate2 = DateAdd(DateInterval.Month, -3, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, dat)
                ElseIf intX >= 3 AndAlso intX < 6 Then
                    FromDate2 = dat
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, dat))
                ElseIf intX >= 6 AndAlso intX < 9 Then
                    FromDate2 = DateAdd(DateInterval.Month, 3, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, dat))
                ElseIf intX >= 9 AndAlso intX < 12 Then
                    FromDate2 = DateAdd(DateInterval.Month, 6, dat)
                    ToDate2 = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, dat))
                End If

            Case "ALL"
                Dim _DPvdr As String = CStr(Session("gs_DataProvider")).ToUpper
                ' SQL gets month-name text, while other providers get numeric month/day/year text.
                If _DPvdr = "SQL" Then
                    FromDate2 = "Jan 01 1900"
                    ToDate2 = "Jan 01 2099"
                Else
                    FromDate2 = "1/1/1900"
                    ToDate2 = "1/1/2099"
                End If

            Case "CUSTOM"
                ' If either box is empty, both ends fall back to a wide 1970 to 2099 range from
                ' gf_ConvertDateToString.
                If Me.txtDateFromEL.Text = "" OrElse Me.txtDateToEL.Text = "" Then
                    FromDate2 = gf_ConvertDateToString("1", "1", "1970")
                    ToDate2 = gf_ConvertDateToString("1", "1", "2099")
                Else
                    FromDate2 = Me.txtDateFromEL.Text.Trim
                    ToDate2 = Me.txtDateToEL.Text.Trim
                End If

        End Select

        Try
            ' Text that CDate cannot parse is replaced by today's short date, and likewise for
            ' ToDate2. A bad custom entry therefore narrows that end to today instead of raising
            ' an error.
            FromDate2 = CDate(FromDate2)

        Catch ex As Exception
            FromDate2 = Now.ToShortDateString

        End Try

        Try
            ToDate2 = CDate(ToDate2)
        Catch ex As Exception
            ToDate2 = Now.ToShortDateString

        End Try


        ' Assigning the Date back to a String formats it in the current culture. After the
        ' fallbacks above, both values parse here.
        FromDate2 = CDate(FromDate2)
        ToDate2 = CDate(ToDate2)

        'Assign the values to the function variables
        Dim strDateF As String
        If Not RptPrint Then
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' SQL takes quoted date literals, built through MakeUSDATE.
                    strDateF = "ELDate BETWEEN '" & MakeUSDATE(FromDate2, False) & "' AND '" & MakeUSDATE(ToDate2, False) & "'"
                Case Else
                    ' Other providers take #-delimited date literals, built through MakeUSDATE.
                    strDateF = "ELDate BETWEEN #" & MakeUSDATE(FromDate2, False) & "# AND #" & MakeUSDATE(ToDate2, False) & "#"
            End Select
            Return strDateF
        Else
            'Return Date values separately
            If RptPrint Then
                ' In report mode the culture-formatted strings go back to the caller through the
                ' ByRef parameters.
                fromDate = FromDate2
                toDate = ToDate2
                Return ""
            End If
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' The refresh link passes 0 to fp_Refresh and does nothing else.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkRefresh.Click
        fp_Refresh(0)
    End Sub


End Class
