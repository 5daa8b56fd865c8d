' Code-behind for the expense log page that reacts when the view-by dropdown changes. It relabels
' and clears the two lookup boxes and the expense box for the chosen mode. It then loads the
' current IDs, user filters, a record cap and security flags from session into obj_GetDataTable.
' It reloads six lookup tables into session under the AJAX keys and clears the stored last-AJAX
' request values. Control attributes are applied last, after the labels and tables are in place.
Imports BQBusinessLayer.BQTimeExpense
Imports BQBusinessLayer.BQExpense
Imports BQBusinessLayer.BQEmployees
Imports BQBusinessLayer.BQProjects
Imports BQBusinessLayer.BQDBbase
Imports BQBusinessLayer.BQTimeLock
Imports System.Web.UI
Imports System.Math
Imports System.Data.SqlClient
Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

    ''' <summary>
    ''' Index 0 views by employee, index 1 by project and index 2 by vendor, judging by the labels
    ''' each branch sets.
    ''' </summary>
    Private Sub cmbViewBy_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbViewBy.SelectedIndexChanged
        'Clear expense log values
        txtEmpProj.Text = String.Empty
        txtEmpProj2.Text = String.Empty
        txtExpense.Text = String.Empty

        If cmbViewBy.SelectedIndex = 0 Then
            'By Employee
            lblEmpProj.Text = Session("gs_Employee_CusLabels_0") & ":"
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            Session("ViewBy") = Session("gs_Employee_CusLabels_0")
        ElseIf cmbViewBy.SelectedIndex = 1 Then
            lblEmpProj.Text = Session("gs_Project_CusLabels_0") & ":"
            ' In project mode the second box takes either an employee or a vendor, so its label
            ' joins both custom labels with a slash.
            lblEmpProj2.Text = Session("gs_Employee_CusLabels_0") & "/" & Session("VNDRCustonLabel") & ":"
            ' Only project mode enables the expense box; the other branches leave its Enabled
            ' state as it was.
            txtExpense.Enabled = True
            Session("ViewBy") = Session("gs_Project_CusLabels_0")
            ' Only this branch hides the match-by-name checkbox, and no branch here shows it
            ' again.
            chkMatchByName.Visible = False
        ElseIf cmbViewBy.SelectedIndex = 2 Then
            lblEmpProj.Text = Session("VNDRCustonLabel") & ":"
            lblEmpProj2.Text = Session("gs_Project_CusLabels_0") & ":"
            ' Vendor mode stores the employee label as ViewBy, the same value as employee mode.
            Session("ViewBy") = Session("gs_Employee_CusLabels_0")
        End If

        fp_Refresh(0)
        ' In modes 0 and 2 the first box holds the employee or vendor ID and the second the
        ' project ID; mode 1 swaps them.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj2.Text
        Else
            obj_GetDataTable.CurrentEmployeeID = txtEmpProj2.Text
            obj_GetDataTable.CurrentProjectID = txtEmpProj.Text
        End If
        obj_GetDataTable.CurrentUserLoggedIn = CStr(Session("gs_UserID"))
        obj_GetDataTable.EmpFilter = CStr(Session("gs_EmpFilter"))
        obj_GetDataTable.FiltersONOFF = chkFilters.Checked
        ' Project rows display the ID and name joined by " |. ", so project P100 named Main shows
        ' as "P100 |. Main".
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        If Not Session("MaximumRecords") Is Nothing Then
            obj_GetDataTable.MaximumRecords = CInt(Session("MaximumRecords"))
        Else
            ' A cap of 1000 records applies when no MaximumRecords value is in session.
            obj_GetDataTable.MaximumRecords = 1000
        End If

        ' Project control defaults to on and is only looked up in the database when the project
        ' box for the current mode is non-empty.
        Session("UseProjectCtrl") = True
        If cmbViewBy.SelectedIndex = 1 Then
            If txtEmpProj.Text <> "" Then
                Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(txtEmpProj.Text.Trim, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            End If
        Else
            If txtEmpProj2.Text <> "" Then
                Session("UseProjectCtrl") = mdlTimeExpense.gf_IsProjectControlON(txtEmpProj2.Text.Trim, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            End If
        End If

        obj_GetDataTable.ProjectControl = CBool(Session("UseProjectCtrl"))
        obj_GetDataTable.SkipEmployeeControl = CBool(Session("giEL_SkipEmployeeControl"))
        obj_GetDataTable.ProjectControlOnEmployeeControl = CBool(Session("giEL_ApplyPConEC"))
        obj_GetDataTable.GetAllEmployeeData = CBool(Session("giELReadAllEmpData"))
        obj_GetDataTable.EmployeeManagerSecurity = CBool(Session("gi_ELAllow_RUD_EmpMNGR"))
        obj_GetDataTable.ProjectManagerSecurity = CBool(Session("gi_ELAllow_RUD_ProjMgrOnly"))

        ' The EmpVen table and the first Projects table get the view-mode index, so their rows
        ' depend on the mode; the other four calls pass 999.
        Session("ExpEmpVenTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", cmbViewBy.SelectedIndex, True)
        Session("ExpEmployeeTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
        Session("ExpVendorTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
        Session("ExpProjectTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", cmbViewBy.SelectedIndex, True)
        Session("ExpenseTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999, True)
        Session("ExpProjectNameTableAJAX") = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "ByProjectName", 999, True)

        ' These session values are cleared after the tables have been reloaded.
        Session("LastAjaxSenderID") = Nothing
        Session("LastAjaxEmployeeID") = Nothing
        Session("LastAjaxProjectID") = Nothing
        Session("LastAjaxFilterOn") = Nothing
        Session("LastAjaxExpenseID") = Nothing

        fp_ControlAttributes()
    End Sub 'cmbViewBy_SelectedIndexChanged

End Class
