' Turns a named reporting period, such as "This Month", "Last Quarter" or "As Of Today", into a
' start date and an end date returned through two ByRef parameters. The routine first reloads the
' first-day-of-week setting into session, using the connection held in session, and then branches
' on the period name. Calendar periods are worked out from Today or Now, fiscal periods from the
' session's fiscal-year begin date, and "As Of" periods from the session's from-date. Many
' branches pass a date through FormatDateTime to a short-date string and assign it back to a Date,
' which drops the time of day.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Math
Imports System.Web.Mail
Imports System.Drawing.Color
Imports ValreLio.clsUtilities
Imports ValreLio.clsAS400

Partial Module mdlReports


    ''' <summary>
    ''' Both output dates are set only by the branch that matches. A blank Ps_Freq is treated as
    ''' "Today's Date". A name that matches no case falls to Case Else.
    ''' </summary>
    Public Sub gp_selStaticDate(ByVal Ps_Freq As String, _
                                ByRef ld_StaticStartDate As Date, _
                                ByRef ld_StaticEndDate As Date)

        Dim li_FreqDay As Integer
        Dim li_ReportFreq As Short
        Dim ls_AddString As String
        ' Holds the week's first day as numeric text, which Weekday converts implicitly under
        ' Option Strict Off. "1" means Sunday.
        Dim li_FirstDayOfWeek As String = "1"

        If Ps_Freq = "" Then
            Ps_Freq = "Today's Date"
        End If

        ' Read again on every call from the WEEK_WEEKBEGINDAY setting, defaulting to the current
        ' culture's name for Sunday. The result is converted to a day number and cached in session
        ' before it is copied locally.
        HttpContext.Current.Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, "", False))
        li_FirstDayOfWeek = HttpContext.Current.Session("FirstDayOfWeek")
        Try
            ' Blank or non-numeric values fall back to "1". Any exception raised during these
            ' checks is ignored and the current value is kept.
            If li_FirstDayOfWeek = "" Then
                li_FirstDayOfWeek = "1"
            ElseIf Not IsNumeric(li_FirstDayOfWeek) Then
                li_FirstDayOfWeek = "1"
            End If
        Catch ex As Exception

        End Try

        ' Matching ignores letter case and surrounding spaces, so " last month " selects "LAST
        ' MONTH".
        Select Case Trim(UCase(Ps_Freq))

            Case "THIS MONTH"

                ' Going back Day-1 days lands on the 1st. For the 17th, that is 16 days back. The
                ' end date is the 1st plus one month minus one day, which gives 31 March for
                ' March.
                ld_StaticStartDate = DateAdd(DateInterval.Day, -Today.Day + 1, Today)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = DateAdd(DateInterval.Month, 1, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)
                ld_StaticEndDate = FormatDateTime(ld_StaticEndDate, DateFormat.ShortDate)

            Case "THIS WEEK"
                ' Weekday gives today's position, from 1 to 7, counted from the configured first
                ' day. With Sunday first, a Wednesday gives 4, so the start is 3 days back
                ' (Sunday) and the end is start + 6 (Saturday).
                li_FreqDay = Weekday(Now, li_FirstDayOfWeek)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)
                ld_StaticStartDate = FormatDateTime(DateAdd(DateInterval.Day, -li_FreqDay + 1, ld_StaticEndDate), DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(DateAdd(DateInterval.Day, 6, ld_StaticStartDate), DateFormat.ShortDate)

            Case "THIS QUARTER"

                ' Finds today's month within its calendar quarter. Months 4–12 use Mod 3, with 0
                ' mapped to 3, and months 1–3 are their own position. For August, 8 Mod 3 = 2, so
                ' the start goes back one month to July and then to 1 July. The end is 1 October
                ' minus a day, which is 30 September.
                If Today.Month > 3 Then
                    li_ReportFreq = Today.Month Mod 3
                Else
                    li_ReportFreq = Today.Month
                End If
                If li_ReportFreq = 0 Then li_ReportFreq = 3
                ld_StaticStartDate = DateAdd(DateInterval.Month, -li_ReportFreq + 1, Today)
                ' Snaps to the 1st after moving months, so DateAdd clamping a 31st to a shorter
                ' month does no harm.
                ld_StaticStartDate = DateAdd(DateInterval.Day, -ld_StaticStartDate.Day + 1, ld_StaticStartDate)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = DateAdd(DateInterval.Month, 3, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)
                ld_StaticEndDate = FormatDateTime(ld_StaticEndDate, DateFormat.ShortDate)

            Case "THIS WEEK TO DATE"

                ' Same start as "This Week", but the range ends today instead of six days later.
                li_FreqDay = Weekday(Now, li_FirstDayOfWeek)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)
                ld_StaticStartDate = FormatDateTime(DateAdd(DateInterval.Day, -li_FreqDay + 1, ld_StaticEndDate), DateFormat.ShortDate)

            Case "THIS MONTH TO DATE"

                ld_StaticStartDate = DateAdd(DateInterval.Day, -Today.Day + 1, Today)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "THIS QUARTER TO DATE"

                If Today.Month > 3 Then
                    li_ReportFreq = Today.Month Mod 3
                Else
                    li_ReportFreq = Today.Month
                End If
                If li_ReportFreq = 0 Then li_ReportFreq = 3
                ' Same quarter-start steps as "This Quarter", but the range ends today.
                ld_StaticStartDate = DateAdd(DateInterval.Month, -li_ReportFreq + 1, Today)
                ld_StaticStartDate = DateAdd(DateInterval.Day, -ld_StaticStartDate.Day + 1, ld_StaticStartDate)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "THIS YEAR TO DATE"

                ' DayOfYear-1 days back is 1 January. On 10 February, DayOfYear is 41, so the date
                ' goes back 40 days.
                ld_StaticStartDate = DateAdd(DateInterval.Day, -Today.DayOfYear + 1, Today)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "THIS YEAR"

                ld_StaticStartDate = DateAdd(DateInterval.Day, -Today.DayOfYear + 1, Today)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ' The end is not reformatted. It has no time part anyway because the start is
                ' already at midnight.
                ld_StaticEndDate = DateAdd(DateInterval.Month, 12, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)

            Case "THIS FISCAL YEAR TO DATE"

                ' The fiscal begin date is taken from session as stored and converted implicitly
                ' to Date. Its year is not adjusted here.
                Dim ld_FiscalYearBegin As Date = HttpContext.Current.Session("gs_CoFYBeginDate")
                ld_StaticStartDate = ld_FiscalYearBegin
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "THIS FISCAL YEAR"

                Dim ld_FiscalYearBegin As Date = HttpContext.Current.Session("gs_CoFYBeginDate")
                ld_StaticStartDate = ld_FiscalYearBegin
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ' A begin of 1 April gives an end of 31 March: 12 months later minus a day.
                ld_StaticEndDate = DateAdd(DateInterval.Month, 12, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)

            Case "LAST WEEK"
                li_FreqDay = Weekday(Now, li_FirstDayOfWeek)
                ' Going back Weekday days lands on the day before this week's first day. With
                ' Sunday first, a Wednesday (4) gives the previous Saturday, and the start is 6
                ' days earlier.
                ld_StaticEndDate = FormatDateTime(DateAdd(DateInterval.Day, -li_FreqDay, Today), DateFormat.ShortDate)
                ld_StaticStartDate = FormatDateTime(DateAdd(DateInterval.Day, -6, ld_StaticEndDate), DateFormat.ShortDate)

            Case "LAST MONTH"

                ' This gives the 1st of this month, then one month back. The end is computed
                ' before the start is reformatted. It is derived from a midnight date, so it has
                ' no time part either.
                ld_StaticStartDate = DateAdd(DateInterval.Day, -Today.Day + 1, Today)
                ld_StaticStartDate = DateAdd(DateInterval.Month, -1, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Month, 1, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)

            Case "LAST QUARTER"

                ' Steps back three months and then finds that quarter's start, as in "This
                ' Quarter". In February this gives November, then 11 Mod 3 = 2, then 1 October.
                ' Adding one Quarter and subtracting a day gives 31 December.
                ld_StaticStartDate = DateAdd(DateInterval.Month, -3, Today)

                If ld_StaticStartDate.Month > 3 Then
                    li_ReportFreq = ld_StaticStartDate.Month Mod 3
                Else
                    li_ReportFreq = ld_StaticStartDate.Month
                End If
                If li_ReportFreq = 0 Then li_ReportFreq = 3
                ld_StaticStartDate = DateAdd(DateInterval.Month, -li_ReportFreq + 1, ld_StaticStartDate)
                ld_StaticStartDate = DateAdd(DateInterval.Day, -ld_StaticStartDate.Day + 1, ld_StaticStartDate)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = DateAdd(DateInterval.Quarter, 1, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)

            Case "LAST YEAR"

                ' Only the year of this shifted date is kept. It is converted to text for the
                ' helper.
                ld_StaticStartDate = DateAdd(DateInterval.Year, -1, Today)

                ' The year's first and last days are made from their numbers, in any culture.
                ls_AddString = ld_StaticStartDate.Year
                ld_StaticStartDate = gf_ConvertDateToString("1", "1", ls_AddString)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                ld_StaticEndDate = gf_ConvertDateToString("31", "12", ls_AddString)
                ld_StaticEndDate = FormatDateTime(ld_StaticEndDate, DateFormat.ShortDate)

            Case "TODAY'S DATE", "TODAY"

                ' Both ends are today with the time removed, so the range covers a single day.
                ld_StaticStartDate = FormatDateTime(Now, DateFormat.ShortDate)
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "AS OF"

                ' The start is fixed at 1 January 1970 and built through the same helper. The end
                ' is Today, which is already at midnight.
                ld_StaticStartDate = gf_ConvertDateToString("01", "01", "1970")

                ld_StaticEndDate = Today

            Case "AS OF TODAY"

                ' The start comes from the session's from-date by implicit conversion.
                ld_StaticStartDate = HttpContext.Current.Session("gd_FromDate")
                ld_StaticEndDate = FormatDateTime(Now, DateFormat.ShortDate)

            Case "AS OF LAST MONTH"

                ld_StaticStartDate = HttpContext.Current.Session("gd_FromDate")
                'Date of the last month
                ld_StaticEndDate = DateAdd(DateInterval.Month, -1, Today)
                ' This snaps to the 1st of last month, adds a month and subtracts a day to reach
                ' that month's last day. On 31 March, the steps give 28 or 29 February, then 1
                ' February, then 1 March, then the last day of February.
                ld_StaticEndDate = DateAdd(DateInterval.Day, -ld_StaticEndDate.Day + 1, ld_StaticEndDate)
                ld_StaticEndDate = DateAdd(DateInterval.Month, 1, ld_StaticEndDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)

            Case "AS OF LAST YEAR"

                ld_StaticStartDate = HttpContext.Current.Session("gd_FromDate")
                'Date of last year
                ld_StaticEndDate = DateAdd(DateInterval.Year, -1, Today)

                ' The start is the session's from-date, and the end is 31 December of last year.
                ls_AddString = ld_StaticEndDate.Year
                ld_StaticEndDate = gf_ConvertDateToString("31", "12", ls_AddString)
                ld_StaticEndDate = FormatDateTime(ld_StaticEndDate, DateFormat.ShortDate)

            Case "LAST FISCAL YEAR"

                Dim ld_FiscalYearBegin As Date = HttpContext.Current.Session("gs_CoFYBeginDate")

                ' The previous fiscal year is the stored begin date minus one year, running 12
                ' months less a day.
                ld_StaticStartDate = DateAdd(DateInterval.Year, -1, ld_FiscalYearBegin)
                ld_StaticStartDate = FormatDateTime(ld_StaticStartDate, DateFormat.ShortDate)
                'Date of last fiscal year
                ld_StaticEndDate = DateAdd(DateInterval.Month, 12, ld_StaticStartDate)
                ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_StaticEndDate)

            Case "LAST FISCAL QUARTER"

                Dim ld_FiscalYearBegin As Date = HttpContext.Current.Session("gs_CoFYBeginDate")
                ld_StaticStartDate = ld_FiscalYearBegin

                ' grab difference in months between Today's date and BOJ 
                Dim ldif_months As Integer = DateDiff(DateInterval.Month, ld_FiscalYearBegin, Date.Today)

                ' DateDiff by month counts month boundaries crossed and ignores the day. With a
                ' begin of 1 July and today 15 October, the result is 3. Below 3, which includes
                ' negative values, the previous quarter ends the day before the begin date. At 12
                ' or more no branch runs, so the start stays the begin date and the end keeps the
                ' caller's value.
                If ldif_months < 3 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, -3, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, ld_FiscalYearBegin)
                ElseIf ldif_months >= 3 AndAlso ldif_months < 6 Then
                    ld_StaticStartDate = ld_FiscalYearBegin
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, ld_FiscalYearBegin))
                ElseIf ldif_months >= 6 AndAlso ldif_months < 9 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, 3, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, ld_FiscalYearBegin))
                ElseIf ldif_months >= 9 AndAlso ldif_months < 12 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, 6, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, ld_FiscalYearBegin))
                End If

            Case "THIS FISCAL QUARTER"

                Dim ld_FiscalYearBegin As Date = HttpContext.Current.Session("gs_CoFYBeginDate")
                ld_StaticStartDate = ld_FiscalYearBegin

                ' grab difference in months between Today's date and BOJ 
                Dim ldif_months As Integer = DateDiff(DateInterval.Month, ld_FiscalYearBegin, Date.Today)

                ' Uses the same month count to pick the fiscal quarter that contains today. A
                ' count of 7 gives begin + 6 months through begin + 9 months minus a day.
                If ldif_months < 3 Then
                    ld_StaticStartDate = ld_FiscalYearBegin
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, ld_FiscalYearBegin))
                ElseIf ldif_months >= 3 AndAlso ldif_months < 6 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, 3, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, ld_FiscalYearBegin))
                ElseIf ldif_months >= 6 AndAlso ldif_months < 9 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, 6, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, ld_FiscalYearBegin))
                ElseIf ldif_months >= 9 AndAlso ldif_months < 12 Then
                    ld_StaticStartDate = DateAdd(DateInterval.Month, 9, ld_FiscalYearBegin)
                    ld_StaticEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 12, ld_FiscalYearBegin))
                End If

            Case "CUSTOM"

                ' Both dates are set to today's date.
                ld_StaticStartDate = Today
                ld_StaticEndDate = Today

            Case Else

                ' The start is the session's from-date, and the end is 1 January 2099, built from
                ' its parts.
                ld_StaticStartDate = HttpContext.Current.Session("gd_FromDate")
                ld_StaticEndDate = gf_ConvertDateToString("1", "1", "2099")

        End Select

    End Sub

End Module
