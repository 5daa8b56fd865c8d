' Calculates figures for a credit-by-payer page: it totals the retainer amount applied to a
' project and fills the from and to date boxes from the chosen reporting period. The retainer
' total sums the PRA column of TransactionTable for one project through the connection kept in
' Session under "CnGlobal". The date routine reads the period dropdown, works out a start and end
' date, and writes both back as formatted strings. Both rely on Session values that must already
' be set, such as the connection, "gd_FromDate" and "gs_CoFYBeginDate".
Imports BusinessSuite
Imports System.Data.OleDb
Imports System.Web.UI
Partial Public Class br
    Inherits BasePage

    Function gf_GetProjectRetainerApplied(ByVal pProjectID As String) As Decimal
        'get retainer applied
        Dim sSQLString As String
        Dim sTotalRetApplied As String

        sSQLString = "SELECT Sum(TransactionTable.PRA) "
        sSQLString = sSQLString & "AS RetAmtApplied From TransactionTable "
        sSQLString = sSQLString & "WHERE "
        ' Single quotes in the project ID are doubled so the ID stays inside the SQL string
        ' literal.
        sSQLString = sSQLString & " (((TransactionTable.ProjectID)= '" & Replace(pProjectID, "'", "''") & "'));"
        sTotalRetApplied = gf_ExecuteQueryScalar(sSQLString, CType(Session.Item("CnGlobal"), OleDbConnection))
        ' An empty scalar result is turned into "0", because CDec cannot convert an empty string.
        If sTotalRetApplied = "" Then
            sTotalRetApplied = "0"
        End If

        Return CDec(sTotalRetApplied)
    End Function

    Private Sub fp_FillDateTextBox()
        'dim dates based on the cmbperiod
        'define the from date as gd_FromDate
        Try

            Dim dToDate As New Date
            Dim dFromDate As New Date
            Select Case cmbPeriod.SelectedValue.ToString.ToUpper
                Case "ALL"
                    ' "ALL" fills the boxes directly from the Session start date and a fixed
                    ' far-future end date, so it skips the shared formatting step further down.
                    txtDateFrom.Text = Session.Item("gd_FromDate")
                    txtDateTo.Text = gf_ConvertDateToString("1", "1", "2099")
                Case "AS OF"
                    dFromDate = Session.Item("gd_FromDate")
                    If txtDateTo.Text = "" Then
                        ' "AS OF" runs from the Session start date up to the typed end date, or up
                        ' to today if that box is blank.
                        dToDate = Now.ToShortDateString
                    Else
                        dToDate = txtDateTo.Text
                    End If

                Case "THIS MONTH"
                    Dim iDay As Integer  'find last day of month
                    dFromDate = Now.ToString
                    dToDate = Now.ToString
                    ' Moves back to the first of the month, then forward one month and back one
                    ' day to reach the month's last day. On 15 March, iDay is 14, giving 1 March
                    ' to 31 March.
                    iDay = Val(DatePart(DateInterval.Day, dFromDate)) - 1

                    dFromDate = DateAdd(DateInterval.Day, -1 * iDay, dFromDate)  'now set from date to 1st of month
                    dToDate = DateAdd(DateInterval.Month, 1, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                Case "LAST MONTH"
                    Dim iDay As Integer  'find last day of month
                    dFromDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    dToDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    iDay = Val(DatePart(DateInterval.Day, dFromDate)) - 1
                    dFromDate = DateAdd(DateInterval.Day, -1 * iDay, dFromDate)  'now set from date to 1st of month
                    dToDate = DateAdd(DateInterval.Month, 1, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                Case "AS OF LAST MONTH"
                    Dim iDay As Integer  'find last day of month
                    dFromDate = Session.Item("gd_FromDate")
                    ' The end date is the last day of the previous month, while the start date
                    ' stays at the Session start date.
                    dToDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    iDay = Val(DatePart(DateInterval.Day, dToDate)) - 1
                    dToDate = DateAdd(DateInterval.Day, -1 * iDay, dToDate)  'now set from date to 1st of month
                    dToDate = DateAdd(DateInterval.Month, 1, dToDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                Case "THIS YEAR TO DATE"
                    ' Subtracting DayOfYear minus one lands on 1 January. For example, 15 March in
                    ' a non-leap year is day 74, and moving back 73 days gives 1 January.
                    dFromDate = DateAdd(DateInterval.Day, -(Today.DayOfYear) + 1, Today)
                    dToDate = Now.ToShortDateString
                Case "THIS YEAR"
                    dFromDate = DateAdd(DateInterval.Day, -(Today.DayOfYear) + 1, Today)
                    dToDate = DateAdd(DateInterval.Month, 12, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                Case "THIS FISCAL YEAR TO DATE"
                    dFromDate = Session.Item("gs_CoFYBeginDate")
                    dToDate = Now.ToShortDateString
                Case "THIS FISCAL YEAR"
                    dFromDate = Session.Item("gs_CoFYBeginDate")
                    ' The fiscal year ends one day before the same date twelve months after the
                    ' Session fiscal start date.
                    dToDate = DateAdd(DateInterval.Month, 12, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                Case "LAST 2 MONTHS"
                    Dim iDay As Integer  'find last day of month
                    dFromDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    dToDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    iDay = Val(DatePart(DateInterval.Day, dFromDate)) - 1
                    dFromDate = DateAdd(DateInterval.Day, -1 * iDay, dFromDate)  'now set from date to 1st of month
                    dToDate = DateAdd(DateInterval.Month, 1, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                    ' This builds last month's range and then pulls the start back one more month.
                    ' On 15 March the range is 1 January to the end of February.
                    dFromDate = DateAdd(DateInterval.Month, -1, dFromDate).ToString
                Case "LAST 3 MONTHS"
                    Dim iDay As Integer  'find last day of month
                    dFromDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    dToDate = DateAdd(DateInterval.Month, -1, Now).ToString
                    iDay = Val(DatePart(DateInterval.Day, dFromDate)) - 1
                    dFromDate = DateAdd(DateInterval.Day, -1 * iDay, dFromDate)  'now set from date to 1st of month
                    dToDate = DateAdd(DateInterval.Month, 1, dFromDate)
                    dToDate = DateAdd(DateInterval.Day, -1, dToDate)
                    ' Same as above, but the start moves back two months. On 15 March the range is
                    ' 1 December to the end of February.
                    dFromDate = DateAdd(DateInterval.Month, -2, dFromDate).ToString
                Case "CUSTOM"
                    ' Custom dates are parsed exactly as typed. Text that cannot be read as a date
                    ' throws, and the Catch below logs it while the boxes keep their current text.
                    dFromDate = txtDateFrom.Text
                    dToDate = txtDateTo.Text
            End Select

            ' Every period except "ALL" writes its computed dates back to the boxes here.
            If cmbPeriod.SelectedValue.ToString.ToUpper <> "ALL" Then
                txtDateFrom.Text = gf_ConvertDateToString(dFromDate.Day, dFromDate.Month, dFromDate.Year)
                txtDateTo.Text = gf_ConvertDateToString(dToDate.Day, dToDate.Month, dToDate.Year)
            End If
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, True, "")
        End Try
    End Sub
End Class
