Imports Microsoft.VisualBasic
Imports BusinessObjects
Imports Common
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing
Imports System.Web
Imports System.Web.Configuration
Imports System.Collections.Generic
Imports System.Web.HttpServerUtility
Imports Microsoft.Exchange.WebServices.Data
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Mail
Partial Public Class Reminders
    Inherits BasePage

#Region "PastDueVendorBills"
    'To check the user wanted to check the reminders according to the previously saved settings 
    'So dont get confused
    'we will check the reminders according the the prerequistes previously set by the user.

    'for example. if past due vendor bills reminder is enabled by user, then the next code block will 
    'show if there are items present in the DB which match the prerequistes.
    'below is the code block to display PastDueVendorBills reminders based on the previously set parameters by 
    'the user
    Private Sub fp_getPastDueVendorBills()
        Dim f_drPastDueVendorBills As DataRow
        Dim f_dtPastDueVendorBills As DataTable
        Dim fi_c As Integer
        Dim fs_l As Integer

        Try
            'initialize variables
            Dim fs_DueDate As String = fs_StartDate
            Dim fs_SQLString As StringBuilder = New StringBuilder
            fs_SQLString.Append("SELECT aptd.VendorBillID, ")
            ' The SQL provider takes CASE and quoted dates, while the other provider takes IIF and
            ' #-delimited dates. Any change to one branch must be made in the other.
            If (Session("gs_DataProvider") = "SQL") Then
                ' A bill's balance adds debits of transaction type 6 and subtracts all others. For
                ' example, a type-6 debit of 500 and another debit of 200 give a balance of 300.
                fs_SQLstring.Append("SUM(case when TransactionType = 6 THEN DebitAmount ELSE DebitAmount*-1 END) AS balance, ")
            Else
                fs_SQLstring.Append("SUM(IIF(TransactionType = 6 , DebitAmount , DebitAmount*-1 )) AS balance, ")
            End If
            fs_SQLstring.Append("MAX(vb.billNumber) as [Bill Number], ")
            fs_SQLstring.Append("MAX(vb.BillDueDate) as [Due Date] ")
            fs_SQLstring.Append("FROM ((APTransactionDetails APTD INNER JOIN ")
            ' Keeps only detail rows whose AP transaction has at least one row tied to a vendor
            ' bill.
            fs_SQLstring.Append("(SELECT DISTINCT APTransactionID from APTransactionDetails WHERE VendorBillID IS NOT NULL) A ")
            fs_SQLstring.Append("ON aptd.APTransactionID = a.APTransactionID) ")
            fs_SQLstring.Append("INNER JOIN VendorBill vb ON aptd.VendorBillID = vb.VendorBillID) ")
            fs_SQLstring.Append("WHERE aptd.transactiontype <> 20  ")
            If (Session("gs_DataProvider") = "SQL") Then
                ' fs_StartDate must be set before this runs. Bills due on or before that date
                ' qualify.
                fs_SQLString.Append("AND vb.billduedate <= '" & mdlGProc.MakeUSDATE(fs_DueDate, False) & "' ")
            Else
                fs_SQLString.Append("AND vb.billduedate <= #" & mdlGProc.MakeUSDATE(fs_DueDate, False) & "# ")
            End If
            fs_SQLString.Append("AND vb.issystem = 0 ")
            fs_SQLString.Append("GROUP BY aptd.VendorBillID ")

            If (Session("gs_DataProvider") = "SQL") Then
                ' Only bills with a balance above zero are listed. Bills that net to zero or below
                ' are left out.
                fs_SQLstring.Append("HAVING  sum(CASE WHEN TransactionType = 6 THEN DebitAmount ELSE DebitAmount*-1 END)>0 ")
            Else
                fs_SQLstring.Append("HAVING  SUM(IIF(TransactionType = 6 , DebitAmount , DebitAmount*-1 ))>0 ")
            End If
            f_dtPastDueVendorBills = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), fs_SQLString.ToString, True)
            If Not (f_dtPastDueVendorBills Is Nothing) Then
                If (f_dtPastDueVendorBills.Rows.Count > 0) Then
                    For fs_l = 0 To (f_dtPastDueVendorBills.Rows.Count - 1)
                        fi_c = fi_c + 1
                        f_drPastDueVendorBills = f_dtReminderDetails.NewRow
                        f_drPastDueVendorBills(0) = f_dtPastDueVendorBills.Rows(fs_l).Item("Bill Number").ToString & Nothing
                        f_drPastDueVendorBills(1) = FormatDateTime(f_dtPastDueVendorBills.Rows(fs_l).Item("Due Date").ToString & Nothing, vbShortDate)
                        f_drPastDueVendorBills(2) = "PastDueVendorBills"
                        f_drPastDueVendorBills(3) = f_dtPastDueVendorBills.Rows(fs_l).Item("VendorBillID").ToString & Nothing
                        f_drPastDueVendorBills(4) = "Past Due " & Session("VNDRCustonLabel") & " Bills"
                        ' A dismissed reminder is stored as Chr(254) & "[" & type & "]" & ID &
                        ' Chr(254), for example þ[PastDueVendorBills]42þ. The delimiter on both
                        ' sides keeps ID 4 from matching 42. A skipped row also lowers the count.
                        If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & f_drPastDueVendorBills(2) & "]" & f_drPastDueVendorBills(3) & Nothing & Chr(254)) Then
                            f_dtReminderDetails.Rows.Add(f_drPastDueVendorBills)
                        Else
                            fi_c = fi_c - 1
                        End If
                    Next
                    ' The summary row is added only when at least one bill is still shown, and it
                    ' shows that count, for example "(3)".
                    If fi_c > 0 Then
                        f_drPastDueVendorBills = f_dtReminderSummary.NewRow
                        ' Column 0 of the summary row carries the same text as column 4 of its
                        ' detail rows.
                        f_drPastDueVendorBills(0) = "Past Due " & Session("VNDRCustonLabel") & " Bills"
                        f_drPastDueVendorBills(1) = "Past Due " & Session("VNDRCustonLabel") & " Bills" & "(" & fi_c & ")"
                        f_dtReminderSummary.Rows.Add(f_drPastDueVendorBills)
                    End If
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub
#End Region
    'below is the implementation for Regarding Minimum Retainer
#Region "MinimumRetainer"
    Private Sub fp_MinimumRetainer()
        Dim drMinimumRetainer As DataRow
        Dim fi_cnt As Integer = 0
        Try
            'collecting proper conditional data for a Project
            Dim fs_SQLstr As String = "SELECT ProjectID, Project.MinimumRetainer, (Received - Applied) AS RetainerAvailable From (Project LEFT JOIN"
            fs_SQLstr = fs_SQLstr & " (SELECT * FROM "
            fs_SQLstr = fs_SQLstr & " (SELECT ProjectID AS P1, SUM(TransactionTable.TransactionPayAmtApplied) AS Received "
            ' Received is the sum of applied payment amounts on invoice number '0' for each
            ' project. Applied is the sum of PRA. Available is Received minus Applied.
            fs_SQLstr = fs_SQLstr & " FROM TransactionTable WHERE TransactionTable.TransactionInvNum='0' And ProjectID <>'{CLIENT RETAINER}' "
            fs_SQLstr = fs_SQLstr & " GROUP BY TransactionTable.ProjectID) AS RetainerReceived "
            fs_SQLstr = fs_SQLstr & " LEFT JOIN "
            fs_SQLstr = fs_SQLstr & " (SELECT ProjectID AS P2, SUM(TransactionTable.PRA) AS Applied "
            fs_SQLstr = fs_SQLstr & " FROM TransactionTable "
            fs_SQLstr = fs_SQLstr & " GROUP BY TransactionTable.ProjectID) AS RetainerPaid "
            fs_SQLstr = fs_SQLstr & " ON RetainerReceived.P1 = RetainerPaid.P2"
            'the CLIENT RETAINER transactions are excluded above so that they do not show.
            fs_SQLstr = fs_SQLstr & " ) Q1 ON Project.ProjectID = Q1.P1)"
            'If it is not a Supervisor Login with Security ON and the Project & EmployeeID Security setting 14 (bit 13) is not set
            If (Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") AndAlso Session("gb_SecurityOn") = True) And Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Project, 14) Then
                ' This join has to sit between the FROM block and the WHERE clause.
                fs_SQLstr += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & Replace(Session("gs_UserID").ToString, "'", "''") & "') EC "
                fs_SQLstr += "ON Project.ProjectID = EC.ControlID "
            End If
            fs_SQLstr = fs_SQLstr & " WHERE (Project.MinimumRetainer > (Received - Applied)"
            ' Projects with no retainer rows give a NULL difference. They are still listed when
            ' their minimum is above zero. For example, a minimum of 1000 against 1500 received
            ' and 800 applied leaves 700 available, so the project is listed.
            fs_SQLstr = fs_SQLstr & " OR (Project.MinimumRetainer > 0 AND (Received - Applied) IS NULL)) "
            'If it is not a Supervisor Login with Security ON and the Project & EmployeeID Security setting 4 (bit 3) is not set
            If (Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") AndAlso Session("gb_SecurityOn") = True) And Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.Project, 4) Then
                fs_SQLstr += " AND Project.EmployeeID = '" & Replace(Session("gs_UserID").ToString, "'", "''") & "'"
            End If
            fs_SQLstr += " ;"

            'to execute command 
            fdr_Reader = mdlGDataAccess.gf_ExecuteReader(fs_SQLstr, CType(Session("cnGlobal"), OleDbConnection))

            'check for the return rows 
            While fdr_Reader.Read
                fi_cnt = fi_cnt + 1
                'load reminder object
                drMinimumRetainer = f_dtReminderDetails.NewRow
                drMinimumRetainer(0) = fdr_Reader("ProjectID") & Nothing
                ' Shows "minimum / available", with a NULL available amount shown as 0.
                drMinimumRetainer(1) = FormatCurrency(fdr_Reader("MinimumRetainer"), Session("DecimalPlacesForAmounts")) & " / " & FormatCurrency(If(fdr_Reader("RetainerAvailable") Is DBNull.Value, 0, fdr_Reader("RetainerAvailable")), Session("DecimalPlacesForAmounts"))
                drMinimumRetainer(2) = "MinimumRetainer"
                drMinimumRetainer(3) = fdr_Reader("ProjectID") & Nothing
                drMinimumRetainer(4) = "Minimum Retainer Reminder"

                'Add to dataTable
                If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & drMinimumRetainer(2) & "]" & drMinimumRetainer(3) & Nothing & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(drMinimumRetainer)
                Else
                    fi_cnt = fi_cnt - 1
                End If
            End While

            'add to summary table
            If fi_cnt > 0 Then
                drMinimumRetainer = f_dtReminderSummary.NewRow
                drMinimumRetainer(0) = "Minimum Retainer Reminder"
                drMinimumRetainer(1) = "Minimum Retainer Reminders (" & fi_cnt & ")"
                f_dtReminderSummary.Rows.Add(drMinimumRetainer)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub
#End Region

#Region "SettingsGrid"
    'The User wanted to see the generated reminders in the expandable list
    'code block for what happens when the expand or collapse - toggle image buttons are clicked in datagrid
    Private Sub gridReminder_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridReminder.ItemCommand


        If e.CommandName = "Expand" Then


            Dim imgbuttonP As ImageButton = e.Item.FindControl("ImageP")
            If imgbuttonP IsNot Nothing Then
                'implement code block when a toggled image is in plus sign -- expand to show the contents 
                If imgbuttonP.ImageUrl = "~/Theme/CustomImages/tplus.gif" Then
                    imgbuttonP.ImageUrl = "~/Theme/CustomImages/tminus.gif"
                    DirectCast(e.Item.FindControl("gridReminderDetails"), DataGrid).Style.Item("display") = "block"
                    'implement code block when a toggled image is in minus sign -- Collapse to hide the contents 
                ElseIf imgbuttonP.ImageUrl = "~/Theme/CustomImages/tminus.gif" Then
                    imgbuttonP.ImageUrl = "~/Theme/CustomImages/tplus.gif"
                    DirectCast(e.Item.FindControl("gridReminderDetails"), DataGrid).Style.Item("display") = "none"
                End If
                'to fill data in the child data grid
                If DirectCast(e.Item.FindControl("gridReminderDetails"), DataGrid) IsNot Nothing Then
                    fp_fillChildGrid(e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridReminder, "ReminderGroup")).Text.Trim, DirectCast(e.Item.FindControl("gridReminderDetails"), DataGrid))
                End If
            End If
        End If

    End Sub

    Private Sub fp_fillChildGrid(reminderGroup As String, pGrid As DataGrid)
        Dim f_dt As DataTable
        Dim fa_DataRow() As DataRow
        Dim fi_count As Integer

        Try
            f_dt = Nothing
            'get the session variable value based on removed remainder calls
            If Session("RemovedReminder") IsNot Nothing AndAlso Session("RemovedReminder") = True AndAlso Session("ID") = Session.SessionID Then
                'retrieve the removedreminder based reminder details data table
                If (Session("RemovedRemainderDetails") IsNot Nothing) Then
                    f_dt = CType(Session("RemovedRemainderDetails"), DataTable)
                End If
            Else
                'else use the one which gets loaded when we land in Reminders page
                f_dt = CType(Session("f_dtReminderDetails"), DataTable)
            End If

            ' If no table was found in session, f_dt is Nothing and this line throws. The Catch
            ' then logs it.
            If f_dt.Rows.Count > 0 Then
                fa_DataRow = f_dt.Select("ReminderGroup= '" & Replace(reminderGroup, "'", "''") & "'")
                ' When no row matches the group, an empty copy of the table's columns is
                ' bound.
                If fa_DataRow.Length > 0 Then
                    f_dt = fa_DataRow.CopyToDataTable()
                Else
                    f_dt = f_dt.Clone()
                End If
                fp_BindGrid(f_dt, pGrid)
                For fi_count = 0 To pGrid.Items.Count - 1
                    If Not pGrid.Items(fi_count).ItemType = ListItemType.Header AndAlso Not pGrid.Items(fi_count).ItemType = ListItemType.Footer Then
                        ' Without a Date column the method leaves here, so the grid keeps the
                        ' binding done by fp_BindGrid.
                        If GetColumnByHeaderText(pGrid, "Date") Is Nothing Then
                            Exit Sub
                        End If
                        ' Only the first data item sets the header, since every case ends with
                        ' Exit For.
                        Select Case pGrid.Items(fi_count).Cells(gp_GetCellIndex(pGrid, "FromName")).Text
                            Case "Backup", "Employee", "Vendor", "Employee-R", "Vendor-R", "Project", "Timer", "Important Dates"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Date"
                                Exit For
                            Case "ExpenseLog", "IR", "PO", "PTO", "TimeEntry", "VB"
                                If Not GetColumnByHeaderText(pGrid, "Date") Is Nothing Then GetColumnByHeaderText(pGrid, "Date").HeaderText = "Count"
                                Exit For
                            Case "UnSubmittedTimeEntry"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Hours"
                                Exit For
                            Case "UnSubmittedExpenseLog"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Worth"
                                Exit For
                            Case "Billing", "Unposted Invoices", "Invoice"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Amount"
                                Exit For
                            Case "ToDoTasks", "ToDoTasks_MyTasks", "ToDoTasks_AssignedToMe", "ToDoTasks_Late_MyTasks", "ToDoTasks_Late_Assigned_To_Me", "ToDoTasks_Late_Projects_I_Manage"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "End Date"
                                Exit For
                            Case "PastDueVendorBills"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Due Date"
                                Exit For
                            Case "MinimumRetainer"
                                GetColumnByHeaderText(pGrid, "Date").HeaderText = "Minimum Retainer / Available Retainer"
                                Exit For
                            Case Else
                                Exit For
                        End Select
                    End If
                Next
                ' The grid is rebound so the changed header text is rendered.
                pGrid.DataBind()
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    Private Sub fp_BindGrid(pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")
        'code block data bind the data grid 
        Try
            Dim f_dvGridData As DataView = Nothing
            f_dvGridData = pDt.DefaultView
            If pSortExpression <> "" Then
                'Code block to handle the sorting on the UI based on click event 
                If fp_toggle = True Then
                    f_dvGridData.Sort = pSortExpression & " ASC"
                Else
                    f_dvGridData.Sort = pSortExpression & " DESC"
                End If
            End If
            'code block to do neccessary binding.
            pGrid.DataSource = Nothing
            pGrid.DataSource = f_dvGridData
            pGrid.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


#End Region

    'show reminders 
    Private Sub btnReminders_Click(sender As Object, e As EventArgs) Handles btnReminders.Click
        ' The save link is only shown in the settings view.
        lnkSaveSettings.Visible = False
        divRemindersContent.Visible = True
        divSettingsContent.Visible = False
        'call to fill reminders Div 
        If Session("RemovedReminder") IsNot Nothing AndAlso Session("RemovedReminder") = True AndAlso Session("ID") = Session.SessionID Then
            fp_BindRemovedReminders()
        Else
            fp_fillRemainderContents()
        End If

    End Sub


    'show settings 
    Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click
        lnkSaveSettings.Visible = True
        divRemindersContent.Visible = False
        divSettingsContent.Visible = True
        fp_fillSettingsContents()
    End Sub


End Class
