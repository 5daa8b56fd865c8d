' Works out a from/to date pair for a named date range and writes it to the response as plain
' text. Defaults come from the session value gd_FromDate, the dateFrom and dateTo query values,
' and fixed 1970 and 2099 bounds. The week start setting is then read through the session
' connection cnGlobal into Session("FirstDayOfWeek"). A Select Case on the "value" query parameter
' replaces the dates relative to today, gd_FromDate or the fiscal year begin date in
' Session("gs_CoFYBeginDate"). Unless value is ALL, both dates pass through gf_ConvertDateToString
' before the response is written.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Globalization

Partial Public Class MultiPurposeAJAXFunctions
    Inherits BasePage

#Region " fp_GetDateRangeOptions "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Jan 7, 2010
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Sub fp_GetDateRangeOptions()

        '\\ Get the default dates
        Dim dDateFrom As Date
        Dim dDateTo As Date

        ' Holds the uppercased, trimmed range name from the query string and stays empty when
        ' "value" is absent.
        Dim sDecenialValue As String = ""

        ' With no gd_FromDate in session, the query string dateFrom is ignored and the from date
        ' starts at the 1970 default.
        If Session("gd_FromDate") = Nothing Then
            dDateFrom = gf_ConvertDateToString("1", "1", "1970")
        Else
            If Request.QueryString("dateFrom") IsNot Nothing _
                 AndAlso Request.QueryString("dateFrom") <> "" Then
                Try
                    ' The string is converted to a Date implicitly. Text that cannot be read as a
                    ' date throws, and the Catch falls back to today.
                    dDateFrom = Request.QueryString("dateFrom")
                Catch ex As Exception
                    dDateFrom = DateTime.Now().ToShortDateString
                End Try
            Else
                dDateFrom = CType(Session("gd_FromDate"), Date)
            End If
        End If

        ' Unlike the from date, this does not depend on the session. With no dateTo in the query,
        ' the 2099 bound is used.
        If Request.QueryString("dateTo") IsNot Nothing _
             AndAlso Request.QueryString("dateTo") <> "" Then
            Try
                dDateTo = Request.QueryString("dateTo")
            Catch ex As Exception
                dDateTo = DateTime.Now().ToShortDateString
            End Try
        Else
            dDateTo = gf_ConvertDateToString("1", "1", "2099")
        End If

        '\\ Get the decenial value to check for "all" or "as of"
        If Request.QueryString("value") IsNot Nothing Then
            sDecenialValue = Request.QueryString("value").ToUpper.Trim
        End If

        '\\ This is a bandaid as case 11641 was getting triggered on page load for
        '\\ certain tools which resulted in a javascript error for these reasons:
        '\\ -If it was the default, the dropdown has a value of "" which sets the
        '\\  value of decenialValue to ""
        '\\ -we fall into the ccase statement as teh first case with this value
        '\\ -the from and to dates don't get updated
        '\\ Need a more elegant solution, hopefully we do this on the server side
        '\\ which will address not having to rely on the js to make it happen
        If sDecenialValue = "" Then
            ' No Case matches "TODAY'S DATE", so this empty value falls to Case Else. That gives
            ' gd_FromDate through the 2099 bound, not a one-day range.
            sDecenialValue = "Today's Date"
        End If

        Dim sFirstDayOfWeekNumeric As String = "1"

        ' The setting's default is DayNames(0), the current culture's name for Sunday.
        ' gf_ConvertWeekDayToNumber turns the name into the number kept in session for the Weekday
        ' calls below.
        HttpContext.Current.Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection),
                                                          "WEEK_WEEKBEGINDAY",
                                                          CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0),
                                                          False,
                                                          "",
                                                          False))

        sFirstDayOfWeekNumeric = HttpContext.Current.Session("FirstDayOfWeek")

        Try
            ' A blank or non-numeric setting falls back to "1", so CInt never fails later; 1 is
            ' FirstDayOfWeek.Sunday for Weekday.
            If sFirstDayOfWeekNumeric = "" Then
                sFirstDayOfWeekNumeric = "1"
            ElseIf IsNumeric(sFirstDayOfWeekNumeric) = False Then
                sFirstDayOfWeekNumeric = "1"
            End If
        Catch ex As Exception
        End Try

        '\\ Assign the appropriate dates 
        Select Case (Trim(UCase(sDecenialValue)))
            Case "ALL"
                dDateFrom = CType(Session("gd_FromDate"), Date)
                dDateTo = gf_ConvertDateToString("1", "1", "2099")
            ' Runs from the session start date up to dateTo when given, otherwise up to today.
            Case "AS OF"
                dDateFrom = CType(HttpContext.Current.Session("gd_FromDate"), Date)
                If Request.QueryString("dateTo") IsNot Nothing _
                     AndAlso Request.QueryString("dateTo") <> "" Then
                    Try
                        dDateTo = Request.QueryString("dateTo")
                    Catch ex As Exception
                        dDateTo = DateTime.Now().ToShortDateString
                    End Try
                Else
                    dDateTo = Today
                End If
            Case "THIS MONTH"
                Dim iSubtractDays As Integer

                dDateFrom = Now().ToString
                dDateTo = Now().ToString

                ' DatePart gives the day of the month. For the 17th, iSubtractDays is 16, which
                ' moves the date back to the 1st; the next two steps then give the last day of the
                ' month.
                iSubtractDays = Val(DatePart(DateInterval.Day, dDateFrom)) - 1

                dDateFrom = DateAdd(DateInterval.Day, (-1 * iSubtractDays), dDateFrom)

                dDateTo = DateAdd(DateInterval.Month, 1, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "LAST MONTH"
                ' Today minus Day plus 1 is the first of this month, and one month back is the
                ' first of last month. From 20 March this gives 1 February, and the end date
                ' becomes 28 or 29 February.
                dDateFrom = DateAdd(DateInterval.Day, 0 - Today.Day + 1, Today)
                dDateFrom = DateAdd(DateInterval.Month, -1, dDateFrom)

                dDateTo = DateAdd(DateInterval.Month, 1, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)

                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
            ' Keeps gd_FromDate as the start. The end is built by going back one month, snapping
            ' to the 1st, adding a month and subtracting a day, which gives the last day of the
            ' previous month.
            Case "AS OF LAST MONTH"
                dDateFrom = CType(HttpContext.Current.Session("gd_FromDate"), Date)
                dDateTo = DateAdd(DateInterval.Month, -1, Today)
                dDateTo = DateAdd(DateInterval.Day, 0 - dDateTo.Day + 1, dDateTo)
                dDateTo = DateAdd(DateInterval.Month, 1, dDateTo)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "THIS YEAR TO DATE"
                ' Today minus DayOfYear plus 1 is 1 January of the current year.
                dDateFrom = DateAdd(DateInterval.Day, 0 - Today.DayOfYear + 1, Today)
                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                dDateTo = FormatDateTime(Now, DateFormat.ShortDate)
            Case "THIS YEAR"
                dDateFrom = DateAdd(DateInterval.Day, 0 - Today.DayOfYear + 1, Today)
                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                ' 1 January plus 12 months minus one day is 31 December.
                dDateTo = DateAdd(DateInterval.Month, 12, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "THIS FISCAL YEAR TO DATE"
                '///Get begin date of fiscal year
                Dim dCoFYBeginDate As Date = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))

                ' The fiscal range starts at the session begin date exactly as stored, with no
                ' adjustment to the current year.
                dDateFrom = dCoFYBeginDate

                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                dDateTo = FormatDateTime(Now, DateFormat.ShortDate)
            Case "THIS FISCAL YEAR"
                '///Get begin date of fiscal year
                Dim dCoFYBeginDate As Date = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))

                dDateFrom = dCoFYBeginDate

                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                ' A begin date of 1 July gives an end of 30 June the following year.
                dDateTo = DateAdd(DateInterval.Month, 12, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "LAST FISCAL YEAR"
                '///Get begin date of fiscal year
                Dim dCoFYBeginDate As Date = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))

                ' Last fiscal year is the same 12-month span shifted back one year from the stored
                ' begin date.
                dDateFrom = DateAdd(DateInterval.Year, -1, dCoFYBeginDate)

                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                dDateTo = DateAdd(DateInterval.Month, 12, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "LAST FISCAL QUARTER"
                '///Get begin date of fiscal year
                Dim dCoFYBeginDate As Date = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                Dim iMonthDiff As Integer

                dDateFrom = dCoFYBeginDate

                ' DateDiff in months counts month boundaries crossed, not full months elapsed.
                ' Each band of 3 selects a quarter; with a begin of 1 April and today in August
                ' the count is 4, giving the 3 to 6 band.
                iMonthDiff = DateDiff(DateInterval.Month, dCoFYBeginDate, Today)

                ' A count under 3, including a negative one, takes the three months before the
                ' begin date as the last quarter. A count of 12 or more matches no branch, so
                ' dDateFrom stays at the begin date and dDateTo keeps the value set before the
                ' Select.
                If iMonthDiff < 3 Then
                    dDateFrom = DateAdd(DateInterval.Month, -3, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, dCoFYBeginDate)
                ElseIf iMonthDiff >= 3 And iMonthDiff < 6 Then
                    dDateFrom = dCoFYBeginDate
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, dCoFYBeginDate))
                ElseIf iMonthDiff >= 6 And iMonthDiff < 9 Then
                    dDateFrom = DateAdd(DateInterval.Month, 3, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, dCoFYBeginDate))
                ElseIf iMonthDiff >= 9 And iMonthDiff < 12 Then
                    dDateFrom = DateAdd(DateInterval.Month, 6, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, dCoFYBeginDate))
                End If
            Case "THIS FISCAL QUARTER"
                '///Get begin date of fiscal year
                Dim dCoFYBeginDate As Date = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                Dim iMonthDiff As Integer

                dDateFrom = dCoFYBeginDate

                iMonthDiff = DateDiff(DateInterval.Month, dCoFYBeginDate, Today)

                ' Each band starts at the begin date plus 0, 3, 6 or 9 months and ends one day
                ' before the next 3-month step. A count of 12 or more leaves the same values as in
                ' the last fiscal quarter case.
                If iMonthDiff < 3 Then
                    dDateFrom = dCoFYBeginDate
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, dCoFYBeginDate))
                ElseIf iMonthDiff >= 3 And iMonthDiff < 6 Then
                    dDateFrom = DateAdd(DateInterval.Month, 3, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, dCoFYBeginDate))
                ElseIf iMonthDiff >= 6 And iMonthDiff < 9 Then
                    dDateFrom = DateAdd(DateInterval.Month, 6, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, dCoFYBeginDate))
                ElseIf iMonthDiff >= 9 And iMonthDiff < 12 Then
                    dDateFrom = DateAdd(DateInterval.Month, 9, dCoFYBeginDate)
                    dDateTo = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 12, dCoFYBeginDate))
                End If
            Case "LAST 2 MONTHS"
                Dim iSubtractDays As Integer

                dDateFrom = DateAdd(DateInterval.Month, -1, Now())
                dDateFrom = dDateFrom.ToString
                dDateTo = DateAdd(DateInterval.Month, -1, Now())
                dDateTo = dDateTo.ToString

                ' As in THIS MONTH, this moves a date that is one month back to the 1st of that
                ' month. The end is then the last day of the previous month.
                iSubtractDays = Val(DatePart(DateInterval.Day, dDateFrom)) - 1

                dDateFrom = DateAdd(DateInterval.Day, (-1 * iSubtractDays), dDateFrom)

                dDateTo = DateAdd(DateInterval.Month, 1, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)

                ' Going one more month back makes the range the two full months before the current
                ' one. In May it runs from 1 March to 30 April.
                dDateFrom = DateAdd(DateInterval.Month, -1, dDateFrom)
                dDateFrom = dDateFrom.ToString
            Case "LAST 3 MONTHS"
                Dim iSubtractDays As Integer

                dDateFrom = DateAdd(DateInterval.Month, -1, Now())
                dDateFrom = dDateFrom.ToString
                dDateTo = DateAdd(DateInterval.Month, -1, Now())
                dDateTo = dDateTo.ToString

                iSubtractDays = Val(DatePart(DateInterval.Day, dDateFrom)) - 1

                dDateFrom = DateAdd(DateInterval.Day, (-1 * iSubtractDays), dDateFrom)

                dDateTo = DateAdd(DateInterval.Month, 1, dDateFrom)
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)

                ' Going two months back from the 1st of last month gives three full months. In May
                ' it runs from 1 February to 30 April.
                dDateFrom = DateAdd(DateInterval.Month, -2, dDateFrom)
                dDateFrom = dDateFrom.ToString
            Case "THIS WEEK TO DATE"
                ' Weekday returns 1 to 7, counting from the configured first day of the week.
                ' Today's position in the week sets how far back the week started.
                Dim iWeekDay As Integer = Weekday(Now(), CInt(sFirstDayOfWeekNumeric))

                dDateTo = FormatDateTime(Now(), DateFormat.ShortDate)

                ' Going back iWeekDay minus 1 days lands on the first day of the current week. If
                ' today is the 3rd day, that is two days earlier.
                dDateFrom = FormatDateTime(DateAdd(DateInterval.Day, -iWeekDay + 1, dDateTo), DateFormat.ShortDate)
            Case "THIS MONTH TO DATE"
                dDateFrom = DateAdd(DateInterval.Day, 0 - Today.Day + 1, Today)
                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                dDateTo = FormatDateTime(Now, DateFormat.ShortDate)
            Case "THIS QUARTER TO DATE"
                Dim iBackQuarters As Int16

                ' iBackQuarters is today's 1-based position within its calendar quarter. Months 1
                ' to 3 use the month itself, and later months use Mod 3, where 0 means the
                ' quarter's third month.
                If Today.Month > 3 Then
                    iBackQuarters = Today.Month Mod 3
                Else
                    iBackQuarters = Today.Month
                End If

                If iBackQuarters = 0 Then iBackQuarters = 3

                ' Going back position minus 1 months and snapping to the 1st gives the quarter
                ' start. From 15 May, position 2 gives 1 April.
                dDateFrom = DateAdd(DateInterval.Month, -iBackQuarters + 1, Today)
                dDateFrom = DateAdd(DateInterval.Day, -dDateFrom.Day + 1, dDateFrom)
                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)
                dDateTo = FormatDateTime(Now, DateFormat.ShortDate)
            Case "LAST WEEK"
                Dim iWeekDay As Integer = Weekday(Now(), CInt(sFirstDayOfWeekNumeric))

                ' Going back iWeekDay days lands on the last day of the previous week. From the
                ' 3rd day of the week that is three days earlier, and the start is six days before
                ' that.
                dDateTo = FormatDateTime(DateAdd(DateInterval.Day, -iWeekDay, Today), DateFormat.ShortDate)

                dDateFrom = FormatDateTime(DateAdd(DateInterval.Day, -6, dDateTo), DateFormat.ShortDate)
            Case "LAST QUARTER"
                Dim iBackQuarters As Int16

                '\\ Assign the From date
                dDateFrom = DateAdd(DateInterval.Month, -3, Today)

                ' This uses the same quarter-position logic as THIS QUARTER TO DATE, but applied
                ' to the date three months ago. From 15 May that is 15 February, position 2, so
                ' the start is 1 January.
                If dDateFrom.Month > 3 Then
                    iBackQuarters = dDateFrom.Month Mod 3
                Else
                    iBackQuarters = dDateFrom.Month
                End If

                If iBackQuarters = 0 Then iBackQuarters = 3

                dDateFrom = DateAdd(DateInterval.Month, -iBackQuarters + 1, dDateFrom)
                dDateFrom = DateAdd(DateInterval.Day, -dDateFrom.Day + 1, dDateFrom)

                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)

                '\\ Assign the To date
                dDateTo = DateAdd(DateInterval.Quarter, 1, dDateFrom)
                ' One quarter after the start, minus a day, is the quarter's last day; for a 1
                ' January start that is 31 March.
                dDateTo = DateAdd(DateInterval.Day, -1, dDateTo)
            Case "LAST YEAR"
                Dim sYear As String

                '\\ Assign the from date
                dDateFrom = DateAdd(DateInterval.Year, -1, Today)
                sYear = dDateFrom.Year
                ' The "1/1/" text is read in the current culture; day and month are both 1, so the
                ' order does not matter.
                dDateFrom = "1/1/" & sYear
                dDateFrom = FormatDateTime(dDateFrom, DateFormat.ShortDate)

                ' The to date is built from its parts, so it does not depend on the current culture.
                dDateTo = New Date(CInt(sYear), 12, 31)
                dDateTo = FormatDateTime(dDateTo, DateFormat.ShortDate)
            Case "TODAY"
                '\\ Assign the from date
                dDateFrom = FormatDateTime(Now, DateFormat.ShortDate)
                dDateTo = FormatDateTime(Now, DateFormat.ShortDate)
            Case "AS OF LAST YEAR"
                Dim sYear As String

                '\\ Assign the from date
                dDateFrom = CType(HttpContext.Current.Session("gd_FromDate"), Date)

                '\\ Assign the to date
                dDateTo = DateAdd(DateInterval.Year, -1, Today)
                sYear = dDateTo.Year
                ' The year comes from a date one year back, so the range ends on 31 December of
                ' last year.
                dDateTo = New Date(CInt(sYear), 12, 31)
                dDateTo = FormatDateTime(dDateTo, DateFormat.ShortDate)
            ' The query dates are used as given, each falling back to today when absent, empty or
            ' unreadable.
            Case "CUSTOM"

                '\\ Assign the from date
                If Request.QueryString("dateFrom") IsNot Nothing _
                     AndAlso Request.QueryString("dateFrom") <> "" Then
                    Try
                        dDateFrom = Request.QueryString("dateFrom")
                    Catch ex As Exception
                        dDateFrom = System.DateTime.Now.ToShortDateString
                    End Try
                Else
                    dDateFrom = Today
                End If

                '\\ Assign the to date
                If Request.QueryString("dateTo") IsNot Nothing _
                        AndAlso Request.QueryString("dateTo") <> "" Then
                    Try
                        dDateTo = Request.QueryString("dateTo")
                    Catch ex As Exception
                        dDateTo = System.DateTime.Now.ToShortDateString
                    End Try
                Else
                    dDateTo = Today
                End If
            ' This also covers ALL, which uses the same session start and 2099 bound.
            Case Else
                '\\ Assign the From date
                dDateFrom = CType(HttpContext.Current.Session("gd_FromDate"), Date)

                '\\ Assign the To date
                dDateTo = gf_ConvertDateToString("1", "1", "2099")
        End Select

        '\\ Check if we are not returning all dates then convert to the current date format
        If Request.QueryString("value") IsNot Nothing Then
            If Request.QueryString("value").ToUpper <> "ALL" Then
                ' Both dates are rebuilt from their day, month and year parts through
                ' gf_ConvertDateToString, and the result is assigned back to a Date.
                dDateFrom = gf_ConvertDateToString(dDateFrom.Day, dDateFrom.Month, dDateFrom.Year)
                '\\since we are hardcoding the year, this dDateTo handles any date based tool
                dDateTo = gf_ConvertDateToString(dDateTo.Day, dDateTo.Month, dDateTo.Year)
            End If
        End If

        ' The caller receives the two dates as text, joined by "###", and splits the range on that
        ' marker.
        Response.Write(dDateFrom & "###" & dDateTo)

    End Sub


#End Region '15-06-09 " fp_GetDateRangeOptions "


End Class
