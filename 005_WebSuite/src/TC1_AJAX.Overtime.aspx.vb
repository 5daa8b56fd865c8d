' Decides whether a time entry being added should be flagged as overtime or as compensatory time
' by comparing the hours already stored for the employee with daily and weekly limits from the
' Employee table. fp_CompOTCheck runs its scalar queries through gf_ExecuteQueryScalar on the
' session connection and leaves its verdict in the page fields fi_isOT and fi_isComp. The overtime
' tests run only when AutoOTCheck is true. The compensatory test runs whenever weekly
' StandardHours is above zero.
Imports System.Web.Services
Imports System.Web.Script.Services

Imports System
Imports System.Web
Imports System.Data.OleDb
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover

Imports BQTimeLock2017Netx64

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Overtime verdict; set to -1 (True as Int16) and never cleared by fp_CompOTCheck, so an
    ''' earlier -1 survives unless it is reset before the call.
    ''' </summary>
    Private fi_isOT As Int16
    ''' <summary>
    ''' Compensatory verdict, set to -1 the same way and likewise never cleared there.
    ''' </summary>
    Private fi_isComp As Int16

    ''' <summary>
    ''' pHours is added to the hours already stored. Entries whose pActivityID matches any of the
    ''' four session gs_DefaultGEN* values never set either flag.
    ''' </summary>
    Private Sub fp_CompOTCheck(ByVal pTEDate As Date, ByVal pEmployeeID As String, ByVal pHours As Decimal, ByVal pActivityID As String)
        Dim ls_SQL As String = String.Empty
        Dim ls_Results As String = "0"
        Dim ls_Sum As String = String.Empty
        Dim ldt_D1 As Date
        Dim ldt_D2 As Date
        Dim li_Adjust As Int16
        Dim lf_StandardHours As Single
        Dim lf_StandardDayHours As Single
        Dim lf_CurrentHours As Single
        Dim lf_PreviousHours As Single
        ' Doubling single quotes lets the ID sit inside the quoted SQL literals below without
        ' ending them.
        Dim ls_EmployeeID As String = Replace(pEmployeeID, "'", "''")

        ls_SQL = "SELECT AutoOTCheck FROM Employee WHERE EmployeeID = '" & ls_EmployeeID & "';"
        ls_Results = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
        ' A missing AutoOTCheck counts as false, and CBool below would fail on an empty string.
        If String.IsNullOrEmpty(ls_Results) Then ls_Results = "0"

        ls_SQL = "SELECT StandardHours FROM Employee WHERE EmployeeID = '" & ls_EmployeeID & "';"
        ls_Sum = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
        If ls_Sum = "" Then ls_Sum = "0"
        ' CSng keeps the fractional part, so 37.5 stays 37.5 and 7.5 stays 7.5.
        lf_StandardHours = CSng(ls_Sum)

        If CBool(ls_Results) = True Then
            ls_SQL = "SELECT StandardDayHours FROM Employee WHERE EmployeeID = '" & ls_EmployeeID & "';"
            ls_Sum = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
            If ls_Sum = "" Then ls_Sum = "0"
            lf_StandardDayHours = CSng(ls_Sum)


            ' A daily limit of zero or less skips the daily test.
            If lf_StandardDayHours > 0 Then
                ldt_D1 = pTEDate
                ' SQL providers get quoted date literals, and any other provider gets #-delimited
                ' ones.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate = '" & ldt_D1 & "';"
                Else
                    ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate = #" & ldt_D1 & "#;"
                End If
                ls_Sum = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
                ' An empty sum, as when no hours are stored for that date, is taken as zero.
                If String.IsNullOrEmpty(ls_Sum) Then
                    lf_PreviousHours = "0"
                Else
                    lf_PreviousHours = Convert.ToSingle(ls_Sum)
                End If
                lf_CurrentHours = lf_PreviousHours
                lf_CurrentHours = lf_CurrentHours + Convert.ToSingle(pHours)

                ' Flags only when the new total and the hours stored before this entry both exceed
                ' the limit. With a limit of 8, stored 9 plus new 2 gives 11 and 9, so it flags.
                ' Stored 7 plus new 3 gives 10 and 7, so it does not.
                If lf_CurrentHours > lf_StandardDayHours _
                And (pActivityID <> Session("gs_DefaultGENVAC") _
                                     And pActivityID <> Session("gs_DefaultGENSICK") _
                                     And pActivityID <> Session("gs_DefaultGENHOL") _
                                     And pActivityID <> Session("gs_DefaultGENCOMP")) _
                AndAlso (lf_CurrentHours - Convert.ToSingle(pHours)) > lf_StandardDayHours Then
                    fi_isOT = -1
                End If
            End If

            If lf_StandardHours > 0 Then
                ldt_D1 = pTEDate

                ' Moves the date back to its week start; Weekday counts Sunday as 1. With
                ' FirstDayOfWeek 2, a Wednesday (4) adjusts by -2 to Monday. A Sunday (1) adjusts
                ' by +1, which the next line pulls back 7 days to the previous Monday.
                If Weekday(ldt_D1) <> CInt(Session("FirstDayOfWeek")) Then
                    li_Adjust = -1 * (Weekday(ldt_D1) - CInt(Session("FirstDayOfWeek")))
                    ldt_D1 = DateAdd(DateInterval.Day, li_Adjust, ldt_D1)
                    If li_Adjust > 0 Then ldt_D1 = DateAdd(DateInterval.Day, -7, ldt_D1)
                End If
                ' The window is seven days inclusive, matched with BETWEEN.
                ldt_D2 = DateAdd("d", 6, ldt_D1)
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ldt_D1 = FormatDateTime(ldt_D1, DateFormat.GeneralDate)
                    ldt_D2 = FormatDateTime(ldt_D2, DateFormat.GeneralDate)
                    ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate BETWEEN '" & ldt_D1 & "' AND '" & ldt_D2 & "';"
                Else
                    ldt_D1 = FormatDateTime(ldt_D1, DateFormat.ShortDate)
                    ldt_D2 = FormatDateTime(ldt_D2, DateFormat.ShortDate)
                    ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate BETWEEN #" & ldt_D1 & "# AND #" & ldt_D2 & "#;"
                End If
                ls_Sum = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
                If String.IsNullOrEmpty(ls_Sum) Then
                    lf_PreviousHours = "0"
                Else
                    lf_PreviousHours = Convert.ToSingle(ls_Sum)
                End If
                lf_CurrentHours = lf_PreviousHours
                lf_CurrentHours = lf_CurrentHours + Convert.ToSingle(pHours)

                ' Same two-sided test as the daily one, against the weekly limit.
                If lf_CurrentHours > lf_StandardHours _
                And (pActivityID <> Session("gs_DefaultGENVAC") _
                                     And pActivityID <> Session("gs_DefaultGENSICK") _
                                     And pActivityID <> Session("gs_DefaultGENHOL") _
                                     And pActivityID <> Session("gs_DefaultGENCOMP")) _
                AndAlso (lf_CurrentHours - Convert.ToSingle(pHours)) > lf_StandardHours Then
                    If CBool(ls_Results) = True Then
                        fi_isOT = True
                    Else
                        fi_isOT = False
                    End If
                End If
            End If
        End If

        ' The compensatory test below runs whatever AutoOTCheck holds, rebuilding the same week
        ' window and sum.
        ldt_D1 = pTEDate

        If lf_StandardHours > 0 Then

            If Weekday(ldt_D1) <> CInt(Session("FirstDayOfWeek")) Then
                li_Adjust = -1 * (Weekday(ldt_D1) - CInt(Session("FirstDayOfWeek")))
                ldt_D1 = DateAdd(DateInterval.Day, li_Adjust, ldt_D1)
                If li_Adjust > 0 Then ldt_D1 = DateAdd(DateInterval.Day, -7, ldt_D1)
            End If
            ldt_D2 = DateAdd("d", 6, ldt_D1)

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ldt_D1 = FormatDateTime(ldt_D1, DateFormat.GeneralDate)
                ldt_D2 = FormatDateTime(ldt_D2, DateFormat.GeneralDate)
                ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate BETWEEN '" & ldt_D1 & "' AND '" & ldt_D2 & "';"
            Else
                ldt_D1 = FormatDateTime(ldt_D1, DateFormat.ShortDate)
                ldt_D2 = FormatDateTime(ldt_D2, DateFormat.ShortDate)
                ls_SQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry WHERE EmployeeID = '" & ls_EmployeeID & "' AND TimeEntry.TEDate BETWEEN #" & ldt_D1 & "# AND #" & ldt_D2 & "#;"
            End If
            ls_Sum = gf_ExecuteQueryScalar(ls_SQL, Session("cnGlobal"))
            If String.IsNullOrEmpty(ls_Sum) Then
                lf_PreviousHours = "0"
            Else
                lf_PreviousHours = Convert.ToSingle(ls_Sum)
            End If
            lf_CurrentHours = lf_PreviousHours
            lf_CurrentHours = lf_CurrentHours + Convert.ToSingle(pHours)

            ' Uses >= so that reaching the limit exactly counts. With a weekly limit of 40, stored
            ' 40 plus new 4 gives 44 and 40, which sets fi_isComp. The weekly overtime test would
            ' not flag this case, because 40 is not over 40.
            If lf_CurrentHours >= lf_StandardHours And (pActivityID <> Session("gs_DefaultGENVAC") And pActivityID <> Session("gs_DefaultGENSICK") And pActivityID <> Session("gs_DefaultGENHOL") And pActivityID <> Session("gs_DefaultGENCOMP")) AndAlso (lf_CurrentHours - Convert.ToSingle(pHours)) >= lf_StandardHours Then fi_isComp = True
        End If
    End Sub

End Class
