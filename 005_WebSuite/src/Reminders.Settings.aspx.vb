' Manages the Reminders page's per-user reminder settings and handles its refresh and delete
' actions. fp_fillSettingsContents builds a table of the reminder categories the user may see,
' reads each category's stored on/off value through gf_GetUserRegistry under ls_Name, caches the
' table in Session("dtSettings") and binds it to gridSettings. lnkSaveSettings_Click writes each
' grid row's checkbox back through gf_SetUserRegistry, keyed by the row's first cell, then calls
' the fill routine again. Refresh picks between the removed-reminder list and the full reminder
' list from session flags, and delete checks a session permission before removing the clicked row.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports System.Math
Imports BusinessObjects
#End Region

Partial Class Reminders
    Inherits BasePage

#Region "Reminder Setting"

#End Region

#Region "Procedure fp_fillSettingsContents"
    ''' <summary>
    ''' Builds one row per reminder category the current user is allowed to see, with the category
    ''' key, a display label and the stored Remind flag, then binds the rows to gridSettings.
    ''' </summary>
    Private Sub fp_fillSettingsContents()
#Region "Variable Declaration"
        Dim ldt_Reminders As DataTable
        Dim lb_ShowModule As Boolean
#End Region
        Try
            ' Rows.Add fills these columns by position, so the value order in every Add call must
            ' match the column order here: key, label, flag.
            ldt_Reminders = New DataTable()
            'define table header.
            ldt_Reminders.Columns.Add("ReminderType", Type.GetType("System.String"))
            ldt_Reminders.Columns.Add("ReminderName", Type.GetType("System.String"))
            ldt_Reminders.Columns.Add("Remind", Type.GetType("System.Boolean"))

            ' lb_ShowModule set to False lifts every module check below, so every category row is
            ' added. When security is off or the user ID is SUPERVISOR in any letter case, all
            ' rows appear.
            lb_ShowModule = True
            ' When security is on and the user is, say, "jsmith", lb_ShowModule stays True, and
            ' each row then needs both gf_GetSingleSecuritySetting for its module and the matching
            ' MainSecurity session flag. A missing gs_UserID makes ToString throw, so control goes
            ' to the Catch and nothing is bound.
            If Session("gb_SecurityOn") = False OrElse Session("gs_UserID").ToString().ToUpper() = "SUPERVISOR" Then
                lb_ShowModule = False
            End If

            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Employee, 0) And Session("MainSecurity_EMPLOYEE") = True)) Then
                ldt_Reminders.Rows.Add("Employee", Session("gs_Employee_CusLabels_0") & " Reminders", gf_GetUserRegistry(ls_Name, "Employee", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Vendor, 0) And Session("MainSecurity_Vendor") = True)) Then
                ldt_Reminders.Rows.Add("Vendor", Session("VNDRCustonLabel") & " Reminders", gf_GetUserRegistry(ls_Name, "Vendor", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Project, 0) And Session("MainSecurity_PROJECT") = True)) Then
                ldt_Reminders.Rows.Add("Project", Session("gs_Project_CusLabels_0") & " Reminders", gf_GetUserRegistry(ls_Name, "Project", True))
            End If
            ' Important Dates uses the same Employee gate as the Employee row, so the two rows
            ' appear together or not at all.
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Employee, 0) And Session("MainSecurity_EMPLOYEE") = True)) Then
                ldt_Reminders.Rows.Add("Important Dates", Session("gs_Employee_CusLabels_0") & " Important Dates", gf_GetUserRegistry(ls_Name, "Important Dates", True))
            End If
            ' The InvoiceReview gate here also controls the IR row further down, so Invoice and IR
            ' are shown or hidden together.
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 0) And Session("MainSecurity_IR") = True)) Then
                ldt_Reminders.Rows.Add("Invoice", "Unposted Invoices", gf_GetUserRegistry(ls_Name, "Invoice", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 0) And Session("MainSecurity_BR") = True)) Then
                ldt_Reminders.Rows.Add("Billing", "Billing Reminders", gf_GetUserRegistry(ls_Name, "Billing", True))
            End If
            ' One module right can add several rows: Time Entry adds two, Expense Log two and To
            ' Do Tasks five.
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 0) And Session("MainSecurity_TC") = True)) Then
                ldt_Reminders.Rows.Add("TimeEntry", "Time Entry Reminders", gf_GetUserRegistry(ls_Name, "TimeEntry", True))
                ldt_Reminders.Rows.Add("UnSubmittedTimeEntry", "Time Entry Un-Submitted Reminders", gf_GetUserRegistry(ls_Name, "UnSubmittedTimeEntry", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 0) And Session("MainSecurity_EL") = True)) Then
                ldt_Reminders.Rows.Add("ExpenseLog", "Expense Entry Reminder", gf_GetUserRegistry(ls_Name, "ExpenseLog", True))
                ldt_Reminders.Rows.Add("UnSubmittedExpenseLog", "Expense Entry Un-Submitted Reminder", gf_GetUserRegistry(ls_Name, "UnSubmittedExpenseLog", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 0) And Session("MainSecurity_IR") = True)) Then
                ldt_Reminders.Rows.Add("IR", "Invoice Entry Reminder", gf_GetUserRegistry(ls_Name, "IR", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.PurchaseOrder, 0) And Session("MainSecurity_PurchaseOrder") = True)) Then
                ldt_Reminders.Rows.Add("PO", Session("PurchaseOrder_CustomLabel") & " Entry Reminder", gf_GetUserRegistry(ls_Name, "PO", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.VendorBill, 0) And Session("MainSecurity_VendorBill") = True)) Then
                ldt_Reminders.Rows.Add("VB", Session("VNDRCustonLabel") & " Bill Entry Reminder", gf_GetUserRegistry(ls_Name, "VB", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.PersonalTimeOff, 0) And Session("MainSecurity_PTO") = True)) Then
                ldt_Reminders.Rows.Add("PTO", "PTO request Reminder", gf_GetUserRegistry(ls_Name, "PTO", True))
            End If
            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, 0) And Session("MainSecurity_ToDoTask") = True)) Then
                ldt_Reminders.Rows.Add("ToDoTasks_MyTasks", "To Do Tasks (My tasks)", gf_GetUserRegistry(ls_Name, "ToDoTasks_MyTasks", True))
                ldt_Reminders.Rows.Add("ToDoTasks_AssignedToMe", "To Do Tasks (Assigned to me)", gf_GetUserRegistry(ls_Name, "ToDoTasks_AssignedToMe", True))
                ldt_Reminders.Rows.Add("ToDoTasks_Late_MyTasks", "Late To Do Tasks (My tasks)", gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_MyTasks", True))
                ldt_Reminders.Rows.Add("ToDoTasks_Late_Assigned_To_Me", "Late To Do Tasks (Assigned to me)", gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_Assigned_To_Me", True))
                ldt_Reminders.Rows.Add("ToDoTasks_Late_Projects_I_Manage", "Late To Do Tasks (Projects I Manage)", gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_Projects_I_Manage", True))
            End If

            ' Past Due bills use their own rule. Evaluation mode or an AP license shows the row on
            ' its own, and so does an empty Mode with the Enterprise flavor. Only the HOST
            ' Enterprise case also needs the VendorBill right. For example, Mode "HOST",
            ' Enterprise, security on, no VendorBill right, no license and not in evaluation mode
            ' means the row is left out.
            If (Session("InEvalMode") = True Or Session("gb_HasAPLicense") = True) Or (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" _
                                                                                AndAlso (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.VendorBill, 0) And Session("MainSecurity_VendorBill") = True))) Then
                ldt_Reminders.Rows.Add("PastDueVendorBills", "Past Due " & Session("VNDRCustonLabel") & " Bills", gf_GetUserRegistry(ls_Name, "PastDueVendorBills", True))
            End If

            If (lb_ShowModule = False OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Project, 0) And Session("MainSecurity_PROJECT") = True)) Then
                ldt_Reminders.Rows.Add("MinimumRetainer", "Minimum Retainer Reminder", gf_GetUserRegistry(ls_Name, "MinimumRetainer", True))
            End If

            ' The finished table is kept in session so that later requests can reach the same rows
            ' without rebuilding them.
            Session("dtSettings") = ldt_Reminders
            fp_BindGrid(ldt_Reminders, gridSettings, "")
        Catch Ex As Exception
            ' Errors are logged and not rethrown, so on failure the grid keeps whatever it showed
            ' before.
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Sub
#End Region

#Region "Procedure lnkSaveSettings_Click"
    ''' <summary>
    ''' Saves each category's checkbox state as the user's Remind setting, then reloads the grid
    ''' from the stored values.
    ''' </summary>
    Private Sub lnkSaveSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSaveSettings.Click
#Region "Variable Declaration"
        Dim li_Index As Integer
#End Region
        Try
            ' The first cell's text is the registry key, so that cell must carry the ReminderType
            ' value written by fp_fillSettingsContents. Each row is saved on its own, so an error
            ' partway through keeps the rows already written.
            For li_Index = 0 To gridSettings.Items.Count - 1
                gf_SetUserRegistry(ls_Name, gridSettings.Items(li_Index).Cells(0).Text, CType(gridSettings.Items(li_Index).FindControl("chkRemindMe"), CheckBox).Checked)
            Next

            ' Rebuilding from the registry confirms what was stored and refreshes
            ' Session("dtSettings") along with the grid.
            fp_fillSettingsContents()
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Sub
#End Region

#Region " Procedure lnkRefresh_Click"
    '************************************************************************************************
    'Procedure:	 lnkRefresh_Click
    'Description:  Refreshes Reminders
    'Parameters:   sender, e
    'Returns:	   N/A
    '************************************************************************************************
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkRefresh.Click
        ' The removed-reminder view is used only when the flag is set and the stored ID matches
        ' the current session ID. The Nothing test runs first, and AndAlso stops there when the
        ' flag is absent.
        If Not Session("RemovedReminder") Is Nothing AndAlso Session("RemovedReminder") = True AndAlso Session("ID") = Session.SessionID Then
            fp_BindRemovedReminders()
        Else
            fp_fillRemainderContents()
        End If

    End Sub

#End Region

#Region "Procedure gridReminderDetails_DeleteCommand"
    '************************************************************************************************
    'Procedure:	 gridReminderDetails_DeleteCommand
    'Description:  Removes Reminder
    'Parameters:   sender, e
    'Returns:	   N/A
    '************************************************************************************************
    Protected Sub gridReminderDetails_DeleteCommand(ByVal source As Object, _
                                               ByVal e As DataGridCommandEventArgs)
        Dim lgrid_Reminder As DataGrid

        ' Removal is blocked with an alert unless the session permission flag allows it, and in
        ' that case nothing is removed.
        If Session("AllowRemove_Reminder") = False Then
            Alert.Show("You do not have permission to remove the reminder.", "alert", False, "MID", "Information")
            Exit Sub
        End If


        lgrid_Reminder = CType(source, DataGrid)
        ' e.Item is the grid row whose delete command fired, and it is passed on so only that
        ' reminder is removed.
        fp_RemoveReminder(e.Item)

    End Sub
#End Region


End Class
