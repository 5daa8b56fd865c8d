' Fills the Budget page's rate, cost, markup and tax fields from fee schedules when the user picks
' an expense group, activity group, employee group or fee schedule. It also attaches client-side
' script to controls just before rendering. The selection handlers first clear whichever of the
' employee text or employee group was not chosen. They then call fp_ActivityCode or
' fp_ExpenseCode, depending on whether gridService is visible, and end with the group lookup,
' fp_EFSExpGrp or fp_SFS_ActGrp, so fee-schedule values written last override the defaults. The
' lookups share the page fields fs_SQL, f_Reader and f_Dt and use the session connection
' "cnGlobal".
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class Budget
    Inherits BasePage

    ''' <summary>
    ''' Puts the chosen expense group's name into txtDesc and resets unit, cost, markup and the
    ''' three tax fields to defaults. If an expense fee schedule is selected, it then copies cost,
    ''' markup and tax rates from every detail row that matches the group and the employee or
    ''' employee group. Each match overwrites the last, so the last matching row in the returned
    ''' order wins. For example, if row A (employee E1, group X) and then row B (EGID G, group X)
    ''' both match, B's values stay.
    ''' </summary>
    Private Sub fp_EFSExpGrp()
        Dim lds_Estimate As DataSet
        Dim lda_Estimate As OleDbDataAdapter

        Dim otherVal1, otherVal2, otherVal3 As String
        Dim otherVal1Act, otherVal2Act, otherVal3Act As String

        Dim Tax1Rate, Tax2Rate, Tax3Rate As String

        ' With no expense group selected nothing runs, and all fields keep their current values.
        If ddXGID.SelectedValue <> "" Then
            txtExp.Text = ""
            ' Single quotes are doubled so that a value containing an apostrophe stays inside the
            ' SQL string literal.
            fs_SQL = "SELECT * FROM ExpenseGroup WHERE XGID = '" & Replace(ddXGID.SelectedValue, "'", "''") & "'"

            Try
                f_Reader = gf_ExecuteReader(fs_SQL, Session("cnGlobal"))

                ' If several rows come back, the last name wins. If none come back, txtDesc keeps
                ' its previous text. Appending "" turns a null column into an empty string.
                While f_Reader.Read()
                    txtDesc.Text = f_Reader("XGName") & ""
                End While

                ' The reader is closed before the next query runs; the Finally block closes it
                ' again, so it is also closed when an exception is thrown.
                gp_CloseReader(f_Reader)

                ' These defaults remain whenever no fee schedule is selected or no detail row
                ' matches.
                txtUnit.Text = 1
                txtCost.Text = 0
                txtMU.Text = 0
                txtTax1.Text = 0
                txtTax2.Text = 0
                txtTax3.Text = 0

                txtDone.Text = ""


                If ddEFS.SelectedValue <> "" Then
                    fs_SQL = "SELECT ExpID,ExpCost,Amount,EmployeeID,FSExpMarkup,EGID,XGID,Tax1_Rate,Tax2_Rate,Tax3_Rate FROM FeeScheduleDetailExp where FSExpID = '" & Replace(ddEFS.SelectedValue, "'", "''") & "'"
                    f_Dt = gf_GetDataTable(Session("CnGlobal"), fs_SQL, 1, 10, Session("MaximumRecords"), True)
                    Dim iTotalRecords As Integer = f_Dt.Rows.Count
                    Dim iCount As Int16
                    If iTotalRecords > 0 Then

                        iCount = 0
                        Dim existEID, existEgid, existXGID, existCost, existAmount, existMarkup, existOthLbl, otherval, ExistValEmp, ExistValEgid As String

                        ' Columns are read by position, so they must follow the SELECT list order.
                        ' Item(3) is EmployeeID and Item(6) is XGID, despite the variable names
                        ' they are stored in.
                        While iCount < iTotalRecords
                            existEID = f_Dt.Rows(iCount).Item(0).ToString().Trim
                            existCost = f_Dt.Rows(iCount).Item(1).ToString
                            existAmount = f_Dt.Rows(iCount).Item(2).ToString
                            existOthLbl = f_Dt.Rows(iCount).Item(3).ToString().Trim
                            existMarkup = f_Dt.Rows(iCount).Item(4).ToString
                            existEgid = f_Dt.Rows(iCount).Item(5).ToString().Trim
                            ExistValEgid = f_Dt.Rows(iCount).Item(6).ToString().Trim
                            Tax1Rate = f_Dt.Rows(iCount).Item(7).ToString
                            Tax2Rate = f_Dt.Rows(iCount).Item(8).ToString
                            Tax3Rate = f_Dt.Rows(iCount).Item(9).ToString

                            iCount = iCount + 1
                            ' Both alternatives require the row's XGID to equal the selected
                            ' expense group and to be non-empty. The first also needs the row's
                            ' employee ID to equal the trimmed txtEmp; the second needs its EGID
                            ' to equal the selected employee group. Empty row values never match,
                            ' so a blank txtEmp cannot match rows that have no employee.
                            If (existOthLbl = txtEmp.Text.Trim And existOthLbl <> "" And (ExistValEgid = ddXGID.SelectedValue And ExistValEgid <> "")) Or (existEgid = ddEmpGroupId.SelectedValue And existEgid <> "" And (ExistValEgid = ddXGID.SelectedValue And ExistValEgid <> "")) Then
                                txtCost.Text = existCost
                                txtMU.Text = existMarkup
                                txtTax1.Text = Tax1Rate
                                txtTax2.Text = Tax2Rate
                                txtTax3.Text = Tax3Rate
                            End If
                        End While
                    End If


                    txtUnit.Text = 1

                    txtDone.Text = ""

                End If

            Catch ex As Exception
                ' The exception is logged and swallowed; fields keep whatever values were set
                ' before the failure.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(f_Reader)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Re-runs the expense group lookup for the newly chosen group against the current fee schedule
    ''' and employee.
    ''' </summary>
    Protected Sub ddXGID_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddXGID.SelectedIndexChanged

        fp_EFSExpGrp()

    End Sub

    ''' <summary>
    ''' Choosing a group clears the employee text, so later lookups match on the group alone. In
    ''' service mode (gridService visible) rate, cost rate and hours are zeroed before the activity
    ''' code refresh; otherwise the expense code refresh runs. The group lookups are not re-run
    ''' here.
    ''' </summary>
    Protected Sub ddEmpGroupId_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddEmpGroupId.SelectedIndexChanged

        If ddEmpGroupId.SelectedValue <> "" Then
            txtEmp.Text = ""

            If gridService.Visible Then
                txtRate.Text = 0
                TxtCostRate.Text = 0
                txtHrs.Text = 0
                fp_ActivityCode()
            Else
                fp_ExpenseCode()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the chosen activity group's description into txtDesc, then scans the service fee
    ''' schedule's rows in PriorityNumber order. A row matching the employee or employee group plus
    ''' the activity group sets the rates directly. Otherwise, for rows without an employee, the
    ''' typed employee's membership in the row's EGID is checked, and the priority of the first such
    ''' member row is remembered. Example: rows with priority 1 (G1, AGID A) and priority 2 (G2,
    ''' AGID A), employee in both: firstPriority becomes "1", so only row 1's rates apply.
    ''' </summary>
    Private Sub fp_SFS_ActGrp()
        Dim lds_Estimate As DataSet
        Dim lda_Estimate As OleDbDataAdapter
        Dim iTotalRecords As Integer
        Dim iCount As Int16
        Dim existValActid, existActId, existEmpid, existEgid, existPriority, firstPriority, existValEmp, existValEgid, existValActGrpID, otherVal1Act, otherVal2Act, otherVal3Act As String
        Dim existRate, existCostRate As String

        Dim isEmployee As String
        Dim isEmployeeGroup As String

        ' With no activity group selected nothing runs and the fields are left unchanged.
        If ddAGID.SelectedValue <> "" Then
            txtact.Text = ""
            fs_SQL = "SELECT * FROM ActivityGroup WHERE AGID = '" & Replace(ddAGID.SelectedValue, "'", "''") & "'"
            Try
                f_Reader = gf_ExecuteReader(fs_SQL, Session("cnGlobal"))

                While f_Reader.Read()

                    txtDesc.Text = f_Reader("AGDesc") & ""

                End While
                gp_CloseReader(f_Reader)

                If ddSFS.SelectedValue <> "" Then
                    ' The ORDER BY matters: firstPriority is taken from the first member-group row
                    ' met, so the row with the lowest priority value defines which group's rates
                    ' apply.
                    fs_SQL = "Select ActivityID,FSBillRate,EmployeeID,EGID,AGID,FSCostRate,PriorityNumber from FeeScheduleDetail where FSID = '" & Replace(ddSFS.SelectedValue, "'", "''") & "' order by PriorityNumber"
                    f_Dt = gf_GetDataTable(Session("cnGlobal"), fs_SQL, 1, 10, Session("MaximumRecords"), True)
                    iTotalRecords = f_Dt.Rows.Count
                    If iTotalRecords > 0 Then
                        iCount = 0
                        While iCount < iTotalRecords ' used the while loop because the DB can have multiple combinations for the Emp, EGID and ActivityGroup but only one Actid

                            ' Columns are read by position and must follow the SELECT list: 0
                            ' ActivityID, 1 FSBillRate, 2 EmployeeID, 3 EGID, 4 AGID, 5
                            ' FSCostRate, 6 PriorityNumber.
                            existValActid = f_Dt.Rows(iCount).Item(0).ToString().Trim
                            existRate = f_Dt.Rows(iCount).Item(1).ToString
                            existValEmp = f_Dt.Rows(iCount).Item(2).ToString().Trim
                            existValEgid = f_Dt.Rows(iCount).Item(3).ToString().Trim
                            existValActGrpID = f_Dt.Rows(iCount).Item(4).ToString().Trim

                            existCostRate = f_Dt.Rows(iCount).Item(5).ToString
                            existPriority = f_Dt.Rows(iCount).Item(6).ToString
                            iCount = iCount + 1

                            ' Direct match: the row names the typed employee or the selected
                            ' employee group, and its AGID equals the selected activity group.
                            ' Empty row values never match.
                            If (existValEmp = txtEmp.Text.Trim And existValEmp <> "" And (existValActGrpID = ddAGID.SelectedValue And existValActGrpID <> "")) Or (existValEgid = ddEmpGroupId.SelectedValue And existValEgid <> "" And (existValActGrpID = ddAGID.SelectedValue And existValActGrpID <> "")) Then
                                ' Hours are reset and the row's bill and cost rates are shown. A
                                ' later direct match overwrites these values.
                                txtHrs.Text = 0
                                txtRate.Text = existRate
                                TxtCostRate.Text = existCostRate
                            Else
                                If txtEmp.Text.Trim <> "" And ddAGID.SelectedValue <> "" Then
                                    ' Rows that name a specific employee and did not match
                                    ' directly are not used in the group fallback.
                                    If existValEmp = "" Then
                                        'Emp not exist then check with EGID
                                        If CDbl(gf_ExecuteQueryScalar("Select count(*) from EmployeeGroupDetail where EGID= '" & Replace(existValEgid, "'", "''") & "' and EmployeeID='" & Replace(txtEmp.Text.Trim, "'", "''") & "'", Session("cnGlobal"))) > 0 Then
                                            isEmployeeGroup = True
                                            ' firstPriority is set by the first membership hit
                                            ' whatever that row's AGID is. A later row with a
                                            ' matching AGID but a different priority is therefore
                                            ' not applied.
                                            If firstPriority = "" Then
                                                firstPriority = existPriority
                                            End If
                                        Else
                                            isEmployeeGroup = False
                                        End If

                                        If existValEmp = txtEmp.Text.Trim Then
                                            isEmployee = True
                                        Else
                                            isEmployee = False
                                        End If

                                    End If
                                    ' In this branch txtEmp is non-empty, so IIf evaluates to
                                    ' isEmployeeGroup.
                                    If IIf(txtEmp.Text.Trim = "", isEmployee, isEmployeeGroup) And (existValActGrpID = ddAGID.SelectedValue And existValActGrpID <> "") Then
                                        If isEmployeeGroup = True Then
                                            ' Only rows carrying the remembered priority supply
                                            ' rates; if several share it, the last one wins.
                                            If firstPriority <> "" AndAlso firstPriority = existPriority Then
                                                txtRate.Text = existRate
                                                TxtCostRate.Text = existCostRate
                                            End If
                                        End If

                                    End If
                                End If

                            End If

                        End While
                    End If
                End If

            Catch ex As Exception
                ' Errors are logged and swallowed, leaving the fields at their last assigned
                ' values.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(f_Reader)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Re-runs the activity group lookup for the new selection.
    ''' </summary>
    Protected Sub ddAGID_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddAGID.SelectedIndexChanged

        fp_SFS_ActGrp()

    End Sub

    ''' <summary>
    ''' Runs after the postback event handlers, so the attributes and visibility set here reflect
    ''' the state those handlers left.
    ''' </summary>
    Protected Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim lds_Estimate As DataSet
        Dim lda_Estimate As OleDbDataAdapter
        Dim flag As Integer
        Dim strTmp As String

        ' Typing in these boxes fills the lstMatch suggestion list through GetItemsBudget; browser
        ' autocomplete is turned off so its own list does not cover the suggestions.
        txtEmp.Attributes.Add("onkeyup", "javascript:GetItemsBudget(this,'lstMatch',event)")
        txtEmp.Attributes.Add("autocomplete", "off")
        txtact.Attributes.Add("onkeyup", "javascript:GetItemsBudget(this,'lstMatch',event)")
        txtact.Attributes.Add("autocomplete", "off")
        txtExp.Attributes.Add("onkeyup", "javascript:GetItemsBudget(this,'lstMatch',event)")
        txtExp.Attributes.Add("autocomplete", "off")

        txtCreatedby.Attributes.Add("onkeyup", "javascript:GetItemsBudget(this,'lstMatch',event)")
        txtCreatedby.Attributes.Add("autocomplete", "off")
        txtCreatedby.Attributes.Add("onblur", "javascript:hideListboxBudg('lstMatch','txtCreatedby')")
        lstEmp.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&showConsultants=True&flts=False','divFullList','txtCreatedby');return false;")

        ' The vendor checkbox decides whether the employee full list is requested with
        ' showConsultants True or False.
        If chkShowVendors.Checked = True Then
            lnkEmpList.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&showConsultants=True&flts=False','divFullList','txtEmp',true);return false;")
            lstEmp.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&showConsultants=True&flts=False','divFullList','txtCreatedby');return false;")
        Else
            lnkEmpList.Attributes.Add("onclick", "javascript:GetFullList('txtBx=1&ReqObj=0&showConsultants=False&flts=False','divFullList','txtEmp',true);return false;")
        End If

        ' The full-list links set the hidden field Hidden2 to 1. The onfocus handlers below then
        ' post back the textbox while Hidden2 is 1, so a value picked from the list is processed
        ' on the server.
        lnkactList.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=3&ReqObj=&CRul=True&flts=False&SkipEmployeeControl=" & Session("giBudget_SkipEmployeeControl") & "','divFullList','txtact');document.getElementById('Hidden2').value=1;return false;")
        lnkExpList.Attributes.Add("onclick", "javascript:GetFullList('frm=tc1&txtBx=4&ReqObj=&CRul=True&flts=false&SkipEmployeeControl=" & Session("giBudget_SkipEmployeeControl") & "','divFullList','txtExp');document.getElementById('Hidden2').value=1;return false;")
        txtact.Attributes.Add("onfocus", "if( document.getElementById('Hidden2').value==1) __doPostBack('txtact','');")
        txtExp.Attributes.Add("onfocus", "if( document.getElementById('Hidden2').value==1) __doPostBack('txtExp','');")
        txtEmp.Attributes.Add("onfocus", "if( document.getElementById('Hidden2').value==1) __doPostBack('txtEmp','');")

        txtEmp.Attributes.Add("onblur", "javascript:hideListboxBudg('lstMatch','txtEmp')")
        txtact.Attributes.Add("onblur", "javascript:hideListboxBudg('lstMatch','txtact')")
        txtExp.Attributes.Add("onblur", "javascript:hideListboxBudg('lstMatch','txtExp')")

        ' Opens the NewBudget popup carrying the creator and both fee schedule IDs. Each value
        ' passes through fp_QueryValueForScript before being embedded.
        If Session("AllowAddNew_Budget") = True Then
            lnkNew.Attributes.Add("href", "JavaScript:var Nwnd= window.open('../Budget/NewBudget.aspx?CreatedBy=" & fp_QueryValueForScript(txtCreatedby.Text) & "&SfsID=" & fp_QueryValueForScript(ddSFS.SelectedValue) & "&EfsID=" & fp_QueryValueForScript(ddEFS.SelectedValue) & "','AddNewBudget','status=0,top=300,left=250,toolbar=0,height=230,scrollbars=0,resizable=0,width=460');Nwnd.focus();")
        Else
            lnkNew.Attributes.Remove("href)")
        End If


        ' Invoice and assign links work only for Active budgets; assign also needs the permission
        ' flag held in ViewState.
        If ddStatus.SelectedValue.Trim = "Active" Then
            lnkInvoice.Enabled = True
            lnkAssign.Enabled = Me.ViewState("AllowAssigntoProjects_Budget")
            lnkInvoice.Attributes.Add("href", "JavaScript:var Nwnd= window.open('../Billing/ManualInvoice.aspx?BudgetID=" & ddBudgetId.SelectedValue.Trim & "&BgtCalledFrm=Estimate','CreateInvoice','status=0,top=100,left=50,toolbar=0,scrollbars=1,resizable=1,width=900');Nwnd.focus();")
            If lnkAssign.Enabled = True Then
                lnkAssign.Attributes.Add("onclick", "goToAssign(); return false")
            End If
        Else
            lnkInvoice.Enabled = False
            lnkAssign.Enabled = False
        End If

        lnkbtnshowEst.Attributes.Add("href", "javascript:OpenPageFrmBudget('../Estimate/Estimate.aspx?EstCalledFrm=Budget','Estimate')")

        ' The delete confirmation is attached only when a budget exists and uses the session's
        ' custom label in its message.
        If ddBudgetId.Items.Count > 0 Then
            lnkDeleteBudget.Attributes.Add("onclick", "javascript:if(document.getElementById('lnkDeleteBudget').disabled==true){return false;} else{ return confirm('Are you sure you want to delete this " & Session("Budget_CustomLabel") & "?');}")
        Else
            lnkDeleteBudget.Attributes.Remove("onclick")
        End If

        ' Blurring a tax box recalculates the total only in expense modes. Activity modes remove
        ' that handler, and any other mode leaves the attributes unchanged.
        If Session("BudgetMode") = "New Expense" Or Session("BudgetMode") = "Edit Expense" Then
            txtTax1.Attributes.Add("onblur", "javascript:totalcost()")
            txtTax2.Attributes.Add("onblur", "javascript:totalcost()")
            txtTax3.Attributes.Add("onblur", "javascript:totalcost()")
        ElseIf Session("BudgetMode") = "New Activity" Or Session("BudgetMode") = "Edit Activity" Then
            txtTax1.Attributes.Remove("onblur")
            txtTax2.Attributes.Remove("onblur")
            txtTax3.Attributes.Remove("onblur")
        End If

        txtTax1.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtTax2.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtTax3.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

        ' With no budgets loaded, new expense and activity lines cannot be added.
        If ddBudgetId.Items.Count < 1 Then
            lnkAddNewExpPnlEdit.Enabled = False
            lnkAddNewActPnlEdit.Enabled = False
        End If

        ' Disabled save and update buttons are hidden rather than shown greyed out.
        lnkSave.Visible = lnkSave.Enabled
        lnkUpdate.Visible = lnkUpdate.Enabled

        If pnlEditPanel.Style("display").ToString.ToLower() = "block" Then
            lnkAddNewExpPnlEdit.Visible = False
            lnkAddNewActPnlEdit.Visible = False
        End If

        ' Cancel is shown only while update is hidden, and in that case the total summary panel is
        ' disabled.
        If lnkUpdate.Visible = True Then
            lnkCancel.Visible = False
        Else
            lnkCancel.Visible = True
            pnlTotalSummary.Enabled = False
        End If

        objCustomUIBudget.CreateCustomList(False)

        If Session("BudgetMode") = "New Expense" Or Session("BudgetMode") = "Edit Expense" Then
            objCustomUIBudget.RenderCustomFields("Expense")
        Else
            objCustomUIBudget.RenderCustomFields("")
        End If

        ' Session values are mirrored into ViewState so that they travel with the page across
        ' postbacks.
        Me.ViewState("BudgetMode") = Session("BudgetMode")

        Me.ViewState("ls_BudgServSql") = Session("ls_BudgServSql")
        Me.ViewState("fs_BudgServOrderBy") = Session("fs_BudgServOrderBy")
        Me.ViewState("BudgGridServ_LastSortField") = Session("BudgGridServ_LastSortField")

        Me.ViewState("fs_BudgExpOrderBy") = Session("fs_BudgExpOrderBy")
        Me.ViewState("ls_BudgExpSql") = Session("ls_BudgExpSql")
        Me.ViewState("BudgGridExp_LastSortField") = Session("BudgGridExp_LastSortField")
        Me.ViewState("chkApproveChkd") = Session("chkApproveChkd")

        ' Controls are disabled only when the page is opened from a project with pType=Main.
        If Request.QueryString("ProjectToBudget") IsNot Nothing AndAlso Request.QueryString("ProjectToBudget") = "true" Then
            If Request.QueryString("pType") IsNot Nothing AndAlso Request.QueryString("pType") = "Main" Then
                DisableCntrlsForMain()
            End If
        End If

        ' Both grids' Other1 to Other3 columns take their header labels from the BudgetActivity
        ' custom labels.
        fp_AssignHeaderCustomLbls("Other1", Me.ViewState("BudgetActivity_CustomLabel_Other1"), True)
        fp_AssignHeaderCustomLbls("Other2", Me.ViewState("BudgetActivity_CustomLabel_Other2"), True)
        fp_AssignHeaderCustomLbls("Other3", Me.ViewState("BudgetActivity_CustomLabel_Other3"), True)
        fp_AssignHeaderCustomLbls("Other1", Me.ViewState("BudgetActivity_CustomLabel_Other1"), False)
        fp_AssignHeaderCustomLbls("Other2", Me.ViewState("BudgetActivity_CustomLabel_Other2"), False)
        fp_AssignHeaderCustomLbls("Other3", Me.ViewState("BudgetActivity_CustomLabel_Other3"), False)

        ' On first load the service view is shown by invoking its click handler with null
        ' arguments.
        If IsPostBack = False Then
            btnService_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The value is URL-encoded first and then escaped for a single-quoted JavaScript string,
    ''' because it is placed in a query string inside script in an href. Null becomes empty, and for
    ''' example "A&amp;B" becomes "A%26B", so &amp; cannot start a new parameter.
    ''' </summary>
    Private Shared Function fp_QueryValueForScript(ByVal value As String) As String
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(If(value, "")))
    End Function

    ''' <summary>
    ''' Finds the bound column named fieldName in the service or expense grid and sets its header
    ''' text and CSS classes. The class list is the label joined to the grid name plus shared
    ''' classes. For example, label "Mileage" on the service grid gives "MileagegridService
    ''' AllColumnsgridService alignright hiddenColumn". A label containing spaces produces extra
    ''' class names.
    ''' </summary>
    Public Sub fp_AssignHeaderCustomLbls(ByVal fieldName As String, ByVal custLbl As String, Optional ByVal isServiceGrid As Boolean = True)
        Dim cssClass As String
        Dim targetColumn As DataGridColumn = Nothing
        cssClass = ""
        If (isServiceGrid = True) Then
            targetColumn = gridService.Columns(GetDataGridBoundColumnIndexByName(gridService, fieldName))
            cssClass = custLbl & "gridService"
            cssClass = cssClass & " " & "AllColumnsgridService alignright hiddenColumn"
        Else
            targetColumn = GridExpense.Columns(GetDataGridBoundColumnIndexByName(GridExpense, fieldName))
            cssClass = custLbl & "GridExpense"
            cssClass = cssClass & " " & "AllColumnsGridExpense alignright hiddenColumn"
        End If

        targetColumn.HeaderText = custLbl
        targetColumn.HeaderStyle.CssClass = cssClass
        targetColumn.ItemStyle.CssClass = cssClass
        targetColumn.FooterStyle.CssClass = cssClass
    End Sub

    ''' <summary>
    ''' When an employee is typed, the group selection is cleared. In service mode the employee's
    ''' own bill and cost rates are loaded as defaults and hours are zeroed, then the activity code
    ''' refresh runs; otherwise the expense code refresh runs. The expense group lookup runs last,
    ''' so fee-schedule values override these defaults.
    ''' </summary>
    Protected Sub ddEFS_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddEFS.SelectedIndexChanged
        If txtEmp.Text <> "" Then
            ' The list must contain an item whose value is empty; a DropDownList throws when
            ' SelectedValue names a value it lacks.
            ddEmpGroupId.SelectedValue = ""
            Try
                If gridService.Visible Then
                    fs_SQL = "SELECT * FROM Employee WHERE EmployeeID = '" & Replace(txtEmp.Text.Trim, "'", "''") & "'"
                    f_Reader = gf_ExecuteReader(fs_SQL, Session("cnGlobal"))
                    While f_Reader.Read()
                        txtRate.Text = f_Reader("EmpBillRate") & ""
                        TxtCostRate.Text = f_Reader("EmpCostRate") & ""
                    End While
                    txtHrs.Text = 0
                    gp_CloseReader(f_Reader)
                    fp_ActivityCode()
                Else
                    fp_ExpenseCode()
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(f_Reader)
            End Try

        End If

        ' Because the first block clears the group, this runs only when txtEmp was empty on entry.
        If ddEmpGroupId.SelectedValue <> "" Then
            txtEmp.Text = ""
            fp_ExpenseCode()
        End If

        fp_EFSExpGrp()
    End Sub

    ''' <summary>
    ''' Mirrors the expense fee schedule handler for service rates. The group branch zeroes rates
    ''' and hours before the activity code refresh, and the activity group lookup runs last so it
    ''' can override.
    ''' </summary>
    Protected Sub ddSFS_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddSFS.SelectedIndexChanged
        If txtEmp.Text <> "" Then
            ddEmpGroupId.SelectedValue = ""
            Try
                If gridService.Visible Then
                    fs_SQL = "SELECT * FROM Employee WHERE EmployeeID = '" & Replace(txtEmp.Text.Trim, "'", "''") & "'"
                    f_Reader = gf_ExecuteReader(fs_SQL, Session("cnGlobal"))
                    While f_Reader.Read()
                        txtRate.Text = f_Reader("EmpBillRate") & ""
                        TxtCostRate.Text = f_Reader("EmpCostRate") & ""
                    End While
                    txtHrs.Text = 0
                    gp_CloseReader(f_Reader)
                    fp_ActivityCode()
                Else
                    fp_ExpenseCode()
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(f_Reader)
            End Try
        End If

        If ddEmpGroupId.SelectedValue <> "" Then
            txtEmp.Text = ""
            txtRate.Text = 0
            TxtCostRate.Text = 0
            txtHrs.Text = 0
            fp_ActivityCode()
        End If

        fp_SFS_ActGrp()
    End Sub

    Protected Sub chkGetRatesFromActivity_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkGetRatesFromActivity.CheckedChanged
        fp_ActivityCode()
    End Sub

    ''' <summary>
    ''' Reloads the combo lists first, then the budget details for the current selection.
    ''' </summary>
    Protected Sub ChkApprovedOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkApprovedOnly.CheckedChanged
        fp_FillCombos()
        fp_SelectBudgetDetails()
    End Sub

    ''' <summary>
    ''' Toggles the memo panel and switches the link text between the (+) and (-) captions.
    ''' </summary>
    Protected Sub lnkCancel0_Click(sender As Object, e As EventArgs) Handles lnkCancel0.Click
        gp_HandleCollapsible_Panel(lnkCancel0, Panel8, "(+) Memo", "(-) Memo")

    End Sub

    Protected Sub lnkShowCustomFields_Click(sender As Object, e As EventArgs) Handles lnkShowCustomFields.Click
        gp_HandleCollapsible_Panel(lnkShowCustomFields, PanelCustomFields22, "(+) Custom Fields", "(-) Custom Fields")
    End Sub

End Class
