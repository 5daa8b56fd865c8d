' Renders the calendar view of allocations. When the header row is created, date buckets are built
' for each interval column and written as header labels. Each data row gets a nested child grid
' filtered to its EID, standard-hours shading and running totals kept in ViewState, and the footer
' shows those totals. The view-by dropdown text, compared with session labels plus ", Hours" or ",
' Amounts", picks which columns are read and whether values are shown as currency. colCalViewGrid
' is filled while the header is created and then used by every data and footer row.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Exchange.WebServices.Data
Imports Jayrock.Json


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    ''' <summary>
    ''' Builds the header labels for the interval columns from the Period Including text and the
    ''' Interval dropdown. Column positions come from colCalViewGrid, which this method fills only
    ''' when it is empty, so later data and footer rows can reuse it.
    ''' </summary>
    Protected Sub gridCalview_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridCalview.RowCreated

        Dim ls_IntervalType As String
        Dim ls_DateFromString As DateTime
        Dim ls_DateToString As DateTime


        If e.Row.RowType = DataControlRowType.Header Then

            ' A VB array declared with bound fi_NumberofIntervals has that many slots plus one.
            ' Slot 0 stays unused because every loop here runs from 1.
            Dim arrHCells(fi_NumberofIntervals) As String

            fs_FromDateString = Me.txtPeriodIncluding.Text.Trim 'Period Including
            fp_GetDefaults()

            ' When the text is blank or is not a date, fp_GetDateFilter is skipped.
            ' ls_DateFromString then keeps its default DateTime value when it is passed on to
            ' fp_FillDateRangeArrays.
            If fs_FromDateString <> "" Then
                If IsDate(fs_FromDateString) Then
                    Me.fp_GetDateFilter(CDate(fs_FromDateString), ls_DateFromString, ls_DateToString, False)
                End If
            End If


            ls_IntervalType = ddInterval.SelectedItem.Text

            Dim lsa_BegBucketDate(fi_NumberofIntervals) As String 'This bucket date is for date column (start date).
            Dim lsa_EndBucketDate(fi_NumberofIntervals) As String 'This bucket date is for date column (end date).


            ' The two arrays are filled in place. The loop below reads their slots 1 to
            ' fi_NumberofIntervals as date text.
            Call fp_FillDateRangeArrays(lsa_BegBucketDate, lsa_EndBucketDate, ls_DateFromString, ls_IntervalType, False)

            For i As Integer = 1 To fi_NumberofIntervals
                ' Year, Month and Day convert the string slots to dates. The "</br>" puts the year
                ' on its own line. A bucket from month 3 day 4 to month 3 day 10 renders as the
                ' year, a break, then "3/4 - 3/10" when gs_DateSeparator is "/". The end year is
                ' never shown.
                arrHCells(i) = Year(lsa_BegBucketDate(i)) & _
                            "</br>" & _
                           Month(lsa_BegBucketDate(i)) & _
                           gs_DateSeparator & _
                           Day(lsa_BegBucketDate(i)) & _
                           " - "
                arrHCells(i) &= Month(lsa_EndBucketDate(i)) & _
                            gs_DateSeparator & _
                            Day(lsa_EndBucketDate(i))

            Next

            ' colCalViewGrid maps a column name to its cell index. Every lookup below, for example
            ' "WEEK3" or "StandardHours", depends on it.
            If colCalViewGrid Is Nothing OrElse colCalViewGrid.Count() <= 0 Then
                ' Fill dictionary with columns from the bound grid
                colCalViewGrid = gf_fillColumnIndexFromGrid(gridCalview)
            End If


            Dim li_ColIndex As Integer = 6 'Start First column after Resource link

            For i As Integer = 1 To fi_NumberofIntervals
                ' Cells are found by their "WEEKn" key, so the label follows the column wherever
                ' it sits in the grid.
                e.Row.Cells(colCalViewGrid("WEEK" + CStr(i))).Text = arrHCells(i)
                li_ColIndex += 1
            Next

        End If

    End Sub
    ''' <summary>
    ''' For each data row, this binds the child grid, normalises standard hours, shades the interval
    ''' cells and adds the row's values into ViewState totals. It then formats the cells as currency
    ''' in the amounts views. The footer row writes the totals. Lookups rely on colCalViewGrid
    ''' having been filled when the header was created.
    ''' </summary>
    Private Sub gridCalview_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridCalview.RowDataBound
        Dim li_weekno As Integer
        Dim li_Index As Integer

        If e.Row.RowType = DataControlRowType.DataRow Then

            ' This map is built from the child grid before that grid is bound.
            ' gridChildCalview_RowDataBound rebuilds it for each child data row.
            colCalViewGridChild = gf_fillColumnIndexFromGrid(CType(e.Row.FindControl("gridChildCalview"), GridView))

        End If
        'create nested grid view.
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim lo_DataView As DataView

            Dim lo_ChildGridView As GridView = TryCast(e.Row.FindControl("gridChildCalview"), System.Web.UI.WebControls.GridView)
            ' DefaultView is one view shared by every parent row, so its RowFilter is overwritten
            ' on each row. Each child grid must be bound right after its filter is set, before the
            ' next row changes it.
            lo_DataView = Me.fds_Allocation.Tables("Table2").DefaultView

            Dim rowFilterStr As Object

            ' Both branches build the same filter: Table2 rows whose EID matches the trimmed text
            ' of cell 1.
            If Me.ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") Then
                rowFilterStr = gf_GetDataViewRowFilterString(Me.fds_Allocation.Tables("Table2"), e.Row.Cells(1).Text.Trim(), False, "EID")

            Else
                rowFilterStr = gf_GetDataViewRowFilterString(Me.fds_Allocation.Tables("Table2"), e.Row.Cells(1).Text.Trim(), False, "EID")

            End If

            lo_DataView.RowFilter = rowFilterStr
            lo_ChildGridView.DataSource = lo_DataView
            lo_ChildGridView.DataBind()

            ' Standard-hours normalising and shading are skipped when the dropdown's value equals
            ' the project label.
            If Me.ddViewByCalView.Text = Session("gs_Project_CusLabels_0") Then
            Else
                ' A blank (&nbsp;) cell 3, or blank, zero or negative standard hours, becomes 40.
                ' The &nbsp; and empty checks come before CDbl, so CDbl only sees non-blank text.
                If e.Row.Cells(3).Text = "&nbsp;" Then
                    e.Row.Cells(colCalViewGrid("StandardHours")).Text = 40
                ElseIf e.Row.Cells(colCalViewGrid("StandardHours")).Text = "&nbsp;" Then
                    e.Row.Cells(colCalViewGrid("StandardHours")).Text = 40
                ElseIf e.Row.Cells(colCalViewGrid("StandardHours")).Text Is String.Empty Then
                    e.Row.Cells(colCalViewGrid("StandardHours")).Text = 40
                ElseIf CDbl(e.Row.Cells(colCalViewGrid("StandardHours")).Text) <= 0 Then
                    e.Row.Cells(colCalViewGrid("StandardHours")).Text = 40
                End If

                ' Monthly buckets scale the weekly standard by 4.3333 weeks, so 40 becomes
                ' 173.332.
                If ddInterval.SelectedValue = "Month" Then
                    If e.Row.Cells(colCalViewGrid("StandardHours")).Text <> "&nbsp;" Then
                        e.Row.Cells(colCalViewGrid("StandardHours")).Text = 4.3333 * CDbl(e.Row.Cells(colCalViewGrid("StandardHours")).Text.Trim())
                    End If
                End If

                Dim ldbl_80percent As Integer
                ' The amber threshold is 85% of standard hours, rounded by CInt. A weekly 40 gives
                ' 34, and a monthly 173.332 gives 147, from 147.3322.
                ldbl_80percent = CInt(CDbl(e.Row.Cells(colCalViewGrid("StandardHours")).Text.Trim()) * 0.85)


                ' Shading runs only when the grid has more than 10 columns, on every interval
                ' column from WEEK1 to WEEK fi_NumberofIntervals.
                If colCalViewGrid.Count() > 10 Then
                    For li_weekno = 1 To fi_NumberofIntervals

                        ' A cell is shaded red when the interval value exceeds standard hours, and
                        ' amber when it exceeds only the threshold. With a standard of 40, a value
                        ' of 42 is red, 38 is amber, and 34 or less keeps the default background.
                        If CDbl(e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_weekno))).Text.Trim()) > CDbl(e.Row.Cells(colCalViewGrid("StandardHours")).Text.Trim()) Then
                            'Add red shade to the cells
                            e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_weekno))).BackColor = System.Drawing.Color.FromArgb(255, 190, 175)
                        ElseIf CDbl(e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_weekno))).Text.Trim()) > ldbl_80percent Then
                            e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_weekno))).BackColor = System.Drawing.Color.FromArgb(255, 222, 158)
                        End If
                    Next
                End If

            End If

        End If


        If e.Row.RowType = DataControlRowType.DataRow Then


            If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                ' The raw cell value is added to ViewState before the cell text is replaced with
                ' currency, so the total sums numbers rather than formatted text. A selection
                ' ending in ", Hours" reads the hours columns; any other selection reads the
                ' amount columns.
                Me.ViewState("Actualhours") += CDbl(e.Row.Cells(colCalViewGrid("Actual Hours")).Text.Trim)
            Else
                Me.ViewState("Actualhours") += CDbl(e.Row.Cells(colCalViewGrid("Actual Amount")).Text.Trim)
                e.Row.Cells(colCalViewGrid("Actual Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("Actual Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If

            If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                Me.ViewState("Scheduledhours") += CDbl(e.Row.Cells(colCalViewGrid("Scheduled Hours")).Text.Trim)
            Else
                Me.ViewState("Scheduledhours") += CDbl(e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text.Trim)
                e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            For li_Index = 1 To fi_NumberofIntervals

                ' Per-interval totals are kept under the keys "Week1" to "WeekN". Each is added
                ' before the currency formatting just below, for the same reason.
                Me.ViewState("Week" + CStr(li_Index)) += CDbl(e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text.Trim)

                If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then

                    e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))

                End If

            Next

            ' When the actual value is greater than the scheduled value, the actual cell text
            ' turns red.
            If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                If CDbl(e.Row.Cells(colCalViewGrid("Actual Hours")).Text.Trim()) > CDbl(e.Row.Cells(colCalViewGrid("Scheduled Hours")).Text.Trim()) Then
                    e.Row.Cells(colCalViewGrid("Actual Hours")).ForeColor = System.Drawing.Color.Red
                End If
            Else
                If CDbl(e.Row.Cells(colCalViewGrid("Actual Amount")).Text.Trim()) > CDbl(e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text.Trim()) Then
                    e.Row.Cells(colCalViewGrid("Actual Amount")).ForeColor = System.Drawing.Color.Red
                End If
            End If

        End If

        ' Writes the ViewState totals. The actual total gets two decimals with digit grouping and,
        ' in the amounts views, is then passed through FormatCurrency with the session's decimal
        ' places. Scheduled and interval totals are written as stored and become currency only in
        ' the amounts views.
        If e.Row.RowType = DataControlRowType.Footer Then
            If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                e.Row.Cells(colCalViewGrid("Actual Hours")).Text = FormatNumber(Me.ViewState("Actualhours"), 2, True)
            Else
                e.Row.Cells(colCalViewGrid("Actual Amount")).Text = FormatNumber(Me.ViewState("Actualhours"), 2, True)
                e.Row.Cells(colCalViewGrid("Actual Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("Actual Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))

            End If
            If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                e.Row.Cells(colCalViewGrid("Scheduled Hours")).Text = Me.ViewState("Scheduledhours")
            Else
                e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text = Me.ViewState("Scheduledhours")
                e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("Scheduled Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If

            For li_Index = 1 To fi_NumberofIntervals
                e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text = Me.ViewState("Week" + CStr(li_Index))
                If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                    e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text = FormatCurrency(e.Row.Cells(colCalViewGrid("WEEK" + CStr(li_Index))).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' This handler has no Handles clause. On the header row it renames columns 4 and 5 to the
    ''' names that the data-row lookups below use as keys. View text that matches none of the four
    ''' labels leaves the headers unchanged.
    ''' </summary>
    Protected Sub gridChildCalview_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim li_Index As Integer
        If e.Row.RowType = DataControlRowType.Header Then
            Dim ls_viewbyType As String = ddViewByCalView.SelectedItem.Text
            If ls_viewbyType = Session("gs_Project_CusLabels_0") & ", Hours" Then
                CType(sender, GridView).Columns(4).HeaderText = "Actual Hours"
                CType(sender, GridView).Columns(5).HeaderText = "Scheduled Hours"
            ElseIf ls_viewbyType = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                CType(sender, GridView).Columns(4).HeaderText = "Actual Amount"
                CType(sender, GridView).Columns(5).HeaderText = "Scheduled Amount"

            ElseIf ls_viewbyType = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                CType(sender, GridView).Columns(4).HeaderText = "Actual Hours"
                CType(sender, GridView).Columns(5).HeaderText = "Scheduled Hours"
            ElseIf ls_viewbyType = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                CType(sender, GridView).Columns(4).HeaderText = "Actual Amount"
                CType(sender, GridView).Columns(5).HeaderText = "Scheduled Amount"
            End If


        End If
        If e.Row.RowType = DataControlRowType.DataRow Then

            ' Rebuilt on every data row from the sending grid, so it reflects the header names set
            ' above.
            colCalViewGridChild = gf_fillColumnIndexFromGrid(CType(sender, GridView))

        End If
        'create nested grid view.
        If e.Row.RowType = DataControlRowType.DataRow Then
            If colCalViewGridChild IsNot Nothing AndAlso colCalViewGridChild.Count > 0 Then
                If Me.ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                    If Convert.ToDouble(e.Row.Cells(colCalViewGridChild("Actual Hours")).Text.Trim) > Convert.ToDouble(e.Row.Cells(colCalViewGridChild("Scheduled Hours")).Text.Trim) Then
                        e.Row.Cells(colCalViewGridChild("Actual Hours")).ForeColor = Drawing.Color.Red
                    End If
                Else
                    If Convert.ToDouble(e.Row.Cells(colCalViewGridChild("Actual Amount")).Text.Trim) > Convert.ToDouble(e.Row.Cells(colCalViewGridChild("Scheduled Amount")).Text.Trim) Then
                        e.Row.Cells(colCalViewGridChild("Actual Amount")).ForeColor = Drawing.Color.Red
                    End If
                    e.Row.Cells(colCalViewGridChild("Actual Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGridChild("Actual Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                    e.Row.Cells(colCalViewGridChild("Scheduled Amount")).Text = FormatCurrency(e.Row.Cells(colCalViewGridChild("Scheduled Amount")).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))

                End If
            End If

            ' Interval cells become currency only in the amounts views. The hours views leave them
            ' as bound.
            For li_Index = 1 To fi_NumberofIntervals
                If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Or ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then

                    e.Row.Cells(colCalViewGridChild("WEEK" + CStr(li_Index))).Text = FormatCurrency(e.Row.Cells(colCalViewGridChild("WEEK" + CStr(li_Index))).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))

                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Refresh and an interval change both rebuild the view through fp_fillCalView. The rebuild
    ''' lets gridCalview_RowCreated build its header buckets from the current dropdown values.
    ''' </summary>
    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click

        fp_fillCalView()

    End Sub
    ''' <summary>
    ''' Both paging links hand all their work to page-level methods and change no state here.
    ''' </summary>
    Private Sub lnkNext7Weeks_Click(sender As Object, e As EventArgs) Handles lnkNext7Weeks.Click
        fp_NextSevenWeeks()
    End Sub
    Private Sub lnkPrevious7Weeks_Click(sender As Object, e As EventArgs) Handles lnkPrevious7Weeks.Click
        fp_PreviousSevenWeeks()

    End Sub

    Private Sub ddInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddInterval.SelectedIndexChanged
        fp_fillCalView()
    End Sub

End Class
End Namespace
