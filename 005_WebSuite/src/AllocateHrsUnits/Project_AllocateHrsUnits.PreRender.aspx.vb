' Serves the allocation page's server-side events: sorting the employee/project grid, switching
' between project and employee viewpoints, switching between the allocation and calendar views,
' printing reports and saving the vendor checkbox. Click and change handlers mostly record state
' in view state, session or control visibility. Page_PreRender then reads that state on every
' request to query the data, bind gridEmpControlData and rebuild the client-script attributes. The
' attributes drive autocomplete and the GetFullList popup lists. The view-by dropdown text is
' compared with the session custom labels for project and employee, and that comparison chooses
' the data filter and the query strings sent to the lists.
Imports WebSuite.BQWS_EmployeeProjectData
Imports WebSuite.BqSup
Imports System.Web.UI.WebControls.DataGrid
Imports WebSuite.AJAXEngine
Imports WebSuite.TimeExpense.TimeAndExpense_Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WebSuite.General.GeneralFunctions2
Imports WebSuite.Security
Imports WebSuite.General.GeneralSettings
Imports WebSuite.PrintBQ
Imports WebSuite.Projects.Project_GeneralFunctions
Imports System.Drawing


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits BasePage

    ''' <summary>
    ''' Toggles the sort direction in view state. Example: sorting on EmployeeID first stores
    ''' "EmployeeID ASC", sorting on it again stores "EmployeeID DESC", and a third time gives
    ''' "EmployeeID ASC" again. Page_PreRender applies the "orderby" value to the DataView.
    ''' </summary>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' retrieve last sort expression/order and compare to current and switch order and update viewstate

        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then

            ' Any stored order other than "ASC", including a missing one, falls to the Else branch
            ' and becomes ascending.
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                'sort expression was the same so switch sort order for this sort
                Me.ViewState("orderby") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("orderby") = e.SortExpression.ToString & " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ' A column that differs from the last sorted one always starts ascending, and it
            ' becomes the new reference field for the next toggle.
            Me.ViewState("orderby") = e.SortExpression.ToString & " ASC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "ASC"
        End If
    End Sub

    ''' <summary>
    ''' Selecting a viewpoint reruns the lookup handler for the field that now drives the view and
    ''' clears the other inputs. The two branches give the ID captions opposite labels, so switching
    ''' views swaps them.
    ''' </summary>
    Protected Sub ddViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddViewBy.SelectedIndexChanged
        If ddViewBy.Text = Session("gs_Employee_CusLabels_0") Then
            ' The text-changed handlers are called directly with Nothing for sender and e, so
            ' changes to those handlers must not depend on either argument.
            txtEmployee_TextChanged(Nothing, Nothing)
            txtProject.Text = ""
            txtActivity.Text = ""
            lblEmployeeID.Text = Session("gs_Project_CusLabels_0") & " ID:"
            lblProjectID.Text = Session("gs_Employee_CusLabels_0") & " ID:"
        ElseIf ddViewBy.Text = Session("gs_Project_CusLabels_0") Then
            txtProject_TextChanged(Nothing, Nothing)
            txtEmployee.Text = ""
            txtActivity.Text = ""
            lblEmployeeID.Text = Session("gs_Employee_CusLabels_0") & " ID:"
            lblProjectID.Text = Session("gs_Project_CusLabels_0") & " ID:"
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the employee/vendor list with groups and stores it in Session("ProjCtrl2EV") for
    ''' later requests. It also saves the checkbox state as a per-user setting.
    ''' </summary>
    Protected Sub chk_Vendor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_Vendor.CheckedChanged
        Dim ado As AJAXEngine.GetDataTables = Nothing
        ' A "JET" provider maps to the MS Access database type, and any other provider maps to
        ' SQL. Page_PreRender uses the same rule.
        If Session("gs_DataProvider").ToUpper = "JET" Then
            ado = New AJAXEngine.GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            ado = New AJAXEngine.GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)

        End If
        Session("ProjCtrl2EV") = Me.fp_GetEmpVenWithGroups()

        If Me.chk_Vendor.Checked Then
            ' The setting is written as "1" or "0" under the upper-cased user ID, so the vendor
            ' preference persists for that user.
            mdlGProc.gf_WriteSettings(Session("cnGlobal"), "CHECK_SHOW_VENDOR_ALLOCATE", "1", True, UCase(Session("gs_UserID")), False)
        Else
            mdlGProc.gf_WriteSettings(Session("cnGlobal"), "CHECK_SHOW_VENDOR_ALLOCATE", "0", True, UCase(Session("gs_UserID")), False)
        End If
    End Sub

    ''' <summary>
    ''' Each of the three print links only passes a report name to fp_PrintReport, which produces
    ''' the report.
    ''' </summary>
    Protected Sub lnkPrintAllocation1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation1.Click
        fp_PrintReport("AllocationUnitsSummary")
    End Sub

    Protected Sub lnkPrintAllocation2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation2.Click
        fp_PrintReport("AllocationCalendar")
    End Sub

    Protected Sub lnkPrintAllocation3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation3.Click
        fp_PrintReport("AllocationCalSummarized")
    End Sub

    ''' <summary>
    ''' PreRender runs after the postback event handlers, so the grid and scripts built here reflect
    ''' any sort, viewpoint or checkbox change made during this request.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Me.fp_ImplementUpdateSecurities()

        ' The project-control flag is refreshed only when a project is entered. With an empty box,
        ' Session("UseProjectCtrl") keeps its earlier value.
        If Not Me.txtProject.Text = "" Then
            Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(Me.txtProject.Text.Trim, Session("cnGlobal"))
        End If

        ' Key presses feed the client-side match list. Browser autocomplete is turned off so its
        ' suggestions do not cover that list. Employee and project pass 2 to GetItemsPC and
        ' activity passes 9.
        Me.txtEmployee.Attributes.Add("onkeyup", "javascript:SwapListMatch(this);GetItemsPC(this,event,2)")
        Me.txtEmployee.Attributes.Add("autocomplete", "off")
        Me.txtProject.Attributes.Add("onkeyup", "javascript:SwapListMatch(this);GetItemsPC(this,event,2)")
        Me.txtProject.Attributes.Add("autocomplete", "off")
        Me.txtActivity.Attributes.Add("onkeyup", "javascript:SwapListMatch(this);GetItemsPC(this,event,9)")
        Me.txtActivity.Attributes.Add("autocomplete", "off")


        ' Control units are checked on each key press. On blur they are reformatted with the
        ' configured number of decimal places for units.
        Me.txtControlUnits.Attributes.Add("onkeyup", "javascript:return IsNumeric2(this)")
        Me.txtControlUnits.Attributes.Add("onblur", "javascript:RatesEdited('txtControlUnits','" & mdlGProc.gs_DecimalPlacesForUnits & "');")
        Me.txtDelay.Attributes.Add("onblur", "javascript:return IsNumeric2(this)")
        Me.txtPercentComplete.Attributes.Add("onblur", "javascript:return IsNumeric2(this)")


        ' A new data object is created on every render, so the filters set below start fresh each
        ' time.
        If Session("gs_DataProvider").ToUpper = "JET" Then
            Obj_ProjCtrl2 = New WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            Obj_ProjCtrl2 = New WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' In project view, data is filtered by the typed project. Without all-employee access, a
        ' clause limits rows to the current user's own employee ID. Single quotes are doubled so
        ' the ID stays inside the SQL literal, for example O'Neil becomes 'O''Neil'. This clause
        ' starts with AND, while the employee branch passes clauses that start with WHERE.
        If ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString Then
            Obj_ProjCtrl2.ProjectID = Me.txtProject.Text
            If ViewState("Allocate_Allow_Access_To_ All_Emp") = False Then
                Obj_ProjCtrl2.CheckSecurityAccessToAllEmp("AND EmployeeProjectData.EmployeeID='" & Session("gs_UserID").ToString.Replace("'", "''") & "';")
            End If
        ElseIf ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString Then
            ' In employee view without all-employee access, users see rows only when the typed
            ' employee is themselves. The comparison is exact and case-sensitive. Otherwise "WHERE
            ' 1=2" matches nothing, so the grid is empty.
            If ViewState("Allocate_Allow_Access_To_ All_Emp") = False Then
                If String.Equals(Session("gs_UserID").ToString, Me.txtEmployee.Text) Then
                    Obj_ProjCtrl2.CheckSecurityAccessToAllEmp("WHERE EmployeeProjectData.EmployeeID='" & Session("gs_UserID").ToString.Replace("'", "''") & "';")
                Else
                    Obj_ProjCtrl2.CheckSecurityAccessToAllEmp("WHERE 1=2")
                End If
            Else
                Obj_ProjCtrl2.EmployeeID = Me.txtEmployee.Text
            End If
        End If
        Dim dt4 As DataTable
        dt4 = Obj_ProjCtrl2.GetEmployeeProjectData
        ' The integer count is compared with False, which is 0, so this runs only when rows exist.
        ' Page size then equals the row count, so every row fits on one page. With zero rows the
        ' page size is left unchanged.
        If Not dt4.Rows.Count = False Then
            gridEmpControlData.PageSize = dt4.Rows.Count
        End If

        ' Before any sort has been chosen, the grid defaults to ascending employee ID.
        If Me.ViewState("orderby") = Nothing Then
            Me.ViewState("orderby") = "EmployeeID  ASC"
        End If

        Obj_ProjCtrl2.SortString = Me.ViewState("orderby")
        Dim str As String = Obj_ProjCtrl2.SortString

        ' If sorting or binding throws, the exception is caught and ignored, so the rest of the
        ' page still renders.
        Try
            Dim dv5 As DataView = New DataView(dt4)
            dv5.Sort = Obj_ProjCtrl2.SortString
            gridEmpControlData.DataSource = dv5
            gridEmpControlData.DataBind()

        Catch ex As Exception
        End Try
        ' The fragment carries & on both ends so it can sit between two query parameters. Example:
        ' "...txtProject&showActive=All&EmpMNGR=True...". "true" limits the list to active
        ' projects and "All" includes every project.
        Dim showActive As String = "&showActive=true&"
        If chkShowActiveProjOnly.Checked = False Then
            showActive = "&showActive=All&"
        End If

        ' This is the default project-list handler. The viewpoint branches below may call Add
        ' again for "OnClick", which replaces this value.
        Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtProject" & showActive & "EmpMNGR=True&status=1&CRul=False&flts=False','divFullList','txtProject');swapDivFullList('#txtProject');")
        ' Focusing the project box posts back only when the hidden field hdn_doPostBackProject
        ' holds 1.
        Me.txtProject.Attributes.Add("onfocus", "if(document.getElementById('hdn_doPostBackProject').value==1) __doPostBack('txtProject','');")

        ' Checked is compared with the strings "True" and "False" through VB conversion. The
        ' vendor variant requests list type 2 with ReqObj=1. The other variant requests type 1
        ' with consultants shown. returnValue and returnPCVal are evaluated in the browser at
        ' click time, so the current project is sent.
        If chk_Vendor.Checked = "True" Then
            Me.imglstEmp.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=txtEmployee&CRul=True&flts=False&FromPC=True&cPID='+returnValue('txtProject') + '&PC='+" & "returnPCVal(),'divFullList','txtEmployee');swapDivFullList('#txtEmployee');")
        ElseIf chk_Vendor.Checked = "False" Then
            Me.imglstEmp.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=0&reqtextbxName=txtEmployee&CRul=True&flts=False&showConsultants=True&FromPC=True&cPID='+returnValue('txtProject') + '&PC='+" & "returnPCVal(),'divFullList','txtEmployee');swapDivFullList('#txtEmployee');")
        End If

        ' In project view, the user ID SUPERVISOR gets activity and project lists with
        ' SkipEmployeeControl=True and the employee passed in. Other users get
        ' SkipEmployeeControl=False only when Session("Allocate_EmployeeControl") is exactly
        ' "False", and True for any other value. Their own ID is sent as cEID along with the
        ' view-all-projects permission.
        If ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString Then
            If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                Me.imgLstAct.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=Items&ReqObj=&CRul=False&flts=False&FromPC=False&PC='+returnPCVal() + '&SkipEmployeeControl=True&cEID='+ returnValue('txtEmployee')+ '&cPID='+returnValue('txtProject') + '&IsGroup=hdnActivity&Index=8','divFullList','txtActivity',false,'hdnActivity',8);swapDivFullList('#txtActivity');")
                Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=25&ReqObj=1&reqtextbxName=txtProject" & showActive & "CRul=False&flts=False&FromPC=False&PC='+returnPCVal()+ '&cPID='+returnValue('txtProject'),'divFullList','txtProject');swapDivFullList('#txtProject');")
            Else
                If Session("Allocate_EmployeeControl") = "False" Then
                    Me.imgLstAct.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=Items&ReqObj=&CRul=False&flts=False&FromPC=True&FromPC=True&SkipEmployeeControl=False&cPID='+ returnValue('txtProject') + '&PC='+ returnPCVal() + '&IsGroup=hdnActivity&Index=8','divFullList','txtActivity',false,'hdnActivity',8);swapDivFullList('#txtActivity');")
                    Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=25&ReqObj=1&reqtextbxName=txtProject" & showActive & "CRul=False&flts=False&FromPC=False&SkipEmployeeControl=False&PC=False&cEID=" & Session("gs_UserID") & "&ProjMngr=" & Session("Allocate_AllowViewAllProjects") & "','divFullList','txtProject');swapDivFullList('#txtProject');")
                Else
                    Me.imgLstAct.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=Items&ReqObj=&CRul=False&flts=False&FromPC=True&FromPC=True&SkipEmployeeControl=True&cPID='+ returnValue('txtProject') + '&PC='+returnPCVal() + '&IsGroup=hdnActivity&Index=8','divFullList','txtActivity',false,'hdnActivity',8);swapDivFullList('#txtActivity');")
                    Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=25&ReqObj=1&reqtextbxName=txtProject" & showActive & "CRul=False&flts=False&FromPC=False&SkipEmployeeControl=True&PC=False&cEID=" & Session("gs_UserID") & "&ProjMngr=" & Session("Allocate_AllowViewAllProjects") & "','divFullList','txtProject');swapDivFullList('#txtProject');")
                End If
            End If
        ElseIf ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString Then
            ' In employee view, the SUPERVISOR user ID again skips employee control. Other users
            ' have the session value inserted directly as SkipEmployeeControl, with their ID and
            ' project-view permission.
            If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                Me.imgLstAct.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=Items&ReqObj=&CRul=False&flts=False&FromPC=False&PC='+returnPCVal() + '&SkipEmployeeControl=True&cEID='+ returnValue('txtEmployee')+ '&cPID='+returnValue('txtProject') + '&IsGroup=hdnActivity&Index=8','divFullList','txtActivity',false,'hdnActivity',8);swapDivFullList('#txtActivity');")
                Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=25&ReqObj=1&reqtextbxName=txtProject" & showActive & "&CRul=False&flts=False&FromPC=False&PC=False','divFullList','txtProject');swapDivFullList('#txtProject');")
            Else
                Me.imgLstAct.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=Items&ReqObj=&CRul=False&flts=False&FromPC=False&PC='+returnPCVal() + '&SkipEmployeeControl=" & Session("Allocate_EmployeeControl") & "&cEID='+ returnValue('txtEmployee')+ '&cPID='+returnValue('txtProject') + '&IsGroup=hdnActivity&Index=8','divFullList','txtActivity',false,'hdnActivity',8);swapDivFullList('#txtActivity');")
                Me.imgList.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=25&ReqObj=1&reqtextbxName=txtProject" & showActive & "&CRul=False&flts=False&FromPC=True&SkipEmployeeControl=" & Session("Allocate_EmployeeControl") & "&cEID=" & Session("gs_UserID") & "&ProjMngr=" & Session("Allocate_AllowViewAllProjects") & "','divFullList','txtProject');swapDivFullList('#txtProject');")
            End If
            ' The delete confirmation is attached only while a grid row is selected, and it is
            ' removed otherwise. This happens only in employee view, so project view leaves the
            ' attribute as it was.
            If gridEmpControlData.SelectedIndex <> -1 Then
                Me.lnkDelete.Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to delete the selected record?');")
            Else
                Me.lnkDelete.Attributes.Remove("onclick")
            End If
        End If

        ' Typing clears the box if it contains "[". Otherwise it asks EmpVen_Engine.aspx for
        ' "ProjectsWithAllocation" matches. Blur hides the match list.
        Me.txtCopyFromProject.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';SwapListMatch(this,false,true);GetItemsGeneral(this,event,'" & "../TimeExpense/Script/EmpVen_Engine.aspx?','" & "ProjectsWithAllocation','false');")
        Me.txtCopyFromProject.Attributes.Add("autocomplete", "off")
        Me.txtCopyFromProject.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCopyFromProject');")

        ' Both view links post back under their own IDs, so lnkAllocationView_Click and
        ' lnkCalView_Click run on the next request.
        Me.lnkAllocationView.Attributes.Add("onclick", "javascript:__doPostBack('lnkAllocationView','')")
        Me.lnkCalView.Attributes.Add("onclick", "javascript:__doPostBack('lnkCalView','')")
    End Sub

    ''' <summary>
    ''' Changing the calendar option refills the calendar grid for the new selection.
    ''' </summary>
    Private Sub ddViewByCalView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddViewByCalView.SelectedIndexChanged
        fp_fillCalView()
    End Sub

    ''' <summary>
    ''' Shows the calendar view and toolbar2 and hides the allocation view. It resets the period to
    ''' today before filling the calendar. The edit buttons are disabled because they apply only to
    ''' the allocation view, and help points to the calendar topic.
    ''' </summary>
    Private Sub lnkCalView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkCalView.Click
        DivCalendarView.Visible = True
        toolbar2.Visible = True
        DivAllocationView.Visible = False
        txtPeriodIncluding.Text = Today.Date
        fp_fillCalView()
        fp_EnableDisableButtons(False)
        Me.lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/allocate_-_calendar_view.htm','false')")
    End Sub

    ''' <summary>
    ''' lb_Value has no declared type, so it arrives as Object and is converted to Boolean where it
    ''' is used. The "adisabled" CSS class gives the links a disabled look alongside the real
    ''' Enabled setting.
    ''' </summary>
    Private Sub fp_EnableDisableButtons(ByVal lb_Value)
        Me.lnkDelete.Enabled = lb_Value
        Me.lnkUpdate.Enabled = lb_Value
        Me.lnkNew.Enabled = lb_Value
        Me.lnkSave.Enabled = lb_Value
        If lb_Value Then
            Me.lnkDelete.CssClass = "button light"
            Me.lnkUpdate.CssClass = "button light"
            Me.lnkNew.CssClass = "button light"
            Me.lnkSave.CssClass = "button light"
        Else
            Me.lnkDelete.CssClass = "button light adisabled"
            Me.lnkUpdate.CssClass = "button light adisabled"
            Me.lnkNew.CssClass = "button light adisabled"
            Me.lnkSave.CssClass = "button light adisabled"
        End If
    End Sub

    ''' <summary>
    ''' Restores the allocation view, hides the calendar and toolbar2, re-enables the edit buttons
    ''' and points help back to the allocation topic.
    ''' </summary>
    Private Sub lnkAllocationView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAllocationView.Click
        DivAllocationView.Visible = True
        DivCalendarView.Visible = False
        toolbar2.Visible = False
        fp_EnableDisableButtons(True)
        Me.lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Allocate.htm','false')")
    End Sub

    ''' <summary>
    ''' Relabels the calendar grid on every Load, based on the selected option. Each option is a
    ''' custom label plus ", Hours" or ", Amounts". Example: if the project label is "Job", the
    ''' option "Job, Amounts" sets column 5 to "Actual Amount". Project options show column 1 (ID)
    ''' as the first column, hide column 2 and name column 3. Employee options hide column 1, make
    ''' column 2 (name) the first column and name column 3 as title. Columns 0 and 4 are never
    ''' changed. Text that matches no case leaves the headers as they were.
    ''' </summary>
    Private Sub gridCalview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCalview.Load
        Dim fs_Options As String = Me.ddViewByCalView.SelectedItem.Text
        Select Case fs_Options
            ' VB allows Case expressions that are not constants, so each case is built from the
            ' session labels at run time.
            Case Session("gs_Project_CusLabels_0") & ", Hours"
                Me.gridCalview.Columns(5).HeaderText = "Actual Hours"
                Me.gridCalview.Columns(6).HeaderText = "Scheduled Hours"

                Me.gridCalview.Columns(1).ItemStyle.CssClass = "WELLEZA-first-Col truncateString"
                Me.gridCalview.Columns(1).HeaderStyle.CssClass = ""
                Me.gridCalview.Columns(1).FooterStyle.CssClass = ""
                Me.gridCalview.Columns(1).HeaderText = Session("gs_Project_CusLabels_0") & " ID"

                Me.gridCalview.Columns(2).HeaderStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(2).FooterStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(2).ItemStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " Name"
                Me.gridCalview.Columns(3).ItemStyle.CssClass = "truncateString"
            Case Session("gs_Project_CusLabels_0") & ", Amounts"
                Me.gridCalview.Columns(5).HeaderText = "Actual Amount"
                Me.gridCalview.Columns(6).HeaderText = "Scheduled Amount"

                Me.gridCalview.Columns(1).ItemStyle.CssClass = "WELLEZA-first-Col truncateString"
                Me.gridCalview.Columns(1).HeaderStyle.CssClass = ""
                Me.gridCalview.Columns(1).FooterStyle.CssClass = ""
                Me.gridCalview.Columns(1).HeaderText = Session("gs_Project_CusLabels_0") & " ID"

                Me.gridCalview.Columns(2).HeaderStyle.CssClass = "hiddenColumn "
                Me.gridCalview.Columns(2).FooterStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(2).ItemStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " Name"

                Me.gridCalview.Columns(3).ItemStyle.CssClass = "truncateString"
            Case Session("gs_Employee_CusLabels_0") & ", Hours"
                Me.gridCalview.Columns(5).HeaderText = "Actual Hours"
                Me.gridCalview.Columns(6).HeaderText = "Scheduled Hours"

                Me.gridCalview.Columns(2).HeaderText = Session("gs_Employee_CusLabels_0") & " Name"

                Me.gridCalview.Columns(3).HeaderText = Session("gs_Employee_CusLabels_0") & " Title"

                Me.gridCalview.Columns(1).HeaderStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(1).FooterStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(1).ItemStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(2).ItemStyle.CssClass = "WELLEZA-first-Col truncateString"
                Me.gridCalview.Columns(2).HeaderStyle.CssClass = ""
                Me.gridCalview.Columns(2).FooterStyle.CssClass = ""
            Case Session("gs_Employee_CusLabels_0") & ", Amounts"
                Me.gridCalview.Columns(5).HeaderText = "Actual Amount"
                Me.gridCalview.Columns(6).HeaderText = "Scheduled Amount"
                Me.gridCalview.Columns(2).HeaderText = Session("gs_Employee_CusLabels_0") & " Name"
                Me.gridCalview.Columns(3).HeaderText = Session("gs_Employee_CusLabels_0") & " Title"

                Me.gridCalview.Columns(1).HeaderStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(1).FooterStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(1).ItemStyle.CssClass = "hiddenColumn"
                Me.gridCalview.Columns(2).ItemStyle.CssClass = "WELLEZA-first-Col truncateString"
                Me.gridCalview.Columns(2).HeaderStyle.CssClass = ""
                Me.gridCalview.Columns(2).FooterStyle.CssClass = ""

        End Select
    End Sub

    Private Sub gridCalview_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCalview.PreRender
    End Sub

End Class
End Namespace
