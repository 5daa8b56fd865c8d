' Rebuilds the page's reminder list. fp_Refresh empties the detail and summary tables, works out
' the look-ahead date, then runs each reminder loader whose module the user may open and whose
' reminder type is switched on in the user's registry. fp_getEmpReminder shows how a loader works:
' it adds one detail row per reminder and, if any remain, one summary row with a count. The
' loaders read fs_StartDate, so fp_GetAdjustedStartDate must run first. At the end both tables are
' saved in Session and the summary is bound to gridReminder.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class Reminders
    Inherits BasePage

#Region " Startup Code "


    Private Sub fp_Refresh()
        Try
            ' Unbinds the grid before the tables it showed are emptied and refilled.
            If gridReminder.DataSource IsNot Nothing Then gridReminder.DataSource = Nothing

            ' Only rows are removed and the columns stay, because the loaders fill new rows by
            ' column position.
            f_dtReminderDetails.Rows.Clear()
            f_dtReminderSummary.Clear()

            Dim lb_Security As Boolean
            lb_Security = True
            ' With security off, every module check below passes, and only the per-user registry
            ' switches decide which reminders load.
            If Session("gb_SecurityOn") = False OrElse Session("gs_UserID").ToString().ToUpper() = "SUPERVISOR" Then lb_Security = False '### Security Disabled
            ' Must come before the loaders, which compare their dates against fs_StartDate.
            Me.fp_GetAdjustedStartDate()

            ' Each check has the same form: pass when security is off, or when both the module's
            ' security setting and its Session flag are true; then the reminder type's registry
            ' switch must also be on. The inner And evaluates both sides.
            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Employee, 0) And Session("MainSecurity_EMPLOYEE") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Employee", True) Then Me.fp_getEmpReminder()

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Vendor, 0) And Session("MainSecurity_Vendor") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Vendor", True) Then Me.fp_getVendReminder()

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Project, 0) And Session("MainSecurity_PROJECT") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Project", True) Then Me.fp_getProjectReminder()

            ' Important dates are gated by the Employee module permission, not a module of their
            ' own.
            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Employee, 0) And Session("MainSecurity_EMPLOYEE") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Important Dates", True) Then Me.fp_getNextImpDate()

            ' One Invoice Review permission covers unprinted and draft invoices here, and the
            ' separate "IR" switch further down.
            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 0) And Session("MainSecurity_IR") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Invoice", True) Then
                Me.fp_getUnprintedInv()
                Me.fp_getDraftInv()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 0) And Session("MainSecurity_BR") = True)) AndAlso gf_GetUserRegistry(ls_Name, "Billing", True) Then
                Me.fp_GetDueBilling()
            End If


            ' The permission is checked once; the two time entry reminders then have their own
            ' switches. Unsubmitted entries also need the FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES
            ' setting to be true.
            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.TimeEntry, 0) And Session("MainSecurity_TC") = True)) Then
                If gf_GetUserRegistry(ls_Name, "TimeEntry", True) Then
                    Me.fp_GetNonAppTimeEntries()
                End If
                If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0", False, "", False) Then
                    If gf_GetUserRegistry(ls_Name, "UnSubmittedTimeEntry", True) Then
                        Me.fp_GetUnSubmittedTimeEntries()
                    End If
                End If
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, 0) And Session("MainSecurity_EL") = True)) Then
                If gf_GetUserRegistry(ls_Name, "ExpenseLog", True) Then
                    Me.fp_GetNonAppExpenseEntries()
                End If
                ' The unsubmitted expense reminder reads the same
                ' FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES setting as the time entry block.
                If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARD_PROMPT_SUBMIT_TE_ENTRIES", "0", False, "", False) Then
                    If gf_GetUserRegistry(ls_Name, "UnSubmittedExpenseLog", True) Then
                        Me.fp_GetUnSubmittedExpenseEntries()
                    End If
                End If
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 0) And Session("MainSecurity_IR") = True)) AndAlso gf_GetUserRegistry(ls_Name, "IR", True) Then
                Me.fp_GetNonAppInvoices()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.PurchaseOrder, 0) And Session("MainSecurity_PurchaseOrder") = True)) AndAlso gf_GetUserRegistry(ls_Name, "PO", True) Then
                Me.fp_GetNonAppPOEntries()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.VendorBill, 0) And Session("MainSecurity_VendorBill") = True)) AndAlso gf_GetUserRegistry(ls_Name, "VB", True) Then
                Me.fp_GetNonAppVBEntries()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.PersonalTimeOff, 0) And Session("MainSecurity_PTO") = True)) AndAlso gf_GetUserRegistry(ls_Name, "PTO", True) Then
                Me.fp_GetNonAppPTOEntries()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.ToDoTasks, 0) And Session("MainSecurity_ToDoTask") = True)) Then
                If gf_GetUserRegistry(ls_Name, "ToDoTasks_MyTasks", True) Then
                    Me.fp_getToDoTasksReminders(False)
                End If
                If gf_GetUserRegistry(ls_Name, "ToDoTasks_AssignedToMe", True) Then
                    Me.fp_getToDoTasksReminders(True)
                End If
                If gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_MyTasks", True) Then
                    Me.fp_getLateToDoTasksReminders(0)
                End If
                If gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_Assigned_To_Me", True) Then
                    Me.fp_getLateToDoTasksReminders(1)
                End If
                If gf_GetUserRegistry(ls_Name, "ToDoTasks_Late_Projects_I_Manage", True) Then
                    Me.fp_getLateToDoTasksReminders(2)
                End If
            End If

            ' Past-due vendor bills show in evaluation mode, with an AP license, or under the
            ' Enterprise flavor. In HOST mode the Enterprise flavor also needs the vendor bill
            ' permission, while an empty Mode does not.
            If (Session("InEvalMode") = True Or Session("gb_HasAPLicense") = True Or (Session("Mode") = "" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Or (Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" AndAlso (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.VendorBill, 0) And Session("MainSecurity_VendorBill") = True)))) AndAlso gf_GetUserRegistry(ls_Name, "PastDueVendorBills", True) Then
                Me.fp_getPastDueVendorBills()
            End If

            If (Not (lb_Security) OrElse (gf_GetSingleSecuritySetting(SecurityModuleID.Project, 0) And Session("MainSecurity_PROJECT") = True)) AndAlso gf_GetUserRegistry(ls_Name, "MinimumRetainer", True) Then
                Me.fp_MinimumRetainer()
            End If

            ' Both tables are kept in Session for later requests; only the summary is bound to the
            ' grid.
            Session("f_dtReminderSummary") = f_dtReminderSummary
            Session("f_dtReminderDetails") = f_dtReminderDetails
            fp_BindGrid(f_dtReminderSummary, gridReminder, "")

        Catch ex As System.Exception
            ' An exception here skips the remaining loaders, the Session update and the grid
            ' binding.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub fp_GetAdjustedStartDate()
        Dim ls_DateOption As Object
        ' Per-user setting, looked up with the upper-cased user ID.
        ls_DateOption = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMREMINDER_DAYS_AHEAD", "", True, Session("gs_UserID").ToUpper, False)
        If ls_DateOption = "" Then
            ' The setting holds a number of days. With no value, the window is 7 days.
            fs_StartDate = 7
        Else
            fs_StartDate = CInt(ls_DateOption)
        End If
        ' The day count is replaced by a date string. For example, setting "3" makes fs_StartDate
        ' today plus three days in short-date format.
        fs_StartDate = Format(Now.AddDays(fs_StartDate), "Short Date")
    End Sub

    Private Sub fp_getEmpReminder()
        '### <summary>
        '### Add reminder records that compare with employee´s Reminder date´s reminder messages
        '### </summary>        
        Dim ls_ReminderFor As String
        Dim ls_ReminderMessage As String
        Dim ls_ReminderDate As String
        Dim RowTemp As DataRow
        Dim ls_RunningString As String
        Dim liMsgCount As Integer
        Dim ls_Message As String
        Dim ls_Source As String
        Dim ls_RecordID As String
        Dim ls_SQL As String
        Try

            Dim ls_StartDate As String = fs_StartDate
            Dim ls_Value As String = ""

            ' SUPERVISOR sees reminders for all employees. Other users only see reminders whose
            ' ReminderFor names them or one of their groups.
            If Session("gs_UserID").ToString().ToUpper() <> "SUPERVISOR" Then
                ls_Value = "( "
                ' ReminderFor holds entries separated by Chr(254). Single quotes are doubled so
                ' the user ID stays inside the SQL string.
                ls_Value += " (ReminderFor LIKE '%" & Chr(254) & Replace(Session("gs_UserID") & "", "'", "''") & Chr(254) & "%') "

                ' Gets every employee group the user belongs to, so reminders sent to a group also
                ' match.
                Dim dt As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT DISTINCT EGID FROM EmployeeGroupDetail WHERE EmployeeID = '" & Replace(Session("gs_UserID") & "", "'", "''") & "';", True)
                If dt.Rows.Count > 0 Then
                    For Each GroupRow As DataRow In dt.Rows
                        ' Group entries in ReminderFor have Chr(251) right after the Chr(254)
                        ' delimiter, which keeps group IDs apart from user IDs.
                        ls_Value += " OR (ReminderFor LIKE '%" & Chr(254) & Chr(251) & Replace(GroupRow("EGID") & "", "'", "''") & Chr(254) & "%') "
                    Next
                End If

                ' The trailing AND joins the filter to the date condition. For SUPERVISOR ls_Value
                ' stays empty, so the WHERE clause starts with the date.
                ls_Value += " ) AND "
            End If

            ls_SQL = "SELECT EmployeeId, EmpReminderDate, EmpReminderOnOff, isSub, EmpReminderMessage" &
                " FROM Employee" &
                " WHERE (" & ls_Value & "EmpReminderDate "

            ' SQL providers take the date as a quoted string; others take it wrapped in # signs.
            Select Case Session("gs_DataProvider").ToString.ToUpper()
                Case "SQL"
                    ls_SQL += "<= '" & MakeUSDATE(ls_StartDate, False) & "')"
                    ls_SQL += " AND (EmpReminderOnOff <> 0) AND isSub=0;"

                Case Else
                    ls_SQL += "<= #" & MakeUSDATE(ls_StartDate, False) & "#)"
                    ls_SQL += " AND (EmpReminderOnOff <> 0) AND isSub=0;"

            End Select


            ' The reader is kept in the page field fdr_Reader so the Finally block can close it.
            fdr_Reader = gf_ExecuteReader(ls_SQL, CType(Session("cnGlobal"), OleDbConnection))

            While fdr_Reader.Read
                ' The count goes up for every row read and back down for dismissed ones, so it
                ' ends as the number of rows actually added.
                liMsgCount = liMsgCount + 1
                RowTemp = f_dtReminderDetails.NewRow

                ls_ReminderFor = fdr_Reader("EmployeeID") & ""
                ls_Message = " Reminder message for " + ls_ReminderFor

                ls_ReminderDate = (CStr(fdr_Reader("EmpReminderDate")) & "")

                ls_ReminderMessage = (fdr_Reader("EmpReminderMessage") & "")

                If fdr_Reader("isSub") = 0 Then
                    ls_Source = "Employee"
                Else
                    ls_Source = "Vendor"
                End If
                ls_RecordID = (fdr_Reader("EmployeeID") & "")

                ls_RunningString = ls_Message & vbTab & ls_ReminderDate & vbTab & ls_Source & vbTab & ls_RecordID

                ' Columns by position: 0 text, 1 date, 2 source, 3 record ID, 4 category label.
                ' Column 4 uses the same text as column 0 of this loader's summary row.
                RowTemp(0) = ls_Message + ": [Message] " + ls_ReminderMessage
                RowTemp(1) = ls_ReminderDate
                RowTemp(2) = ls_Source
                RowTemp(3) = ls_RecordID

                '### Use setting "Default Customer Label 1" for reminder description
                RowTemp(4) = Session("gs_Employee_CusLabels_0") & " Reminders"
                ' Dismissed reminders are stored as Chr(254) & "[Employee]E01" & Chr(254) for
                ' employee E01. A match skips the row.
                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & RowTemp(2) & "]" & RowTemp(3) & "" & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(RowTemp)
                Else
                    liMsgCount = liMsgCount - 1
                End If
            End While

            ' The summary row is added only if at least one reminder remains. For example, with
            ' label "Staff" and 3 rows it reads "Staff Reminders (3)".
            If liMsgCount > 0 Then
                RowTemp = f_dtReminderSummary.NewRow()
                RowTemp(0) = Session("gs_Employee_CusLabels_0") & " Reminders"

                RowTemp(1) = Session("gs_Employee_CusLabels_0") & " Reminders (" & liMsgCount & ")"
                f_dtReminderSummary.Rows.Add(RowTemp)
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Runs on success and on error, so the reader is closed either way.
            gp_CloseReader(fdr_Reader)

        End Try
    End Sub


#End Region

End Class
