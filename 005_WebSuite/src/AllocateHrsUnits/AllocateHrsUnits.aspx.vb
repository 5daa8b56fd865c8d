' Drives an allocation page that shows a grid of allocation rows, an edit form for the selected
' row and a calendar view. The calendar view gets consecutive weekly or monthly date windows and a
' fill routine chosen from the view-by dropdown. Detail tables are balanced against parent totals
' by adding "Other Tasks" rows. Each data row of the allocation grid gets hidden Gantt start, end
' and duration values when it is bound. Selecting a row copies its cell text into the form fields
' and into view state, switches the page to edit mode and refreshes the notification tooltip.
' ViewState keys such as AllocationViewMode and the permission flags are shared with the security
' routine that locks fields or swaps click handlers.
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

#Region "Private Methods"

    ''' <summary>
    ''' Fills 1-based start and end arrays for fi_NumberofIntervals consecutive periods from
    ''' pSelectedDate, leaving index 0 unused, so both arrays need at least fi_NumberofIntervals + 1
    ''' slots. Each value is a Date either passed through MakeUSDATE or converted implicitly to
    ''' String.
    ''' </summary>
    Private Sub fp_FillDateRangeArrays(ByRef pStartDate() As String, ByRef pEndDate() As String, _
                                       ByVal pSelectedDate As Date, ByVal pMode As String, Optional ByVal pMakeUSDATE As Boolean = True)

        Dim i As Integer

        ' An empty mode means weekly, and any value other than "Month" also takes the weekly
        ' branch below.
        If pMode = "" Then pMode = "Week"
        If pMode = "Month" Then
            ' Moves back Day - 1 days to the 1st of the month, e.g. the 17th moves back 16 days,
            ' so every monthly period starts on a 1st.
            If pSelectedDate.Day <> 1 Then pSelectedDate = DateAdd(DateInterval.Day, -(pSelectedDate.Day - 1), pSelectedDate)
            ' fs_FromDateString is only set in Month mode; in weekly mode it keeps its previous
            ' value.
            fs_FromDateString = pSelectedDate
            If pMakeUSDATE Then fs_FromDateString = MakeUSDATE(CDate(fs_FromDateString), False)
        End If

        For i = 1 To fi_NumberofIntervals
            Select Case pMode
                Case "Month"
                    If pMakeUSDATE Then
                        pStartDate(i) = MakeUSDATE(DateAdd(DateInterval.Month, (i - 1), pSelectedDate), False)
                        ' The end is the day before the next period's start, so DateAdd handles
                        ' months of 28 to 31 days, e.g. i = 1 runs from the 1st to the last day of
                        ' the same month.
                        pEndDate(i) = MakeUSDATE(DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, i, pSelectedDate)), False)
                    Else
                        ' Without MakeUSDATE the Date is stored in a String array by implicit
                        ' conversion, so its text follows the current culture.
                        pStartDate(i) = DateAdd(DateInterval.Month, (i - 1), pSelectedDate)
                        pEndDate(i) = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, i, pSelectedDate))
                    End If
                Case Else
                    If pMakeUSDATE Then
                        ' Week i covers days 7(i-1) through 7i-1 after the selected date,
                        ' inclusive. For example, i = 3 gives days 14 to 20, so weeks neither
                        ' overlap nor leave gaps.
                        pStartDate(i) = MakeUSDATE(DateAdd(DateInterval.Day, 7 * (i - 1), pSelectedDate), False)
                        pEndDate(i) = MakeUSDATE(DateAdd(DateInterval.Day, (7 * i) - 1, pSelectedDate), False)
                    Else
                        pStartDate(i) = DateAdd(DateInterval.Day, 7 * (i - 1), pSelectedDate)
                        pEndDate(i) = DateAdd(DateInterval.Day, (7 * i) - 1, pSelectedDate)
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Loads the user settings and rebuilds the column map, then dispatches on the dropdown text.
    ''' The employee label is tested first, so text containing both labels fills by employee, and
    ''' text containing neither fills nothing.
    ''' </summary>
    Private Sub fp_fillCalView()

        ' First Get column Indexes from the grid
        fp_GetCalViewUserSettings()
        ' The column map is rebuilt from the grid's current columns on every fill, before either
        ' fill routine runs.
        colCalViewGrid = gf_fillColumnIndexFromGrid(gridCalview)

        If ddViewByCalView.SelectedItem.Text.Contains(Session("gs_Employee_CusLabels_0")) Then
            fp_fillCalViewByEmployee()
        ElseIf ddViewByCalView.SelectedItem.Text.Contains(Session("gs_Project_CusLabels_0")) Then
            fp_fillCalViewByProject()
        End If

    End Sub

    'Compare two tables and adds missing rows with the difference of aggregate hours from the parent table
    'and aggregate of child table hours on actual hours
    Private Sub fp_AddMissingRows(ByRef pMaintable As DataTable, ByVal pSubTable As DataTable, ByVal pViewBy As String)

        ' For each parent row, sums Actual Hours of the sub rows whose EID equals the parent ID.
        ' If the sum differs from the parent total, an Employee group row has its total replaced
        ' with the sum. Otherwise a balancing row holding the difference is appended. Example:
        ' parent 40 and children 25 + 10 = 35 give an "Other Tasks" row of 5; children totalling
        ' 45 give -5.
        Dim lRowIndex As Integer
        Dim lID, lActualHours As String
        Dim lSubTempTable As DataRow()
        Dim lhours As New Decimal
        Dim lindex As Integer
        Dim lIsEmpGroup As Boolean
        Dim lRowItem As DataRow

        ' A Nothing or empty main table leaves both tables unchanged.
        If Not (pMaintable Is Nothing) AndAlso pMaintable.Rows.Count > 0 Then

            For lRowIndex = 0 To pMaintable.Rows.Count - 1

                If pViewBy = "Project" Then
                    ' Appending "" turns a DBNull ID into an empty string, so lID is never
                    ' Nothing.
                    lID = pMaintable.Rows(lRowIndex)("ID") & ""
                Else
                    lID = pMaintable.Rows(lRowIndex)("ID") & ""
                End If

                lActualHours = pMaintable.Rows(lRowIndex)("Actual Hours") & ""
                ' Blank or null parent hours count as zero, so the later CDec comparison does not
                ' throw.
                If lActualHours = "" Then
                    lActualHours = "0"
                End If

                ' If the sub table is Nothing or empty, the loop exits at the first parent row and
                ' no rows are added.
                If Not (pSubTable Is Nothing) AndAlso pSubTable.Rows.Count > 0 Then

                    If pViewBy = "Project" Then
                        ' Doubling single quotes keeps an ID containing an apostrophe a valid
                        ' string literal in the DataTable.Select filter.
                        lSubTempTable = pSubTable.Select("EID = '" & lID.Replace("'", "''") & "'")
                    Else
                        lSubTempTable = pSubTable.Select("EID = '" & lID.Replace("'", "''") & "'")
                    End If
                    ' The sum is reset for each parent row.
                    lhours = 0
                    ' Parents with no matching child rows get no balancing row; only parents that
                    ' already have children are reconciled.
                    If Not lSubTempTable Is Nothing AndAlso lSubTempTable.Length > 0 Then
                        For lindex = 0 To lSubTempTable.Length - 1
                            ' DBNull child hours count as 0.
                            lhours = lhours + IIf(IsDBNull(lSubTempTable(lindex)("Actual Hours")), 0, lSubTempTable(lindex)("Actual Hours"))
                        Next

                        ' Any difference, including a child sum larger than the parent total,
                        ' leads to an adjustment.
                        If lhours <> CDec(lActualHours) Then
                            lIsEmpGroup = False
                            If pViewBy = "Employee" Then
                                ' In Employee view, a row whose IsEmployeeGroup is -1 has its
                                ' total overwritten with the child sum instead of getting a
                                ' balancing row.
                                If Not IsDBNull(pMaintable.Rows(lRowIndex)("IsEmployeeGroup")) AndAlso pMaintable.Rows(lRowIndex)("IsEmployeeGroup") = -1 Then
                                    pMaintable.Rows(lRowIndex)("Actual Hours") = lhours
                                    lIsEmpGroup = True
                                End If
                            End If

                            If Not lIsEmpGroup Then
                                ' The new row needs columns EID, EmployeeTitle, Actual Hours,
                                ' SchHours and WEEK1 to WEEKn, plus Name in Project view, or the
                                ' assignments throw. Setting EID ties it to its parent row.
                                lRowItem = pSubTable.NewRow()
                                If pViewBy = "Project" Then
                                    lRowItem("EID") = lID
                                    lRowItem("Name") = ""
                                    lRowItem("EmployeeTitle") = "Other Tasks"
                                Else
                                    lRowItem("EID") = lID
                                    lRowItem("EmployeeTitle") = "Other Tasks"
                                End If
                                lRowItem("Actual Hours") = CDec(lActualHours) - lhours
                                lRowItem("SchHours") = 0

                                ' Zeroes one WEEK column per interval, matching the count used by
                                ' the date range arrays.
                                For lindex = 1 To fi_NumberofIntervals
                                    lRowItem("WEEK" & CStr(lindex)) = 0
                                Next
                                pSubTable.Rows.Add(lRowItem)
                                ' AcceptChanges marks every row in the sub table as Unchanged, so
                                ' it carries no pending edits afterwards.
                                pSubTable.AcceptChanges()
                            End If


                        End If

                    End If

                Else
                    Exit For
                End If

            Next

        End If


    End Sub

    ''' <summary>
    ''' To create the tooptip for the grid headers 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gridEmpControlData_ItemDataBound(ByVal sender As Object, _
                                                 ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
                                                 Handles gridEmpControlData.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            ' Cells are located through colEmpControlDataGrid, keyed by header text built from the
            ' same session labels. This includes the key with a leading space for the EC label
            ' column, so these strings must match the grid's header texts exactly.
            e.Item.Cells(colEmpControlDataGrid(Session("gs_Employee_CusLabels_0") & " ID")).ToolTip = "The ID of the " & Session("gs_Employee_CusLabels_0") & " you are allocating hours or units"
            e.Item.Cells(colEmpControlDataGrid(Session("gs_Project_CusLabels_0") & " ID")).ToolTip = "The ID of the " & Session("gs_Project_CusLabels_0") & " you are allocating hours or units"
            e.Item.Cells(colEmpControlDataGrid("ID")).ToolTip = Session("Activity_CustomLabel") & "/" & Session("EC_CustomLabel") & " for which you are defining units"
            e.Item.Cells(colEmpControlDataGrid("Units")).ToolTip = "The number of hours/units you expect the " & Session("gs_Employee_CusLabels_0") & " to spend on the selected " & _
                                                                    Session("Activity_CustomLabel") & "/" & Session("EC_CustomLabel")
            e.Item.Cells(colEmpControlDataGrid(" " & Session("EC_CustomLabel"))).ToolTip = "Whether an " & Session("EC_CustomLabel")
            e.Item.Cells(colEmpControlDataGrid("Group")).ToolTip = "Displays if the allocation is specified to an " & Session("gs_Employee_CusLabels_0") & " or " & Session("VNDRCustonLabel") & " group"
        End If
        ' Every row other than the header and footer gets Gantt hidden values.
        If (e.Item.ItemType <> ListItemType.Header) AndAlso (e.Item.ItemType <> ListItemType.Footer) Then
            fp_GantCharData(e.Item)
        End If
    End Sub

    ''' <summary>
    ''' Writes hdnStartDate, hdnEndDate and hdnDuration on a grid row from its cell text. A blank
    ''' start becomes today, and a blank end becomes the start plus Units read as hours. If the
    ''' start falls after the end the two are swapped, then the duration becomes the whole-day
    ''' difference. Example: both dates blank and Units 48 give an end of today plus 48 hours and a
    ''' duration of 2.
    ''' </summary>
    Private Sub fp_GantCharData(ByVal pRow As DataGridItem)
        Dim lstartdate As DateTime
        Dim lenddate As DateTime
        Dim lTextBox As HiddenField
        Dim lsdate, ledate As String
        Dim lrowCells As System.Web.UI.WebControls.TableCellCollection
        ' The row template must contain hidden fields with these IDs; FindControl results are cast
        ' to HiddenField implicitly.
        lTextBox = pRow.FindControl("hdnDuration")
        lrowCells = pRow.Cells
        ' hdnDuration first holds the Units text, because it is read back as hours when the end
        ' date is blank.
        lTextBox.Value = lrowCells(gp_GetCellIndex(gridEmpControlData, "Units")).Text

        lrowCells = pRow.Cells
        lsdate = lrowCells(gp_GetCellIndex(gridEmpControlData, "StartDate")).Text
        ' Empty cells render as "&nbsp;", which would make CDate fail.
        lsdate = lsdate.Replace("&nbsp;", "")
        If lsdate = "" Then
            ' Now.Date is stored in the string by implicit conversion and parsed back by CDate
            ' below.
            lsdate = Now.Date
        End If
        lTextBox = pRow.FindControl("hdnStartDate")
        lTextBox.Value = FormatDateTime(CDate(lsdate), DateFormat.ShortDate)

        lrowCells = pRow.Cells
        ledate = lrowCells(gp_GetCellIndex(gridEmpControlData, "EndDate")).Text
        ledate = ledate.Replace("&nbsp;", "")

        If ledate = "" Then
            ' CDbl parses Units here, so a non-numeric Units with a blank end date throws.
            ledate = DateAdd(DateInterval.Hour, CDbl(CType(pRow.FindControl("hdnDuration"), HiddenField).Value), CDate(lsdate))
        Else
            ledate = FormatDateTime(CDate(ledate), DateFormat.ShortDate)
        End If
        lTextBox = pRow.FindControl("hdnEndDate")
        ' GeneralDate keeps the time of day, so an end computed from hours keeps its hour.
        lTextBox.Value = FormatDateTime(CDate(ledate), DateFormat.GeneralDate)

        ' Swapping guarantees start is not after end before the day difference; the old start is
        ' written back with ToString.
        If CDate(CType(pRow.FindControl("hdnStartDate"), HiddenField).Value) > CDate(CType(pRow.FindControl("hdnEndDate"), HiddenField).Value) Then
            lstartdate = CDate(CType(pRow.FindControl("hdnStartDate"), HiddenField).Value)
            CType(pRow.FindControl("hdnStartDate"), HiddenField).Value = CType(pRow.FindControl("hdnEndDate"), HiddenField).Value
            CType(pRow.FindControl("hdnEndDate"), HiddenField).Value = lstartdate.ToString()

        End If

        lstartdate = CDate(CType(pRow.FindControl("hdnStartDate"), HiddenField).Value)
        lenddate = CDate(CType(pRow.FindControl("hdnEndDate"), HiddenField).Value)

        lTextBox = pRow.FindControl("hdnDuration")

        ' DateDiff by Day counts day boundaries, so this duration is not inclusive, unlike the +1
        ' count stored when a row is selected.
        lTextBox.Value = DateDiff(DateInterval.Day, lstartdate, lenddate).ToString()

    End Sub

    ''' <summary>
    ''' To implement the update edit securities
    ''' </summary>
    Private Sub fp_ImplementUpdateSecurities()
        'implementing the update edit securities if a old bookmark is opened. From update7.9 on wards
        'ticket no 8689
        If Me.ViewState("AllocationViewMode") = "Edit" Then
            'for old bookmark the viewstate will not be available and the updating will not be allowed
            '8976
            If (Not Me.ViewState("Allocate_Update_PercentComplete") Is Nothing) AndAlso Me.ViewState("Allocate_Update_PercentComplete") = False Then
                ' In Edit mode a field is locked only when its permission flag exists and equals
                ' False; a missing flag leaves the control as it was.
                txtPercentComplete.ReadOnly = True
            End If
            If (Not Me.ViewState("Allocate_Update_Memo") Is Nothing) AndAlso Me.ViewState("Allocate_Update_Memo") = False Then
                txtAllocateMemo.ReadOnly = True
                ' The timestamp click shows an alert and returns false, so the normal click action
                ' is cancelled.
                memoTimeStamp.Attributes.Add("onclick", "javascript:BRINOMEXShowModalAlert('Security Alert','" & "You dont have proper permissions to update memo.');" & "return false;")
            End If
        Else
            ' Outside Edit mode both fields are unlocked and the timestamp button inserts a stamp
            ' using the session's short date-time pattern.
            txtPercentComplete.ReadOnly = False
            txtAllocateMemo.ReadOnly = False
            'for insert mode timestamp should be allowed irrespective even though update some 
            ' fields is blocked for a user
            memoTimeStamp.Attributes.Add("OnClick", "javascript:insertTimeStamp('txtAllocateMemo','" & Session("ShortDateTimePattern") & "');")
        End If
        'ticket no 8689

        'to check view notification securities
        If Not Me.ViewState("Allocate_Allow_Access_To_ Notifications") Is Nothing AndAlso Me.ViewState("Allocate_Allow_Access_To_ Notifications") = False Then
            ' The view state key contains a space before "Notifications" and must match, character
            ' for character, the key used wherever the flag is stored.
            ImgNotifications.Attributes.Add("onclick", "javascript:BRINOMEXShowModalAlert('Security Alert','" & "You dont have proper permissions to view notifications.');" & "return false;")
        Else
            ' The popup URL takes LineID from the lineid hidden field, so lineid must already hold
            ' the selected line when this runs.
            ImgNotifications.Attributes.Add("OnClick", "javascript: var win1=window.open('frmNotificationSubscribers.aspx?LineID=" & lineid.Value & "','Notification_Form','menubar=0,status=1,top=20,left=70,toolbar=0,width=780,height=550,scrollbars=0,resizable=0');win1.focus();return false;")
        End If

    End Sub


    Private Sub gridEmpControlData_Load(ByVal sender As System.Object, _
                                         ByVal e As System.EventArgs) Handles gridEmpControlData.Load
        ' Rebuilds the header-to-index map each time the grid loads, for the header tooltips and
        ' the selection handler.
        colEmpControlDataGrid = mdlWebUI.gf_fillColumnIndexFromGrid(gridEmpControlData)
    End Sub

    Protected Sub grdEmployeeProjectData_SelectedIndexChanged(ByVal sender As Object, _
                                                 ByVal e As System.EventArgs) _
                                                 Handles gridEmpControlData.SelectedIndexChanged


        ' Stores Edit mode for later postbacks; fp_ImplementUpdateSecurities reads this key to
        ' decide which fields to lock.
        Me.ViewState("AllocationViewMode") = "Edit"
        ImgNotifications.Visible = True
        Dim lstartdate As Date
        Dim lenddate As Date
        Dim lgroupCheckBox As CheckBox
        Dim EC_CUSTOMCheckbox As CheckBox
        Dim ECGroupCheckbox As CheckBox

        fp_fillPriorityCombo()
        fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))

        ' Empty cells render as "&nbsp;", so that text is treated as a missing date.
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text.Trim() <> "&nbsp;" Then
            lstartdate = CDate(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text)
            txtStartDate.Text = lstartdate
        End If

        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text.Trim() <> "&nbsp;" Then
            lenddate = CDate(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text)
            txtEndDate.Text = lenddate
        End If

        ' If the end cell was empty, lenddate is still Date.MinValue and that value is written to
        ' the hidden field.
        hdnEndDate.Value = lenddate

        ' Duration counts days inclusively, e.g. a start and end on the same day give 1 and the
        ' 1st to the 10th gives 10. It is cleared when either date is missing.
        If lstartdate <> Date.MinValue AndAlso lenddate <> Date.MinValue Then
            Me.ViewState("Duration") = DateDiff(DateInterval.Day, lstartdate, lenddate) + 1
        Else
            Me.ViewState("Duration") = Nothing
        End If


        ' The line ID is kept both in the hidden field and in view state; the hidden field drives
        ' the notification count below and the notification popup.
        lineid.Value = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("LineID")).Text
        Me.ViewState("lineID") = lineid.Value
        txtEmployee.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid(Session("gs_Employee_CusLabels_0") & " ID")).Text
        Me.ViewState("EmployeeID") = txtEmployee.Text
        txtProject.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid(Session("gs_Project_CusLabels_0") & " ID")).Text
        Me.ViewState("ProjectID") = txtProject.Text
        Me.ViewState("ID") = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text

        ' A blank delay or percent complete defaults to "0", and the hidden copies keep the values
        ' as loaded.
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text) AndAlso _
          gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text.Trim() <> "&nbsp;" Then
            txtDelay.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text
        Else
            txtDelay.Text = "0"
        End If
        hdnDelay.Value = txtDelay.Text
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text) AndAlso _
                     gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text.Trim() <> "&nbsp;" Then
            txtPercentComplete.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text
        Else
            txtPercentComplete.Text = "0"
        End If
        hdnPercentComplete.Value = txtPercentComplete.Text

        ' A priority of "0" or a blank one clears the selection; otherwise it is selected only
        ' when the dropdown has a data source.
        If gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text <> "0" AndAlso _
          gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text.Trim() <> "&nbsp;" Then
            If (ddPriority.DataSource IsNot Nothing) Then
                ddPriority.SelectedValue = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text
            End If
        Else
            ddPriority.SelectedValue = ""
        End If

        ' The predecessor list is filled by project ID in Project view, or else by employee ID
        ' when one is present. This happens before the selection below, so FindByValue searches
        ' the refreshed list.
        If (ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString()) Then
            fp_fillPredecessorCombo(txtProject.Text.Trim(), False)
        Else
            If (txtEmployee.Text <> "") Then
                fp_fillPredecessorCombo(txtEmployee.Text.Trim(), False)
            End If
        End If

        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text) AndAlso _
          gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text.Trim() <> "&nbsp;" Then
            If Not (ddPredecessorTask.DataSource Is Nothing) Then
                ' A stored predecessor missing from the list selects the first item instead of
                ' assigning a value that SelectedValue would reject.
                Dim itemRcord As ListItem = ddPredecessorTask.Items.FindByValue(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text)
                If itemRcord Is Nothing Then
                    ddPredecessorTask.SelectedIndex = 0
                Else
                    ddPredecessorTask.SelectedValue = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text
                End If
            End If
        Else
            ddPredecessorTask.SelectedValue = ""
        End If

        If gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("TextMemo")).Text.Trim() <> "&nbsp;" Then
            ' The stored memo is converted by CRTF2Text before it is shown in the text box.
            txtAllocateMemo.Text = CRTF2Text(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("TextMemo")).Text.Trim())
        Else
            txtAllocateMemo.Text = ""
        End If

        ' The expense and group checkboxes map to one of four hdnActivity values; each branch sets
        ' only one of the two Obj_ProjCtrl2 flags.
        EC_CUSTOMCheckbox = gridEmpControlData.SelectedItem.FindControl("chkIsExpense")
        ECGroupCheckbox = gridEmpControlData.SelectedItem.FindControl("chkIsGroup")
        If Not EC_CUSTOMCheckbox Is Nothing Then
            If EC_CUSTOMCheckbox.Checked Then
                txtActivity.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text
                txtControlUnits.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Units")).Text
                If (Not ECGroupCheckbox Is Nothing) AndAlso ECGroupCheckbox.Checked = True Then
                    hdnActivity.Value = "ExpenseGroup"
                    Obj_ProjCtrl2.IsExpGroup = True
                Else
                    hdnActivity.Value = "Expense"
                    Obj_ProjCtrl2.IsExpense = True
                End If
            Else
                txtActivity.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text
                txtControlUnits.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Units")).Text
                If (Not ECGroupCheckbox Is Nothing) AndAlso ECGroupCheckbox.Checked = True Then
                    hdnActivity.Value = "ActivityGroup"
                    Obj_ProjCtrl2.IsExpGroup = False
                Else
                    hdnActivity.Value = "Activity"
                    Obj_ProjCtrl2.IsExpense = False
                End If
            End If
        End If

        ' hdnEmployee becomes "IsGroup" for group rows and is cleared otherwise; with no checkbox
        ' it keeps its previous value.
        lgroupCheckBox = gridEmpControlData.SelectedItem.FindControl("chkIsEmpGroup")
        If Not lgroupCheckBox Is Nothing Then
            If lgroupCheckBox.Checked Then
                hdnEmployee.Value = "IsGroup"
            Else
                hdnEmployee.Value = ""
            End If
        End If
        hdnItemDescription.Value = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Description")).Text
        ' Switches the form from insert to update: Save is hidden and disabled, Update and Delete
        ' are enabled.
        lnkSave.Enabled = False
        lnkUpdate.Enabled = True
        lnkDelete.Enabled = True
        lnkUpdate.Visible = True
        lnkSave.Visible = False
        ' The security routine runs again after the button states are set, so any changes it makes
        ' take effect over them.
        fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))
        Dim lLineItemID As String
        lLineItemID = lineid.Value
        Dim pcount As Int32
        ' The ID is wrapped for the data provider, e.g. an ID of abc becomes "{guid {abc}}" under
        ' JET and "{abc}" otherwise.
        If Session("gs_DataProvider").ToString().Trim().ToUpper() = "JET" Then
            lLineItemID = "{guid {" & lLineItemID & "}}"
        Else
            lLineItemID = "{" & lLineItemID & "}"
        End If
        pcount = gf_GetNotificationsCount(lLineItemID, NotificationType.Allocation, "")
        ' The tooltip shows the notification count, or invites adding one when the count is zero.
        If pcount > 0 Then
            ImgNotifications.ToolTip = "This Allocation has " & pcount & " Notification(s)"
        Else
            ImgNotifications.ToolTip = "Add Notifications"
        End If

        ' if the employee/Project id clicked from from child..then this variable gets assigned with value as 1
        ' and expands the child grid with the project ID on post back
        hdnMore.Value = 1

        ' Sets the postback hidden field to 1 along with hdnMore.
        postback.Value = 1

    End Sub

#End Region

End Class
End Namespace
