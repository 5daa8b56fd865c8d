' Works out a reporting date range for time entries and colors the rows of the time-entry grid by
' billing status. GetDateFilter reads the period chosen in cmbPeriod, a reference date and several
' Session values (week start days, fiscal-year start, data provider). It returns a TEDate BETWEEN
' clause, or hands the two dates back through ByRef arguments when printing. fp_ColorCoding works
' only on rows already in gridTE, so it has an effect only after the grid has been bound.
#Region " Imports "

Imports System
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math

#End Region

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' The selected item's text picks the period branch in GetDateFilter, and the text is matched
    ''' after trimming and upper-casing.
    ''' </summary>
    Protected WithEvents cmbPeriod As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Read only for the CUSTOM period; its text is converted with CDate, so it must parse under
    ''' the current culture.
    ''' </summary>
    Protected WithEvents txtDateFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateTo As System.Web.UI.WebControls.TextBox

#End Region

    ''' <summary>
    ''' Builds the range as strings and converts both ends with CDate at the end. When RptPrint is
    ''' False it returns the filter clause; when True it returns an empty string and fills fromDate
    ''' and toDate instead.
    ''' </summary>
    Private Function GetDateFilter(ByVal pPeriod As String, ByVal pDate As DateTime,
                               Optional ByVal RptPrint As Boolean = False, Optional ByRef fromDate As String = "",
                               Optional ByRef toDate As String = "") As String

        Dim numDay As Short

        Dim FirstDayOfWeek As Short
        Dim FirstDayOfBiWeek As Short

        Dim tReportDate As String
        Dim tReportDateEnd As String
        ' Defaults used when the period text matches no Case, giving an effectively unbounded
        ' range.
        tReportDate = "01/01/1900"
        tReportDateEnd = "01/01/2099"

        ' The total-hours label is shown only for DAY, WEEK, BI-WEEKLY, BI-MONTHLY and
        ' SEMI-MONTHLY; every other period leaves it hidden.
        lblTotHrs.Visible = False

        Dim currDate As DateTime
        Select Case cmbPeriod.SelectedItem.Text.Trim.ToUpper
            Case "DAY"
                lblTotHrs.Visible = True
                tReportDate = pDate
                tReportDateEnd = tReportDate
            Case "WEEK"
                lblTotHrs.Visible = True
                tReportDate = pDate
                ' Weekday with vbSunday gives 1 for Sunday through 7 for Saturday, so
                ' Session("FirstDayOfWeek") is compared on that same 1 to 7 scale.
                If Weekday(CDate(tReportDate), vbSunday) <> CInt(Session("FirstDayOfWeek")) Then
                    ' Offset from pDate back to the week's first day. Example: pDate on Wednesday
                    ' (4) with first day Monday (2) gives -2, so the start is the Monday two days
                    ' earlier.
                    FirstDayOfWeek = CShort(-1 * (Weekday(CDate(tReportDate), vbSunday) - CInt(Session("FirstDayOfWeek"))))
                    tReportDate = DateAdd(DateInterval.Day, FirstDayOfWeek, CDate(tReportDate))
                    ' A positive offset lands on a later date, so a week is subtracted. Example:
                    ' Sunday (1) with Monday (2) gives +1, then -7, so the start is the Monday six
                    ' days earlier.
                    If FirstDayOfWeek > 0 Then
                        tReportDate = DateAdd(DateInterval.Day, -7, CDate(tReportDate))
                    End If
                End If
                ' A week ends six days after its start, so both ends are inclusive.
                tReportDateEnd = DateAdd("d", 6, CDate(tReportDate))
            Case "BI-WEEKLY"
                lblTotHrs.Visible = True
                tReportDate = pDate
                ' Same alignment as WEEK, but against Session("FirstDayOfBiWeek"); the range then
                ' spans 14 days.
                If Weekday(CDate(tReportDate), vbSunday) <> CInt(Session("FirstDayOfBiWeek")) Then
                    FirstDayOfBiWeek = CShort(-1 * (Weekday(CDate(tReportDate), vbSunday) - CInt(Session("FirstDayOfBiWeek"))))
                    tReportDate = DateAdd(DateInterval.Day, FirstDayOfBiWeek, CDate(tReportDate))
                    If FirstDayOfBiWeek > 0 Then
                        tReportDate = DateAdd(DateInterval.Day, -7, CDate(tReportDate))
                    End If
                End If
                tReportDateEnd = DateAdd("d", 13, CDate(tReportDate))
            Case "MONTH"
                tReportDate = pDate
                tReportDateEnd = pDate
                ' numDay is the day of the month minus one. Example: March 17 gives 16, so the
                ' start is March 1. The end is April 1 minus one day, which is March 31.
                numDay = Val(CStr(DatePart(DateInterval.Day, CDate(tReportDate), vbSunday, FirstWeekOfYear.Jan1))) - 1
                tReportDate = DateAdd(DateInterval.Day, -1 * numDay, CDate(tReportDate))
                tReportDateEnd = DateAdd(DateInterval.Month, 1, CDate(tReportDate))
                tReportDateEnd = DateAdd(DateInterval.Day, -1, CDate(tReportDateEnd))
            Case "BI-MONTHLY"
                lblTotHrs.Visible = True
                tReportDate = pDate
                ' Aligns to the week's first day like WEEK, then ends 59 days later, giving a
                ' 60-day inclusive range.
                If Weekday(CDate(tReportDate), vbSunday) <> CInt(Session("FirstDayOfWeek")) Then
                    FirstDayOfWeek = CShort(-1 * (Weekday(CDate(tReportDate), vbSunday) - CInt(Session("FirstDayOfWeek"))))
                    tReportDate = DateAdd(DateInterval.Day, FirstDayOfWeek, CDate(tReportDate))
                    If FirstDayOfWeek > 0 Then
                        tReportDate = DateAdd(DateInterval.Day, -7, CDate(tReportDate))
                    End If
                End If
                tReportDateEnd = DateAdd("d", 59, CDate(tReportDate))
            Case "SEMI-MONTHLY"
                lblTotHrs.Visible = True
                tReportDate = pDate
                tReportDateEnd = pDate

                ' The halves are built as text in the current culture's order so that the CDate
                ' calls at the end parse them back correctly.
                Dim dsep As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.DateSeparator

                Dim tfmt1, tfmt2, tfmt3 As String
                tfmt1 = "d" & dsep & "MM" & dsep & "yyyy"
                tfmt2 = "dd" & dsep & "MM" & dsep & "yyyy"
                tfmt3 = "d" & dsep & "M" & dsep & "yyyy"

                ' Day-first short date patterns put the day number before the month; any other
                ' pattern uses month-first order.
                If System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = tfmt1 Or System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = tfmt2 Or System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern = tfmt3 Then
                    ' Days 1 to 15 form the first half; from the 16th the range runs to the
                    ' month's last day. Example: Feb 20, 2024 gives 16 to 29.
                    If pDate.Day < 16 Then
                        tReportDate = "1" & dsep & pDate.Month & dsep & Year(CDate(tReportDate))
                        tReportDateEnd = "15" & dsep & pDate.Month & dsep & Year(CDate(tReportDate))
                    Else
                        tReportDate = "16" & dsep & pDate.Month & dsep & Year(CDate(tReportDate))
                        tReportDateEnd = Date.DaysInMonth(pDate.Year, pDate.Month) & dsep & pDate.Month & dsep & Year(CDate(tReportDate))
                    End If
                Else
                    If pDate.Day < 16 Then
                        tReportDate = pDate.Month & dsep & "1" & dsep & Year(CDate(tReportDate))
                        tReportDateEnd = pDate.Month & dsep & "15" & dsep & Year(CDate(tReportDate))
                    Else
                        tReportDate = pDate.Month & dsep & "16" & dsep & Year(CDate(tReportDate))
                        tReportDateEnd = pDate.Month & dsep & Date.DaysInMonth(pDate.Year, pDate.Month) & dsep & Year(CDate(tReportDate))
                    End If
                End If

            Case "YEAR"
                tReportDate = pDate
                tReportDateEnd = pDate
                ' English month names are used here, so parsing depends on the culture accepting
                ' them.
                tReportDate = "Jan 01 " & Year(CDate(tReportDate))
                tReportDateEnd = "December 31 " & Year(CDate(tReportDate))
            Case "THIS FISCAL YEAR TO DATE"
                ' The fiscal periods all start from the fiscal-year start date stored in the
                ' session.
                currDate = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                tReportDate = currDate
                tReportDate = FormatDateTime((CDate(tReportDate)), DateFormat.ShortDate)
                tReportDateEnd = FormatDateTime(Now, DateFormat.ShortDate)
            Case "THIS FISCAL YEAR"
                currDate = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                tReportDate = currDate
                tReportDate = FormatDateTime((CDate(tReportDate)), DateFormat.ShortDate)
                tReportDateEnd = DateAdd(DateInterval.Month, 12, currDate)
                tReportDateEnd = DateAdd(DateInterval.Day, -1, CDate(tReportDateEnd))
            Case "THIS FISCAL QUARTER"
                currDate = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                tReportDate = currDate
                Dim months As Integer
                ' Whole months from the fiscal-year start to today pick the quarter. Example: 4
                ' months gives the second quarter, which starts 3 months in and ends the day
                ' before 6 months in.
                months = DateDiff(DateInterval.Month, currDate, Today)
                ' If months is negative or 12 or more, no branch matches. The start then stays at
                ' the fiscal-year start and the end keeps its 01/01/2099 default.
                If months < 3 Then
                    tReportDate = currDate
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, currDate))
                ElseIf months >= 3 AndAlso months < 6 Then
                    tReportDate = (DateAdd(DateInterval.Month, 3, currDate))
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, currDate))
                ElseIf months >= 6 AndAlso months < 9 Then
                    tReportDate = (DateAdd(DateInterval.Month, 6, currDate))
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, currDate))
                ElseIf months >= 9 AndAlso months < 12 Then
                    tReportDate = (DateAdd(DateInterval.Month, 9, currDate))
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 12, currDate))
                End If
            Case "LAST FISCAL YEAR"
                currDate = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                tReportDate = (DateAdd(DateInterval.Year, -1, currDate))
                tReportDate = FormatDateTime((CDate(tReportDate)), DateFormat.ShortDate)
                ' The end is 12 months after the shifted start, minus one day, so it is the day
                ' before the current fiscal-year start.
                tReportDateEnd = (DateAdd(DateInterval.Month, 12, CDate(tReportDate)))
                tReportDateEnd = DateAdd(DateInterval.Day, -1, CDate(tReportDateEnd))
            Case "LAST FISCAL QUARTER"
                currDate = CDate(HttpContext.Current.Session("gs_CoFYBeginDate"))
                tReportDate = currDate
                Dim months As Integer
                months = DateDiff(DateInterval.Month, currDate, Today)
                ' In the first quarter, the previous quarter is the three months before the
                ' fiscal-year start. Later quarters step back three months from the current one.
                If months < 3 Then
                    tReportDate = (DateAdd(DateInterval.Month, -3, currDate))
                    tReportDateEnd = (DateAdd(DateInterval.Day, -1, currDate))
                ElseIf months >= 3 AndAlso months < 6 Then
                    tReportDate = currDate
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 3, currDate))
                ElseIf months >= 6 AndAlso months < 9 Then
                    tReportDate = (DateAdd(DateInterval.Month, 3, currDate))
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 6, currDate))
                ElseIf months >= 9 AndAlso months < 12 Then
                    tReportDate = (DateAdd(DateInterval.Month, 6, currDate))
                    tReportDateEnd = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 9, currDate))
                End If
            Case "ALL"
                ' The SQL provider gets month-name literals; other providers get slash-separated
                ' dates.
                Select Case CStr(Session("gs_DataProvider")).ToUpper
                    Case "SQL"
                        tReportDate = "Jan 01 1900"
                        tReportDateEnd = "Jan 01 2099"
                    Case Else
                        tReportDate = "1/1/1900"
                        tReportDateEnd = "1/1/2099"
                End Select
            Case "CUSTOM"
                tReportDate = Me.txtDateFrom.Text
                tReportDateEnd = Me.txtDateTo.Text
        End Select
        ' Both ends are normalized through CDate here, so any text that does not parse, such as an
        ' empty custom field, throws at this point.
        tReportDate = CDate(tReportDate)
        tReportDateEnd = CDate(tReportDateEnd)
        tReportDate = CDate(tReportDate)
        tReportDateEnd = CDate(tReportDateEnd)
        If Not RptPrint Then
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' SQL takes quoted string literals. Other providers use # delimiters, the
                    ' date-literal syntax of Access/Jet SQL; both ends are formatted by
                    ' MakeUSDATE.
                    GetDateFilter = "TEDate BETWEEN '" & MakeUSDATE(tReportDate, False) & "' AND '" & MakeUSDATE(tReportDateEnd, False) & "'"
                Case Else
                    GetDateFilter = "TEDate BETWEEN #" & MakeUSDATE(tReportDate, False) & "# AND #" & MakeUSDATE(tReportDateEnd, False) & "#"
            End Select

        ElseIf RptPrint Then
            ' The print path returns the normalized dates through the ByRef arguments and no
            ' filter text.
            fromDate = tReportDate
            toDate = tReportDateEnd
            GetDateFilter = ""
        End If


    End Function

    ''' <summary>
    ''' Resets each row to the default text color first, so a row that matches no case is never left
    ''' with a color from an earlier pass.
    ''' </summary>
    Private Sub fp_ColorCoding()
        '**********************************************************************************
        'Purpose:       color coding of each grid item(text) according to its status
        '**********************************************************************************

        Dim idx As Short
        Dim nCount As Integer
        nCount = gridTE.Items.Count

        For idx = 0 To nCount - 1
            Dim itemStatus As String
            ' Cell 12 holds the status code checked first; other rows fall through to the
            ' TEBillStatus column, which is found by name through gp_GetCellIndex.
            itemStatus = gridTE.Items(idx).Cells(12).Text
            gridTE.Items(idx).ForeColor = gColor_DefaultGridRowTextColor

            Select Case itemStatus
                Case "N" 'Non-billable
                    ' A row with status N is still marked Billed when its bill status is P;
                    ' otherwise cell 1 gets the Non-Billable class.
                    If gridTE.Items(idx).Cells(gp_GetCellIndex(gridTE, "TEBillStatus")).Text = "P" Then
                        gridTE.Items(idx).Cells(1).CssClass = "Billed"
                    Else
                        gridTE.Items(idx).Cells(1).CssClass = "Non-Billable"
                    End If
                Case Else
                    itemStatus = gridTE.Items(idx).Cells(gp_GetCellIndex(gridTE, "TEBillStatus")).Text
                    Select Case itemStatus
                        ' An empty DataGrid cell renders as &nbsp;, so it is treated the same as
                        ' N.
                        Case "N", "&nbsp;" 'Non-Billable
                            gridTE.Items(idx).ForeColor = gColor_DefaultGridRowTextColor
                        Case "L" 'lock
                            ' Locked rows change the whole row's text color rather than cell 1's
                            ' class.
                            gridTE.Items(idx).ForeColor = gColor_LockedGridRowTextColor
                        Case Else 'Billable
                            ' Any other bill status, including P, marks cell 1 with the Billed
                            ' class.
                            gridTE.Items(idx).Cells(1).CssClass = "Billed"

                    End Select
            End Select
        Next

    End Sub


End Class
