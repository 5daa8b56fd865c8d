#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.OleDb

#End Region
Partial Class Reminders
    Inherits BasePage


    ''' <summary>
    ''' Lists vendor bills whose newest workflow step is still pending (action 1 or 3) for the
    ''' current user. It adds one detail row per bill and workflow type, then one summary row giving
    ''' how many of those rows were not dismissed.
    ''' </summary>
    Private Sub fp_GetNonAppVBEntries()
        '*** Check if there are any VB Entries for the supervisor have not been approved or rejecteed
        Dim ls_SQL As String
        Dim li_Recs As Integer
        Dim ldr_RW As DataRow
        Dim rowCount As Integer
        Try
            Dim lsReminderText As String
            Dim lsReminderName As String
            Dim lsLinkedID As String
            ' Count(*) counts the pending latest-step rows joined to each bill. Because the
            ' grouping below is per bill and workflow type, a bill pending in two types gives two
            ' rows.
            ls_SQL = "SELECT  Count(*) as CountVB, BillNumber , Workflow.WorkFlowType, " _
            & "VendorBill.VendorBillID "
            ls_SQL = ls_SQL & " FROM VendorBill INNER JOIN "
            ls_SQL = ls_SQL & " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"
            ' The innermost query finds each record's newest LastUpdated per workflow type, and
            ' joining back on that time keeps only the latest step, so an earlier pending step
            ' that was later acted on no longer counts.
            ls_SQL = ls_SQL & " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            ls_SQL = ls_SQL & " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            ls_SQL = ls_SQL & " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            ls_SQL = ls_SQL & " LastWFItems.MaxofLastUpdated)"

            ls_SQL = ls_SQL & " WHERE (WorkFlow.EntryType = 11) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "
            ' SUPERVISOR gets no SentTo filter and sees every pending bill; the id is upper-cased
            ' first, so any casing of that name matches.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ' Quotes in the id are doubled so they stay inside the SQL literal, e.g. ab'c
                ' becomes ab''c.
                ls_SQL += " AND (WorkFlow.SentTo='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            ls_SQL += " ) WorkFlow "
            ls_SQL += " ON VendorBill.VendorBillID=WorkFlow.LinkedRecordID "
            ls_SQL += "  GROUP BY VendorBill.VendorBillID, VendorBill.BillNumber, Workflow.WorkFlowType;"
            ' Replace of "@" keeps the square brackets, so with workflow type Billing the text
            ' reads "... waiting for your [Billing] approval for ... Bill no " followed by the
            ' bill number.
            lsReminderText = Session("VNDRCustonLabel") & " Bill Entries waiting for your [@] approval for " & Session("VNDRCustonLabel") & " Bill no "
            ' fdr_Reader is a class-level field rather than a local, so this method both opens it
            ' here and releases it in Finally.
            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))

            While fdr_Reader.Read
                ' Counted before the dismissal check and taken back in the Else, so rowCount ends
                ' as the number of rows actually added to the details table.
                rowCount += 1
                ldr_RW = Me.f_dtReminderDetails.NewRow
                li_Recs = CInt(CStr(fdr_Reader("CountVB") & ""))
                If li_Recs = 0 Then
                    Exit While
                End If
                lsLinkedID = fdr_Reader("VendorBillID").ToString & ""
                Dim lsReminderString As String = lsReminderText.Replace("@", fdr_Reader("WorkFlowType")) & " " & fdr_Reader("BillNumber").ToString
                ' The reminder id is the VendorBillID alone, without the workflow type, so one
                ' dismissal entry Chr(254) & "[VB]" & id & Chr(254) hides every workflow-type row
                ' for that bill.
                lsReminderName = lsLinkedID
                ldr_RW(0) = lsReminderString
                ldr_RW(1) = li_Recs
                ldr_RW(2) = "VB"
                ldr_RW(3) = lsReminderName
                ldr_RW(4) = Session("VNDRCustonLabel") & " Bill Entry Reminder"
                If Not fsRemoveRemindersString.Contains(CStr(Chr(254)) & "[" & ldr_RW(2) & "]" & ldr_RW(3) & "" & Chr(254)) Then
                    Me.f_dtReminderDetails.Rows.Add(ldr_RW)
                Else
                    rowCount = rowCount - 1
                End If
                lsReminderString = ""
            End While

            ' With no shown rows no summary row is added, so the whole group is absent from the
            ' summary.
            If rowCount > 0 Then
                ldr_RW = Me.f_dtReminderSummary.NewRow
                ldr_RW(0) = Session("VNDRCustonLabel") & " Bill Entry Reminder"
                ldr_RW(1) = Session("VNDRCustonLabel") & " Bill Entry Reminders (" & rowCount & ")"
                Me.f_dtReminderSummary.Rows.Add(ldr_RW)

            End If
        Catch ex As Exception
            ' A failure part-way leaves earlier detail rows in the table but adds no summary row
            ' for them, because the summary is only built after the loop.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try

    End Sub


    ''' <summary>
    ''' Same latest-step query shape as the vendor bill method, but over PTO requests and grouped by
    ''' employee rather than by request.
    ''' </summary>
    Private Sub fp_GetNonAppPTOEntries()

        '*** Check if there are any PTO requests for the supervisor have not been approved or rejecteed
        Dim ls_SQL As String
        Dim li_Recs As Integer
        Dim ldr_RW As DataRow
        Dim rowCount As Integer
        Try
            Dim lsReminderText As String
            Dim lsReminderName As String
            Dim lsLinkedID As String
            ' Grouped by EmployeeID and workflow type, so three pending requests from one employee
            ' in one type come back as one row with CountPTO = 3, which goes into column 1.
            ls_SQL = "SELECT  Count(*) as CountPTO, PTORequests.EmployeeID  , Workflow.WorkFlowType"
            ls_SQL = ls_SQL & " FROM PTORequests INNER JOIN "
            ls_SQL = ls_SQL & " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"
            ls_SQL = ls_SQL & " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            ls_SQL = ls_SQL & " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            ls_SQL = ls_SQL & " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            ls_SQL = ls_SQL & " LastWFItems.MaxofLastUpdated)"
            ls_SQL = ls_SQL & " WHERE (WorkFlow.EntryType = 16) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "

            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_SQL += " AND (WorkFlow.SentTo='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            ls_SQL += " ) WorkFlow "
            ls_SQL += " ON PTORequests.PTOID = WorkFlow.LinkedRecordID "
            ls_SQL += "  GROUP BY PTORequests.EmployeeID, Workflow.WorkFlowType;"
            ' No request number is available after grouping, so the employee id is appended after
            ' the text instead.
            lsReminderText = "PTO request waiting for your [@] approval "
            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))

            While fdr_Reader.Read
                rowCount += 1
                ldr_RW = Me.f_dtReminderDetails.NewRow
                li_Recs = CInt(CStr(fdr_Reader("CountPTO") & ""))
                If li_Recs = 0 Then
                    Exit While
                End If
                ' The employee id is the dismissal id, so dismissing it hides all that employee's
                ' pending requests, across every workflow type.
                lsLinkedID = (fdr_Reader("EmployeeID") & "")
                Dim lsReminderString As String = lsReminderText.Replace("@", fdr_Reader("WorkFlowType")) & " " & lsLinkedID
                lsReminderName = lsLinkedID
                ldr_RW(0) = lsReminderString
                ldr_RW(1) = li_Recs
                ldr_RW(2) = "PTO"
                ldr_RW(3) = lsReminderName
                ldr_RW(4) = "PTO request Reminder"
                If Not fsRemoveRemindersString.Contains(CStr(Chr(254)) & "[" & ldr_RW(2) & "]" & ldr_RW(3) & "" & Chr(254)) Then
                    Me.f_dtReminderDetails.Rows.Add(ldr_RW)
                Else
                    rowCount = rowCount - 1
                End If
                lsReminderString = ""
            End While
            If rowCount > 0 Then
                ldr_RW = Me.f_dtReminderSummary.NewRow
                ldr_RW(0) = "PTO request Reminder"
                ldr_RW(1) = "PTO request Reminders (" & rowCount & ")"
                Me.f_dtReminderSummary.Rows.Add(ldr_RW)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try


    End Sub


    ''' <summary>
    ''' Lists active to-do items whose RemindOn date is today or earlier. By default these are tasks
    ''' the user owns; when lbOthersTasksAssignedToMe is True they are tasks owned by someone else
    ''' and assigned to the user.
    ''' </summary>
    Private Sub fp_getToDoTasksReminders(Optional ByVal lbOthersTasksAssignedToMe As Boolean = False)

        Dim ldr_RW As DataRow
        Dim lsEntryType As String
        Dim lsSubject As String
        Dim rowCount As Integer
        Try
            Dim lsReminderName As String
            Dim lsLinkedID As String
            Dim ls_SQL As String
            Dim lidtToday As String
            Dim lstitle As String
            Dim lswhere As String
            Dim lsReminderText As String

            '*** Set Reminders text
            lidtToday = fs_StartDate
            ' The second filter excludes the user's own tasks, so a task the user owns and assigns
            ' to themself appears only under My tasks.
            If lbOthersTasksAssignedToMe = False Then
                lswhere = " ( OwnerID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' )  "
                lstitle = "ToDoTasks_MyTasks"
                lsReminderText = " (My tasks) "
            Else
                lswhere = " ( OwnerID <> '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' AND AssignedTo ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' )  "
                lstitle = "ToDoTasks_AssignedToMe"
                lsReminderText = " (Assigned to me) "
            End If

            '***********************************************
            '*** Check if there are any GT Reminders that have to be sent Today
            '***********************************************
            ls_SQL = "SELECT ToDoID, EntryType, Subject, StartDate, EndDate, Priority, RemindOn, OwnerID, LinkedRecordID "
            ' lswhere sits inside the outer parentheses and is joined with AND, so it must be one
            ' complete condition.
            ls_SQL = ls_SQL & " FROM ToDoTable WHERE ( " & lswhere & " AND ( RemindOn "
            ' SQL Server takes a quoted string date, while other providers get a #...# date
            ' literal; the same MakeUSDATE value goes into both forms.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' "<=" includes tasks whose reminder date is today.
                    ls_SQL = ls_SQL & "<= '" & MakeUSDATE(lidtToday, False) & "') "
                Case Else
                    ls_SQL = ls_SQL & "<= #" & MakeUSDATE(lidtToday, False) & "#) "
            End Select
            ls_SQL += "AND (Status='Active')"
            ls_SQL += ");"

            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))
            Dim dateEndDate As String

            While fdr_Reader.Read
                rowCount += 1
                ldr_RW = Me.f_dtReminderDetails.NewRow
                lsSubject = CStr(fdr_Reader("Subject") & "")
                lsEntryType = (fdr_Reader("EntryType") & "")
                ' Entry types 0 to 3 take their display label from session custom labels. Any
                ' other number is named by its enTables member, and a number with no member gives
                ' Nothing, so the name then starts with " Task:".
                Select Case lsEntryType
                    Case "0"
                        lsEntryType = Session("gs_Employee_CusLabels_0")
                    Case "1"
                        lsEntryType = Session("VNDRCustonLabel")
                    Case "2"
                        lsEntryType = Session("Client_CustomLabel")
                    Case "3"
                        lsEntryType = Session("gs_Project_CusLabels_0")
                    Case Else
                        lsEntryType = [Enum].GetName(GetType(enTables), CInt(lsEntryType))
                End Select
                lsReminderName = lsEntryType & " Task: " & lsSubject
                dateEndDate = (fdr_Reader("EndDate") & "")
                lstitle = "ToDoTasks"
                lsLinkedID = (fdr_Reader("ToDoID").ToString & "") & Chr(254) & fdr_Reader("EntryType") & Chr(254) & fdr_Reader("LinkedRecordID")
                ldr_RW(0) = lsReminderName
                ' An empty EndDate stays empty, since FormatDateTime cannot convert an empty
                ' string; otherwise the date is shown in the current culture's short form without
                ' the time.
                ldr_RW(1) = If(dateEndDate <> "", FormatDateTime(dateEndDate, DateFormat.ShortDate), dateEndDate)
                ldr_RW(2) = lstitle
                ldr_RW(3) = lsLinkedID
                ldr_RW(4) = "To Do Tasks" & lsReminderText
                If Not fsRemoveRemindersString.Contains(CStr(Chr(254)) & "[" & ldr_RW(2) & "]" & ldr_RW(3) & "" & Chr(254)) Then
                    Me.f_dtReminderDetails.Rows.Add(ldr_RW)
                Else
                    rowCount = rowCount - 1
                End If
            End While
            If rowCount > 0 Then
                ldr_RW = Me.f_dtReminderSummary.NewRow
                ' lsReminderText is the same text used in column 4 of the detail rows, e.g. "To Do
                ' Tasks (My tasks) ", so the summary and its details share one group name.
                ldr_RW(0) = "To Do Tasks" & lsReminderText
                ldr_RW(1) = "To Do Tasks" & lsReminderText & "(" & rowCount & ")"
                Me.f_dtReminderSummary.Rows.Add(ldr_RW)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try


    End Sub

    ''' <summary>
    ''' Lists active, uncompleted tasks whose EndDate is before today. piTasks 0 selects tasks the
    ''' user owns, and 1 selects tasks others own that are assigned to the user. Any other value
    ''' selects tasks linked with EntryType 3 to projects whose EmployeeID is the user.
    ''' </summary>
    Private Sub fp_getLateToDoTasksReminders(Optional ByVal piTasks As Int16 = 0)
        Dim ldr_RW As DataRow
        Dim rowCount As Integer
        Try
            Dim lsReminderName As String
            Dim lsLinkedID As String
            Dim ls_SQL As String
            Dim lidtToday As String
            Dim lstitle As String
            Dim lswhere As String
            Dim lsReminderText As String
            Dim lsSubject As String
            Dim lsEntryType As String

            lidtToday = fs_StartDate
            ls_SQL = "SELECT ToDoID, EntryType, Subject, StartDate, EndDate, Priority, RemindOn, OwnerID, LinkedRecordID "
            ls_SQL += " FROM ToDoTable "
            '**************************************************************************
            '****************Set title and summary text *******************************
            '**************************************************************************
            If piTasks = 0 Then
                ls_SQL += " WHERE ( OwnerID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' )  "
                lstitle = "ToDoTasks_Late_MyTasks"
                lsReminderText = " (My tasks) "
            ElseIf piTasks = 1 Then
                ls_SQL += " WHERE ( OwnerID <> '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' AND AssignedTo ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' )  "
                lstitle = "ToDoTasks_Late_Assigned_To_Me"
                lsReminderText = " (Assigned to me) "
            Else
                ' The join reaches the project through LinkedRecordID, so only tasks whose linked
                ' record is a project id can match.
                ls_SQL += " INNER JOIN Project ON Project.ProjectID = ToDoTable.LinkedRecordID "
                ls_SQL += " WHERE ToDoTable.EntryType = 3 AND Project.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "'"
                lstitle = "ToDoTasks_Late_Projects_I_Manage"
                lsReminderText = " (" & Session("gs_Project_CusLabels_0") & "s I Manage) "
            End If

            ' Each branch above ends inside a WHERE clause, so this shared tail can start with
            ' AND.
            ls_SQL = ls_SQL & " AND DateCompleted IS NULL AND EndDate IS NOT NULL "
            ls_SQL = ls_SQL & " AND ( EndDate "

            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' Strict "<" means a task due today is not yet late, while the reminder query
                    ' in fp_getToDoTasksReminders includes today with "<=".
                    ls_SQL = ls_SQL & "< '" & MakeUSDATE(lidtToday, False) & "') "
                Case Else
                    ls_SQL = ls_SQL & "< #" & MakeUSDATE(lidtToday, False) & "#) "
            End Select
            ls_SQL = ls_SQL & "AND (Status='Active')"
            ls_SQL += ";"
            fdr_Reader = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))
            Dim dateEndDate As String
            While fdr_Reader.Read
                rowCount += 1
                ldr_RW = Me.f_dtReminderDetails.NewRow
                lsSubject = CStr(fdr_Reader("Subject") & "")
                lsEntryType = (fdr_Reader("EntryType") & "")
                Select Case lsEntryType
                    Case "0"
                        lsEntryType = Session("gs_Employee_CusLabels_0")
                    Case "1"
                        lsEntryType = Session("VNDRCustonLabel")
                    Case "2"
                        lsEntryType = Session("Client_CustomLabel")
                    Case "3"
                        lsEntryType = Session("gs_Project_CusLabels_0")
                    Case Else
                        lsEntryType = [Enum].GetName(GetType(enTables), CInt(lsEntryType))
                End Select
                lsReminderName = lsEntryType & "Task : " & lsSubject
                dateEndDate = (fdr_Reader("EndDate") & "")
                lsLinkedID = (fdr_Reader("ToDoID").ToString & "") & Chr(254) & fdr_Reader("EntryType") & Chr(254) & fdr_Reader("LinkedRecordID")
                ldr_RW(0) = lsReminderName
                ldr_RW(1) = If(dateEndDate <> "", FormatDateTime(dateEndDate, DateFormat.ShortDate), dateEndDate)
                ldr_RW(2) = lstitle
                ldr_RW(3) = lsLinkedID
                ldr_RW(4) = "Late To Do Tasks" & lsReminderText
                If Not fsRemoveRemindersString.Contains(CStr(Chr(254)) & "[" & ldr_RW(2) & "]" & ldr_RW(3) & "" & Chr(254)) Then
                    Me.f_dtReminderDetails.Rows.Add(ldr_RW)
                Else
                    rowCount = rowCount - 1
                End If

            End While
            ' The summary count covers only the variant selected by piTasks; each call adds at
            ' most one summary row, for its own variant.
            If rowCount > 0 Then
                ldr_RW = Me.f_dtReminderSummary.NewRow
                ldr_RW(0) = "Late To Do Tasks" & lsReminderText
                ldr_RW(1) = "Late To Do Tasks" & lsReminderText & "(" & rowCount & ")"
                Me.f_dtReminderSummary.Rows.Add(ldr_RW)
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try

    End Sub
End Class
