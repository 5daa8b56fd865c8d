' Chooses and launches allocation reports, and saves one new employee-to-project allocation from
' the page's form fields. fp_PrintReport picks a report file from the requested report name,
' whether DivCalendarView is visible, and the view, mode and interval dropdowns. It builds an
' optional record-selection formula from the project or employee box and passes everything to
' mdlReports.gp_PrintReportNET, then redraws the calendar with fp_fillCalView. fp_SaveAllocation
' checks the dates, copies the form onto the shared Obj_ProjCtrl2 object, inserts it, and on
' success reports conflicts, sends notifications and resets the form through fp_New. Branches
' compare selections against the session labels gs_Project_CusLabels_0 and
' gs_Employee_CusLabels_0.
Imports System.Web.UI.WebControls
Imports System.Math
Imports click = System.Web.UI
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.UI.DataVisualization.Charting
Imports BridgeMessage
Imports System.Web.UI.HtmlControls
Imports System.Web
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    ''' <summary>
    ''' Data object filled field by field by fp_SaveAllocation and then inserted. It is used without
    ''' a New here, so it must hold an instance before a save runs. Properties the save skips keep
    ''' whatever they held before.
    ''' </summary>
    Dim Obj_ProjCtrl2 As BQWS_EmployeeProjectData.EmployeeProjectData

    ''' <summary>
    ''' Server controls from the page markup. The report methods read the text boxes and dropdowns,
    ''' and the save method reads them and clears some of them afterwards.
    ''' </summary>
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtProject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddViewBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtActivity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtControlUnits As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtStartDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEndDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDelay As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPercentComplete As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddPriority As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddPredecessorTask As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAllocateMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmployee As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DivCalendarView As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ddViewByCalView As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddInterval As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtPeriodIncluding As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddMode As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden fields carry type tags set on the client. hdnEmployee may hold "IsGroup", and
    ''' hdnActivity may hold "Expense", "ExpenseGroup" or "ActivityGroup". The save routine compares
    ''' these after trimming.
    ''' </summary>
    Protected WithEvents hdnEmployee As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnActivity As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnExpense As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnItemDescription As Global.System.Web.UI.WebControls.HiddenField

#Region "Print Section"

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a single-quoted literal of a selection
    ''' formula. For example, O'Neil becomes O''Neil, giving
    ''' {EmployeeProjectData.EmployeeID}='O''Neil'. Nothing is returned as an empty string instead
    ''' of throwing.
    ''' </summary>
    Private Shared Function fp_FormulaText(ByVal pValue As String) As String
        If pValue Is Nothing Then
            Return ""
        End If
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Only "AllocationUnitsSummary", "AllocationCalendar" and "AllocationCalSummarized" match a
    ''' block below. Any other name, including the empty default, leaves ls_ReportPath empty, so
    ''' only Session("ReportsPath") &amp; "\" reaches the print call.
    ''' </summary>
    Private Sub fp_PrintReport(Optional ByVal pReportName As String = "")

        'Declare all variables and controls
        Dim ls_FldNames() As String
        Dim ls_FieldValues() As String
        Dim li_TotalSearchItems As Int16
        Dim ls_SelFormula As String = ""
        Dim ls_ReportPath As String = ""

        'First initialize records 
        li_TotalSearchItems = 2

        ' Describe the size of Array 
        ReDim ls_FldNames(1)
        ' ReDim with upper bound 1 gives two slots, 0 and 1, matching li_TotalSearchItems = 2.
        ' Only the two calendar report blocks fill them, so for the units summary both slots stay
        ' Nothing.
        ReDim ls_FieldValues(1)

        ls_ReportPath = ""
        Dim ls_ParamString As String = "{?PARAM"
        Dim ls_SortString As String = ""

        ' Units summary. With the calendar hidden, the report is filtered by the project or
        ' employee box. With it shown, no filter is applied.
        If pReportName = "AllocationUnitsSummary" Then

            If DivCalendarView.Visible = False Then

                ' Any selection other than the project label, including an empty one, falls
                ' through to the employee report.
                If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                    ls_ReportPath = "Project\Project Allocation Units Summary.rpt"
                    If txtProject.Text <> "" Then
                        ' With txtProject "P-100" the formula becomes
                        ' {EmployeeProjectData.ProjectID}='P-100'. An empty box leaves the formula
                        ' empty, so the whole report is printed.
                        ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & fp_FormulaText(txtProject.Text) & "'"
                    End If
                Else
                    ls_ReportPath = "Employee\Employee Allocation Units Summary.rpt"
                    If txtEmployee.Text <> "" Then
                        ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & fp_FormulaText(txtEmployee.Text) & "'"
                    End If
                End If

            Else

                ' With the calendar view showing, the same two files are chosen, but the formula
                ' stays empty even when a project or employee is entered.
                If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                    ls_ReportPath = "Project\Project Allocation Units Summary.rpt"
                    If txtProject.Text <> "" Then
                        ls_SelFormula = ""
                    End If
                Else
                    ls_ReportPath = "Employee\Employee Allocation Units Summary.rpt"
                    If txtEmployee.Text <> "" Then
                        ls_SelFormula = ""
                    End If
                End If

            End If

        End If


        ' Calendar report. Two named values go to the report whichever file is chosen: the period
        ' start text and the week/month selector.
        If pReportName = "AllocationCalendar" Then

            'Populate Value 
            ls_FldNames(0) = "Calender_StartDate"
            ' Chr(34) wraps the text in double quotes so it is passed as a quoted string value.
            ls_FieldValues(0) = Chr(34) & txtPeriodIncluding.Text.ToString & Chr(34)

            'Populate Value 
            ls_FldNames(1) = "MonthWeekSelector"
            ' Uppercased so the report sees one casing. A selected value of "Week" is sent as
            ' "WEEK" with its quotes.
            ls_FieldValues(1) = Chr(34) & ddInterval.SelectedValue.ToUpper & Chr(34)

            ' Visible calendar: ddMode picks the family, ddInterval picks weekly or monthly, and
            ' ddViewByCalView picks project or employee and hours or amounts. For example, mode
            ' "Smart View", interval "Week" and the text label & ", Amounts" for the project label
            ' yield "Project Allocation Weekly Smart View - Amount.rpl".
            If DivCalendarView.Visible = True Then

                ' Start Week View ignores ddInterval when choosing the file, though
                ' MonthWeekSelector is still passed.
                If ddMode.SelectedItem.Text = "Start Week View" Then
                    ' Texts are built from the session label plus ", Hours" or ", Amounts".
                    ' Anything matching none of the first three tests gets the employee amount
                    ' file.
                    If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                        ls_ReportPath = "\Project\Project Allocation Calendar.rpl"
                        ls_SelFormula = ""
                    ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                        ls_ReportPath = "\Project\Project Allocation Calendar - Amount.rpl"
                        ls_SelFormula = ""
                    ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                        ls_ReportPath = "\Employee\Employee Allocation Calendar.rpl"
                        ls_SelFormula = ""
                    Else
                        ls_ReportPath = "\Employee\Employee Allocation Calendar - Amount.rpl"
                        ls_SelFormula = ""
                    End If

                ElseIf ddMode.SelectedItem.Text = "Smart View" Then
                    If ddInterval.SelectedItem.Text = "Week" Then
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Smart View.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Smart View - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Smart View.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Smart View - Amount.rpl"
                            ls_SelFormula = ""
                        End If
                    Else
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Smart View.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Smart View - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Smart View.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Smart View - Amount.rpl"
                            ls_SelFormula = ""
                        End If
                    End If
                Else
                    ' Any mode text other than the two named ones selects the Distributive family.
                    ' Any interval text other than "Week" selects the monthly files.
                    If ddInterval.SelectedItem.Text = "Week" Then
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Distributive.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Distributive - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Distributive.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Distributive - Amount.rpl"
                            ls_SelFormula = ""
                        End If

                    Else
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Distributive.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Distributive - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Distributive.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Distributive - Amount.rpl"
                            ls_SelFormula = ""
                        End If

                    End If

                End If

            Else
                ' Hidden calendar: the file depends only on ddViewBy. A non-empty project or
                ' employee box adds the same ID filter as the units summary.
                If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                    ls_ReportPath = "Project\Project Allocation Calendar.rpl"
                    If txtProject.Text <> "" Then
                        ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & fp_FormulaText(txtProject.Text) & "'"
                    End If
                Else
                    ls_ReportPath = "Employee\Employee Allocation Calendar.rpl"
                    If txtEmployee.Text <> "" Then
                        ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & fp_FormulaText(txtEmployee.Text) & "'"
                    End If
                End If

            End If

        End If

        ' Summarized calendar. It passes the same two named values and branches the same way, with
        ' different file names.
        If pReportName = "AllocationCalSummarized" Then

            'Populate Value 
            ls_FldNames(0) = "Calender_StartDate"
            ls_FieldValues(0) = Chr(34) & txtPeriodIncluding.Text.ToString & Chr(34)

            'Populate Value 
            ls_FldNames(1) = "MonthWeekSelector"
            ls_FieldValues(1) = Chr(34) & ddInterval.SelectedValue.ToUpper & Chr(34)

            If DivCalendarView.Visible = True Then

                If ddMode.SelectedItem.Text = "Start Week View" Then
                    ' In this block the third test is employee amounts. Any unmatched text,
                    ' including employee hours, falls to the employee hours summarized file.
                    If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                        ls_ReportPath = "\Project\Project Allocation Calendar Summarized.rpl"
                        ls_SelFormula = ""
                    ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                        ls_ReportPath = "\Project\Project Allocation Calendar Summarized - Amount.rpl"
                        ls_SelFormula = ""
                    ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                        ls_ReportPath = "\Employee\Employee Allocation Calendar Summarized - Amount.rpl"
                        ls_SelFormula = ""
                    Else
                        ls_ReportPath = "\Employee\Employee Allocation Calendar Summarized.rpl"
                        ls_SelFormula = ""
                    End If

                ElseIf ddMode.SelectedItem.Text = "Smart View" Then
                    If ddInterval.SelectedItem.Text = "Week" Then
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Smart View - Summarized.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Smart View - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Smart View - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        Else
                            ' File names must match exactly. The employee hours variants here have
                            ' no dash before "Summarized", unlike the project ones.
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Smart View Summarized.rpl"
                            ls_SelFormula = ""
                        End If
                    Else
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Smart View - Summarized.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Smart View - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Smart View - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Smart View Summarized.rpl"
                            ls_SelFormula = ""
                        End If
                    End If
                Else
                    If ddInterval.SelectedItem.Text = "Week" Then
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Distributive - Summarized.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Weekly Distributive - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Distributive - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Weekly Distributive Summarized.rpl"
                            ls_SelFormula = ""
                        End If
                    Else
                        If ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Hours" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Distributive - Summarized.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Project\Project Allocation Monthly Distributive - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") & ", Amounts" Then
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Distributive - Summarized - Amount.rpl"
                            ls_SelFormula = ""
                        Else
                            ls_ReportPath = "\Employee\Employee Allocation Monthly Distributive Summarized.rpl"
                            ls_SelFormula = ""
                        End If
                    End If

                End If

            Else
                ' Hidden calendar: same ID filtering as the calendar report, but pointing at the
                ' summarized files.
                If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                    ls_ReportPath = "Project\Project Allocation Calendar Summarized.rpl"
                    If txtProject.Text <> "" Then
                        ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & fp_FormulaText(txtProject.Text) & "'"
                    End If
                Else
                    ls_ReportPath = "Employee\Employee Allocation Calendar Summarized.rpl"
                    If txtEmployee.Text <> "" Then
                        ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & fp_FormulaText(txtEmployee.Text) & "'"
                    End If
                End If

            End If

        End If

        ' The session copy is written only for a non-empty formula, so an empty formula leaves any
        ' earlier session value as it was.
        If ls_SelFormula <> "" Then
            Session("ls_SelFormula") = ls_SelFormula
        End If
        Try


            ' The relative file is joined to the session reports root. For example, a root "R"
            ' gives "R\Project\Project Allocation Units Summary.rpt".
            ls_ReportPath = Session("ReportsPath") & "\" & ls_ReportPath
            ' The field-name array, the value array and the count 2 are passed together. For the
            ' units summary the arrays hold Nothing.
            mdlReports.gp_PrintReportNET("PV", ls_ReportPath, ls_SelFormula, li_TotalSearchItems, ls_FldNames, ls_FieldValues, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")
            ' The calendar is redrawn after printing. It is inside the Try, so a failure in either
            ' call is logged, not thrown to the page.
            fp_fillCalView()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

#End Region

#Region "SaveData"

    ''' <summary>
    ''' Saves one allocation row. Missing employee or project text makes it return without any
    ''' message.
    ''' </summary>
    Private Sub fp_SaveAllocation()

        If txtEmployee.Text = "" Or txtProject.Text = "" Then

            Return

        End If
        'Starting of time details
        Dim ls_StartDate As String = txtStartDate.Text
        Dim ls_EndDate As String = txtEndDate.Text


        ' Dates are checked only when both are filled in. Equal strings skip parsing. CDate
        ' follows the current culture and throws on unparsable text, which this method does not
        ' catch.
        If ls_StartDate <> "" AndAlso ls_EndDate <> "" Then

            If ls_StartDate <> ls_EndDate Then
                ' A start later than the end stops the save, with an alert naming the start date.
                If (CDate(ls_StartDate) > CDate(ls_EndDate)) Then
                    Alert.Show("Start Date of the Task cannot be after End Date", "", False, "", Me.Page.Title)
                    Return
                End If
            End If

            If ls_StartDate <> ls_EndDate Then
                If (CDate(ls_EndDate) < CDate(ls_StartDate)) Then
                    Alert.Show("End Date of the Task cannot be before Start Date", "", False, "", Me.Page.Title)

                    Return
                End If
            End If
        End If

        'End of time details

        Obj_ProjCtrl2.EmployeeID = txtEmployee.Text
        Obj_ProjCtrl2.ProjectID = txtProject.Text
        ' Expense and ExpenseGroup tags route the code into ExpenseID and clear ActivityID. Any
        ' other tag routes it into ActivityID. An empty activity box leaves all three properties
        ' untouched.
        If txtActivity.Text <> "" Then
            If hdnActivity.Value.Trim = "Expense" OrElse hdnActivity.Value.Trim = "ExpenseGroup" Then
                Obj_ProjCtrl2.ExpenseID = txtActivity.Text
                Obj_ProjCtrl2.ActivityID = ""
                ' -1 is the integer form of True in Visual Basic. Every flag in this method uses
                ' -1 for set and 0 for clear.
                Obj_ProjCtrl2.IsExpense = -1
            Else
                Obj_ProjCtrl2.ActivityID = txtActivity.Text
                Obj_ProjCtrl2.ExpenseID = ""
                Obj_ProjCtrl2.IsExpense = 0
            End If
        End If

        Obj_ProjCtrl2.StartDate = ls_StartDate
        Obj_ProjCtrl2.EndDate = ls_EndDate
        If txtEmployee.Text <> "" Then
            ' IsEmpGroup is -1 only when hdnEmployee trims to exactly "IsGroup". Any other value,
            ' including empty, gives 0.
            If hdnEmployee.Value.Trim = "IsGroup" Then
                Obj_ProjCtrl2.IsEmpGroup = -1
            Else
                Obj_ProjCtrl2.IsEmpGroup = 0
            End If
        End If
        If txtActivity.Text <> "" Then
            ' Flag results: ExpenseGroup gives IsGroup -1 and IsExpGroup -1, ActivityGroup gives
            ' -1 and 0, and Expense or any other tag gives 0 and 0.
            If hdnActivity.Value.Trim = "ExpenseGroup" OrElse hdnActivity.Value.Trim = "ActivityGroup" Then

                Obj_ProjCtrl2.IsGroup = -1
                If hdnActivity.Value.Trim = "ExpenseGroup" Then
                    Obj_ProjCtrl2.IsExpGroup = -1
                Else
                    Obj_ProjCtrl2.IsExpGroup = 0
                End If
            Else
                Obj_ProjCtrl2.IsGroup = 0
                Obj_ProjCtrl2.IsExpGroup = 0
            End If
        End If

        If hdnItemDescription.Value.Trim <> "" Then
            Obj_ProjCtrl2.ItemDescription = hdnItemDescription.Value.Trim

        End If
        ' Both ControlHours and ControlUnits receive the same parsed number. CDbl uses the current
        ' culture and throws on non-numeric text.
        If txtControlUnits.Text <> "" Then
            Obj_ProjCtrl2.ControlHours = CDbl(txtControlUnits.Text)
        End If
        If txtControlUnits.Text <> "" Then
            Obj_ProjCtrl2.ControlUnits = CDbl(txtControlUnits.Text)
        End If

        ' An empty priority value leaves Priority unchanged. CInt rounds halves to even, so "2.5"
        ' gives 2.
        If ddPriority.SelectedItem.Value <> "" Then
            Obj_ProjCtrl2.Priority = CInt(ddPriority.SelectedItem.Value)
        End If


        ' Delay and percent complete are trimmed and converted with CInt. No range is checked
        ' here, so "150" is stored as 150.
        If txtDelay.Text.Trim <> "" Then
            Obj_ProjCtrl2.Delay = CInt(txtDelay.Text.Trim)
        End If
        If txtPercentComplete.Text.Trim <> "" Then
            Obj_ProjCtrl2.PercentComplete = CInt(txtPercentComplete.Text.Trim)
        End If
        ' SelectedItem is Nothing when the list is empty, so it is tested before reading Value.
        If ddPredecessorTask.SelectedItem IsNot Nothing Then
            If ddPredecessorTask.SelectedItem.Value <> "" Then
                Obj_ProjCtrl2.PredecessorTask = ddPredecessorTask.SelectedItem.Value
            End If
        End If

        If txtAllocateMemo.Text <> "" Then
            Obj_ProjCtrl2.AllocateMemo = txtAllocateMemo.Text
        End If


        ' The creation time is UTC, converted to text in the current culture's date format.
        Obj_ProjCtrl2.CreatedOn = CStr(Date.UtcNow)
        ' InsertRecord returns success as a Boolean. On failure, the object's ConfirmationMessage
        ' is shown to the user.
        If Obj_ProjCtrl2.InsertRecord Then

            If Obj_ProjCtrl2.StartDate <> "" Then
                If Obj_ProjCtrl2.StartDate <> "" Then
                    ' Conflicts are checked only for rows with a start date. The call uses the
                    ' employee and the LineID read from the object after the insert.
                    fp_InformAboutConflicts(Obj_ProjCtrl2.StartDate, Obj_ProjCtrl2.EmployeeID, Obj_ProjCtrl2.LineID.ToString)
                End If
            End If


            ' Registers a client call that shows the saved message. The fixed key means at most
            ' one such block is added per request.
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
            lnkSave.Enabled = False
            ' Sends the allocation notifications and then resets the form for the next entry.
            fp_SendNotificationsAndEmails("ALLOCATION", "", "", "", 0, "", 0.0, "")
            fp_New()
        Else
            Alert.Show(Obj_ProjCtrl2.ConfirmationMessage, "", False, "", Me.Page.Title)

        End If

        ' These clears run after failure as well as success, so a failed save still loses the
        ' activity, units and type tags.
        txtActivity.Text = String.Empty
        txtControlUnits.Text = String.Empty
        hdnActivity.Value = String.Empty
        hdnExpense.Value = String.Empty
        hdnEmployee.Value = String.Empty
        ' Writes an event-log entry with action "New" for the current user and project, whether or
        ' not the insert succeeded.
        WriteToEventLogFile(Session("gs_UserID").ToString, "Project Control", "New", txtProject.Text)

    End Sub

#End Region


End Class
End Namespace
