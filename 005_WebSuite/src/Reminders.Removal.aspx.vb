Imports System.Data.OleDb
Imports System.Math
Imports BQDataAccessForVb6
Imports WebSuite.DateUtils
Imports System.Linq

Partial Public Class Reminders
    Inherits BasePage

#Region "Reminder_Row_RemoveClick"

    '-------------------------------------------------------------------------------
    ' Procedure   : fp_RemoveReminder
    ' Description : Procedure to remove selected reminder from grid and session
    '-------------------------------------------------------------------------------
    Private Sub fp_RemoveReminder(ByVal removeItem As DataGridItem)
        ' The type text in Cells(2) decides how a row is removed. Employee and vendor types are
        ' switched off in the database and the list is rebuilt. Every other type is only dropped
        ' from session copies of the reminder tables, so it can come back when the full list is
        ' rebuilt.
        Try
            Dim blnDelete As Boolean = True
            Dim strUpdateQuery As String = ""
            Dim strUpdateMessage As String = ""
            ' Cells(4) holds the reminder group, which is matched in both the details and summary
            ' tables. Cells(1) is used further down as either the employee ID or the row Index.
            Dim strGroupIndex As String = removeItem.Cells(4).Text
            Dim strReminderType As String = removeItem.Cells(2).Text
            ' The type is upper-cased before comparison, so mixed-case cell text such as
            ' "Vendor-R" still matches. The mixed-case literals in the last case are upper-cased
            ' for the same reason.
            Select Case UCase(strReminderType)
                Case "EMPLOYEE", "VENDOR"
                    strUpdateQuery = "UPDATE Employee "
                    strUpdateQuery = strUpdateQuery & "SET EmpReminderOnOff = 0 "
                    ' Single quotes in the ID are doubled so that a value like O'Neil stays inside
                    ' the SQL string literal.
                    strUpdateQuery = strUpdateQuery & "WHERE EmployeeID = '" & removeItem.Cells(1).Text.Replace("'", "''") & "';"
                ' Both "-R" types clear EmpLoadReminder rather than EmpReminderOnOff, so the other
                ' employee flag keeps its value.
                Case "VENDOR-R"
                    strUpdateQuery = "UPDATE Employee "
                    strUpdateQuery = strUpdateQuery & "SET EmpLoadReminder = 0 "
                    strUpdateQuery = strUpdateQuery & "WHERE EmployeeID = '" & removeItem.Cells(1).Text.Replace("'", "''") & "';"
                Case "EMPLOYEE-R"
                    strUpdateQuery = "UPDATE Employee "
                    strUpdateQuery = strUpdateQuery & "SET EmpLoadReminder = 0 "
                    strUpdateQuery = strUpdateQuery & "WHERE EmployeeID = '" & removeItem.Cells(1).Text.Replace("'", "''") & "';"
                Case "INVOICE"
                    ' These messages replace the default success text in the closing alert. They
                    ' tell the user that the source records are not changed.
                    strUpdateMessage = " The item will be removed from the list for now. However\," & _
                                       " unposted invoices will Not be marked as posted."
                Case "BILLING"
                    strUpdateMessage = " The item will be removed from the list for now. However\," & _
                                       " no change will be made to the Billing Schedule."
                Case "TIMEENTRY"
                    strUpdateMessage = " The item will be removed from the list for now. However\," & _
                                       " Non approved Time Entries will Not be marked as Approved."
                Case "EXPENSELOG"
                    strUpdateMessage = " The item will be removed from the list for now. However\," & _
                                       " Non approved Expense Entries will Not be marked as Approved."
                Case "UNSUBMITTEDTIMEENTRY", "UnSubmittedExpenseLog".ToUpper(), _
                "PTO", "PO", "VB", "PASTDUEVENDORBILLS", "ToDoTasks".ToUpper, "ToDoTasks_MyTasks".ToUpper, _
                "ToDoTasks_AssignedToMe".ToUpper, "ToDoTasks_Late_MyTasks".ToUpper, _
                "ToDoTasks_Late_Assigned_To_Me".ToUpper, "ToDoTasks_Late_Projects_I_Manage".ToUpper
                    ' For these types blnDelete is False, so the row is still removed from the
                    ' session tables but no alert script is registered afterwards.
                    blnDelete = False
            End Select

            ' This second Select runs after the first has built the query or the message. Types
            ' matched by neither case reach Case Else with blnDelete still True and get the
            ' default message.
            Select Case UCase(strReminderType)
                Case "EMPLOYEE", "VENDOR", "VENDOR-R", "EMPLOYEE-R"
                    ' The query runs on the connection kept in Session("cnGlobal"). The refresh
                    ' then rebuilds the list, and Exit Sub skips the alert for these four types.
                    gf_ExecuteQuery(Session("cnGlobal"), strUpdateQuery)
                    lnkRefresh_Click(Nothing, Nothing)
                    Exit Sub
                Case Else
                    ' This flag makes lnkRefresh_Click rebind from the RemovedRemainder tables
                    ' instead of reloading all reminders, as long as the session ID check there
                    ' also passes.
                    Session.Item("RemovedReminder") = True

                    Dim dtReminderDetails As DataTable = Nothing
                    ' The first removal starts from the full f_dtReminderDetails table. Later
                    ' removals work on the already reduced copy, so removals add up within the
                    ' session.
                    If (Session.Item("RemovedRemainderDetails") Is Nothing) Then
                        dtReminderDetails = CType(Session.Item("f_dtReminderDetails"), DataTable)
                    Else
                        dtReminderDetails = CType(Session.Item("RemovedRemainderDetails"), DataTable)
                    End If

                    ' The number of rows in the group decides what happens. With more than one
                    ' row, only this row goes and the summary count is updated. With one row, the
                    ' whole group is dropped from the summary.
                    Dim drExists As DataRow() = dtReminderDetails.Select("ReminderGroup = '" & strGroupIndex & "'")
                    Dim shDrCount As Int16
                    If drExists.Length > 1 Then
                        ' The filter is on Index alone, so every details row whose Index differs
                        ' from Cells(1) is kept. CopyToDataTable throws when no rows match, and
                        ' the Catch below logs that.
                        drExists = dtReminderDetails.Select(" Index <> '" & removeItem.Cells(1).Text & "'")
                        dtReminderDetails = drExists.CopyToDataTable
                        Session.Item("RemovedRemainderDetails") = dtReminderDetails

                        Dim dtReminderSummary As DataTable = Nothing
                        If (Session.Item("RemovedRemainderSummary") Is Nothing) Then
                            dtReminderSummary = CType(Session.Item("f_dtReminderSummary"), DataTable)
                        Else
                            dtReminderSummary = CType(Session.Item("RemovedRemainderSummary"), DataTable)
                        End If
                        ' The group is recounted after the removal. For example, a group of 3 rows
                        ' becomes 2, and its description is rewritten as "ReminderGroup (2)".
                        shDrCount = dtReminderDetails.Select("ReminderGroup = '" & strGroupIndex & "'").Count
                        drExists = dtReminderSummary.Select("ReminderGroup = '" & strGroupIndex & "'")

                        ' drExists(0) assumes the summary has a row for this group. If it does
                        ' not, the index error is caught and logged.
                        drExists(0).BeginEdit()
                        drExists(0).Item("ReminderGroupDesc") = drExists(0).Item("ReminderGroup") & " (" & shDrCount & ")"
                        drExists(0).EndEdit()
                        ' AcceptChanges commits the edit, so the table stored in session has no
                        ' pending row state.
                        dtReminderSummary.AcceptChanges()

                        Session.Item("RemovedRemainderSummary") = dtReminderSummary
                        ' The grid is bound to the summary, not the details, so the group list
                        ' shows the new count.
                        gridReminder.DataSource = dtReminderSummary
                        gridReminder.DataBind()

                    Else
                        ' Only the first row in the group is deleted. This branch runs only when
                        ' the group has at most one row, so that is the row that was clicked.
                        For intC = 0 To dtReminderDetails.Rows.Count - 1
                            If dtReminderDetails.Rows(intC).Item("ReminderGroup") = strGroupIndex Then
                                dtReminderDetails.Rows(intC).Delete()
                                Exit For
                            End If
                        Next
                        ' AcceptChanges physically removes the deleted row, so later Select calls
                        ' and Rows.Count no longer see it.
                        dtReminderDetails.AcceptChanges()
                        Session.Item("RemovedRemainderDetails") = dtReminderDetails

                        Dim dtReminderSummary As DataTable = Nothing
                        If (Session.Item("RemovedRemainderSummary") Is Nothing) Then
                            dtReminderSummary = CType(Session.Item("f_dtReminderSummary"), DataTable)
                        Else
                            dtReminderSummary = CType(Session.Item("RemovedRemainderSummary"), DataTable)
                        End If


                        ' Rows of all other groups are kept. CopyToDataTable is used only when at
                        ' least one such row exists, because it throws on an empty array.
                        drExists = dtReminderSummary.Select("ReminderGroup <> '" & strGroupIndex & "'")

                        If drExists.Length > 0 Then
                            dtReminderSummary = drExists.CopyToDataTable
                        Else
                            ' When this group was the only summary row, that row is deleted in
                            ' place. An empty table that keeps its columns is then stored and
                            ' bound.
                            If dtReminderSummary.Rows.Count = 1 Then
                                dtReminderSummary.Rows(0).Delete()
                                dtReminderSummary.AcceptChanges()
                            End If
                        End If

                        Session.Item("RemovedRemainderSummary") = dtReminderSummary
                        gridReminder.DataSource = dtReminderSummary
                        gridReminder.DataBind()

                    End If
            End Select

            ' Only the non-database types reach this point, and blnDelete False suppresses the
            ' popup.
            If blnDelete Then

                If strUpdateMessage = "" Then strUpdateMessage = "Removed Successfully."
                ' The script shows a modal alert and closes the window when its button is clicked.
                ' The message is placed between single quotes in the script.
                Page.ClientScript.RegisterClientScriptBlock(GetType(Reminders), _
                                                            "Remove Reminder", _
                                                            "<script language=Javascript> BRINOMEXShowModalAlert('Reminders','" & strUpdateMessage & _
                                                                "');$('#alertModelBoxButton').click(function(){ window.close();}); </script>")
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown. Session keys that were already updated
            ' before a failure keep their new values.
            gp_LogExceptionHandler(ex, False, "")   'Raise error to Error Log and Exception handler page
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Rebinds the grid from the reduced summary kept by fp_RemoveReminder. If nothing has been
    ''' removed, the grid is not bound here.
    ''' </summary>
    Private Sub fp_BindRemovedReminders()

        If (Session.Item("RemovedRemainderSummary") Is Nothing) = False Then
            Dim dtReminderSummary As DataTable = CType(Session.Item("RemovedRemainderSummary"), DataTable)
            gridReminder.DataSource = dtReminderSummary
            gridReminder.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Opens the record behind a selected details row in a popup window. The target page comes from
    ''' the type in Cells(2), while Cells(0), Cells(1) and Cells(3) supply the label text, the
    ''' record ID and the number.
    ''' </summary>
    Public Sub gridReminderDetails_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Dim myGrid As DataGrid
            Dim myRow As DataGridItem
            Dim strEUSrno As String
            Dim strEUID As String
            Dim strEUType As String
            Dim strEUNum As String
            Dim intWindowWidth As String
            Dim intWindowHeight As String
            ' These are default sizes; some cases below change the width to 980.
            intWindowWidth = "1024"
            intWindowHeight = "800"
            Dim strQueryString As String
            strQueryString = ""
            myGrid = CType(sender, DataGrid)
            myRow = CType(myGrid.Items(myGrid.SelectedIndex), DataGridItem)
            strEUSrno = CType(myRow.Cells(0).Text, String)
            strEUID = CType(myRow.Cells(1).Text, String)
            strEUType = CType(myRow.Cells(2).Text, String)
            strEUNum = CType(myRow.Cells(3).Text, String)

            ' For any other grid ID no page is chosen, and the query string ends up as only
            ' "&FromReminders=true".
            If myGrid.ID = "gridReminderDetails" Then
                Select Case UCase(strEUType)
                    Case "EMPLOYEE", "EMPLOYEE-R"
                        strQueryString = "../Employee/EmployeeView.aspx?EmployeeID=" & strEUID
                    Case "VENDOR-R", "VENDOR"
                        strQueryString = "../Vendor/VendorEdit.aspx?EmployeeID=" & strEUID
                    Case "INVOICE"
                        ' The Cells(0) text tells draft and unposted invoice rows apart, because
                        ' both share the INVOICE type.
                        If strEUSrno.Contains("Draft") Then
                            strQueryString = "../Billing/InvReview.aspx?reminder=draftInvoices"
                        Else
                            strQueryString = "../Billing/InvReview.aspx?reminder=unpostedInvoices"
                        End If
                    Case "BILLING"
                        strQueryString = "../Billing/br.aspx?projectID=" & strEUID
                    Case "TIMEENTRY", "UNSUBMITTEDTIMEENTRY"
                        ' The type is passed on as the cell text, not upper-cased, so TC1_AJAX
                        ' gets either the time entry or the un-submitted value in the casing of
                        ' the cell.
                        strQueryString = "../TimeExpense/TC1_AJAX.aspx?reminder=" & strEUType
                        strQueryString += "&viewBy=" & Session("gs_Project_CusLabels_0") & "&id=" & strEUID & "&workFlowType="
                        ' The workflow comes from a bracketed tag in Cells(0), with "[Billing and
                        ' Payroll]" tested first. With no tag, workFlowType is left empty.
                        If strEUSrno.Contains("[Billing and Payroll]") Then
                            strQueryString += "Billing and Payroll"
                        ElseIf strEUSrno.Contains("[Billing]") Then
                            strQueryString += "Billing"
                        ElseIf strEUSrno.Contains("[Payroll]") Then
                            strQueryString += "Payroll"
                        End If
                        intWindowWidth = "980"
                    Case "EXPENSELOG", "UNSUBMITTEDEXPENSELOG"
                        strQueryString = "../TimeExpense/EL1.aspx?reminder=" & strEUType
                        ' Unlike time entry, viewBy here is fixed to Project instead of the
                        ' project custom label.
                        strQueryString = String.Concat(strQueryString, "&viewBy=Project&id=", strEUID)
                        strQueryString = strQueryString & "&workFlowType="
                        If strEUSrno.Contains("[Billing and Payroll]") Then
                            strQueryString += "Billing and Payroll"
                        ElseIf strEUSrno.Contains("[Billing]") Then
                            strQueryString += "Billing"
                        ElseIf strEUSrno.Contains("[Payroll]") Then
                            strQueryString += "Payroll"
                        End If
                        intWindowWidth = "980"
                    Case "PROJECT"
                        strQueryString = "../Project/ProjectEdit.aspx?ProjectID=" & strEUID
                    Case "MinimumRetainer".ToUpper
                        strQueryString = "../Project/ProjectEdit.aspx?isRetReminder=true&ProjectID=" & strEUID
                    Case "IR"
                        ' Single quotes are stripped from the invoice number before it goes into
                        ' the URL.
                        strQueryString = "../Billing/InvReview.aspx?reminder=submitted&invNum=" & strEUID.Replace("'", "")
                    Case "PO"
                        strQueryString = "../PurchaseOrder/PurchaseOrder.aspx?POID=" & strEUID
                    Case "PTO"
                        strQueryString = "../PTO/PTOReview.aspx?ptoBy=" & strEUID
                    Case "VB"
                        strQueryString = "../VendorBills/frmVendorBills.aspx?billID=" & strEUID

                    Case "TODOTASKS", "ToDoTasks_MyTasks".ToUpper, "ToDoTasks_AssignedToMe".ToUpper, _
                        "ToDoTasks_Late_MyTasks".ToUpper, "ToDoTasks_Late_Assigned_To_Me".ToUpper, _
                        "ToDoTasks_Late_Projects_I_Manage".ToUpper
                        ' On the BAS flavour the task is not opened. An alert is shown instead,
                        ' and Exit Sub skips the popup script.
                        If Session("gs_ProdFlavor") = "BAS" Then
                            Dim preMsg As String
                            preMsg = "This feature is only available in <b> Pro and Enterprise </b> " + _
                                      "version.For more information, please contact sales@vendor.example."
                            Alert.Show(preMsg, "alert", False, "MID", "Information")
                            Exit Sub
                        Else
                            ' The ID cell packs three parts separated by Chr(254): task ID, entry
                            ' type and linked record ID. Fewer parts make the indexing fail, and
                            ' the error is logged.
                            Dim todoInfo() As String = strEUID.Split(Chr(254))
                            'Open the To Do record
                            strQueryString = String.Concat("../ToDo/Tasks.aspx?todoID=", todoInfo(0), "&entryType=", todoInfo(1), "&linkedRecordID=", todoInfo(2))
                        End If
                    Case "PASTDUEVENDORBILLS"
                        strQueryString = "../AccountsPayable/PayVendorBills.aspx?billNo=" & strEUNum
                        intWindowWidth = "980"
                End Select
            End If
            ' This is appended for every type, including when no case matched and the string was
            ' still empty.
            strQueryString &= "&FromReminders=true"
            ' The URL is JavaScript-string-encoded before it is placed in window.open. The popup
            ' gets focus when the browser returns a window.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Reminders), _
                                                        "Reminders", _
                                                        "<script language=Javascript> var RptWnd=window.open('" & _
                                                        System.Web.HttpUtility.JavaScriptStringEncode(strQueryString) & _
                                                        "','View Reminder','status=0,top=20,left=70,toolbar=0,height=" & _
                                                        intWindowHeight & ",scrollbars=1,resizable=1, width=" & _
                                                        intWindowWidth & "');if(RptWnd!=null){RptWnd.focus()}</script>")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")   'Raise error to Error Log and Exception handler page
        End Try

    End Sub

    Private Sub gridSettings_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridSettings.SortCommand
        Try
            ' Each sort click flips fp_toggle, then rebinds the settings table kept in
            ' Session("dtSettings") by the clicked column.
            fp_toggle = Not fp_toggle
            fp_BindGrid(Session("dtSettings"), Me.gridSettings, e.SortExpression.ToString())
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub Reminders_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Set on every render, so the help link opens the Reminders help page and returns false to
        ' cancel the link's normal action.
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Reminders.htm','false');return false;")
    End Sub
End Class
