' Collects reminder rows for the current user from the database: recurring projects that are due
' for billing, time entries awaiting the user's workflow approval, time entries not yet submitted,
' and expense entries awaiting approval. Each method builds a SQL string from session values, runs
' it through gf_ExecuteReader on Session("cnGlobal") into the shared field fdr_Reader, and appends
' rows to f_dtReminderDetails. Detail rows always use the same five columns: message, value,
' category key, project ID and group title. The three Sub methods also add one count row per group
' to f_dtReminderSummary and skip any item whose key appears in fsRemoveRemindersString. Because
' every method reuses fdr_Reader, calls must run one after another, never overlapping.
Imports System.Data.OleDb
Imports System.Web.UI

Partial Public Class Reminders
    Inherits BasePage


    ''------------------------------------------------------------------------------------------------------
    '' This following function is for recurring  
    ''------------------------------------------------------------------------------------------------------
    Private Function fp_getRecurringProjects(ByRef f_dtReminderDetails As DataTable, ByRef ld_GrandTotal As Decimal) As Integer

        Dim lrow_Details As DataRow
        Dim lb_ResourceAllocatedToProject As Boolean = True
        Dim ls_SQLString As String

        ' The BAS and LITE flavors skip the security lookup and treat the user as allocated to all
        ' projects, so no project restriction join is added for them.
        If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
            lb_ResourceAllocatedToProject = True
        Else
            lb_ResourceAllocatedToProject = gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 12)
        End If

        ls_SQLString = "SELECT ProjectID, ProjectConType, ProjectConAmt,ProjectBillSchedFreq, ProjectBillSchedRecurrAmt, ProjectStartDate "
        ls_SQLString += "FROM Project "
        ' When the setting is off, security is on and the user is not SUPERVISOR, only projects
        ' linked to the user by an EmployeeControl row with ControlType 1 are read.
        If ((Not lb_ResourceAllocatedToProject) And (Session("gb_SecurityOn") = True)) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
            ls_SQLString += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
            ls_SQLString += "ON Project.ProjectID = EC.ControlID "
        End If
        ls_SQLString += "WHERE  (ProjectConType = 'Recurring' OR ProjectConType = 'Recurring With Cap' OR ProjectConType = 'Recurring + Expense'  OR ProjectConType = 'Recurring + Hourly') AND (ProjectStatus = 'Active') "
        If Not gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 4) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
            ls_SQLString += " AND (Project.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "
        End If

        ls_SQLString += ";"

        ' The outer reader stays open while a scalar query runs for each project inside the loop.
        fdr_Reader = gf_ExecuteReader(ls_SQLString, Session("cnGlobal"))
        ' Check the Next invoice Date is equal to today 
        fi_Counter = 0
        Dim ls_ProjectID As String
        Dim ls_ProjectBillSchedFreq As String
        Dim ld_LastInvoiceDate As Date

        Dim ls_LastInvoiceDate As String
        While fdr_Reader.Read()


            Dim ld_BillingAmount As Decimal = 0
            ls_ProjectID = fdr_Reader("ProjectID")
            ls_ProjectBillSchedFreq = fdr_Reader("ProjectBillSchedFreq").ToString
            Dim ls_SQLString1 As String
            ' The per-project last-invoice query repeats the project restriction for PRO and ENT
            ' flavors, so invoices on projects outside the user's control are ignored.
            If Not gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 12) And (If(Session("gs_ProdFlavor") = "PRO" OrElse Session("gs_ProdFlavor") = "ENT", True, False)) And (Session("gb_SecurityOn") = True) And (Session("gs_UserID").ToUpper <> "SUPERVISOR") Then
                ls_SQLString1 = "SELECT Max(InvoiceDate) as IDate FROM "
                ls_SQLString1 += "TransactionTable "
                ls_SQLString1 += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                ls_SQLString1 += "ON TransactionTable.ProjectID = EC.ControlID "
                ls_SQLString1 += "WHERE (ProjectID = '" & Replace(ls_ProjectID, "'", "''") & "') "
                ' Only invoiced transactions count: PayID must be null and the invoice number must
                ' not be '0'.
                ls_SQLString1 += "AND (PayID IS NULL) AND (TransactionInvNum <> '0');"
            Else
                ls_SQLString1 = "SELECT Max(InvoiceDate) as IDate FROM TransactionTable WHERE (ProjectID = '" & Replace(ls_ProjectID, "'", "''") & "') "
                ls_SQLString1 += "AND (PayID IS NULL) AND (TransactionInvNum <> '0');"
            End If

            ' If there is no last Invoice Date then use the project start Date
            ls_LastInvoiceDate = gf_ExecuteQueryScalar(ls_SQLString1, Session("cnGlobal"))
            ' An empty scalar result means the project has no qualifying invoice. The project
            ' start date is used instead, or today when that is null too.
            If ls_LastInvoiceDate = "" Then
                If IsDBNull(fdr_Reader("ProjectStartDate")) Then
                    ls_LastInvoiceDate = Today
                Else
                    ls_LastInvoiceDate = fdr_Reader("ProjectStartDate")
                End If
            End If
            ' The string is converted to a Date implicitly, so the text must parse as a date in
            ' the current culture.
            ld_LastInvoiceDate = ls_LastInvoiceDate

            ' Moves the last invoice date forward by one billing period to get the next due date.
            ' For example, a BIWEEKLY project last invoiced 20 days ago gets a next date 6 days
            ' ago, so it is due. AddMonths keeps the day of the month where it can, so the 31st
            ' followed by a 30-day month lands on the 30th.
            Select Case ls_ProjectBillSchedFreq.ToUpper
                Case "WEEKLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddDays(7)
                Case "BIWEEKLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddDays(14)
                Case "SEMIMONTHLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddDays(15)
                Case "MONTHLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddMonths(1)
                Case "BIMONTHLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddMonths(2)
                Case "QUARTERLY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddMonths(3)
                Case "SEMI-ANNUALY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddMonths(6)
                Case "ANNUALY"
                    ld_LastInvoiceDate = ld_LastInvoiceDate.AddMonths(12)
                Case "UPON LIMIT"
                    ' "UPON LIMIT" and any unrecognised frequency put the next date a year from
                    ' now, so such projects are never due here.
                    ld_LastInvoiceDate = Now.AddMonths(12)
                Case Else
                    ld_LastInvoiceDate = Now.AddMonths(12)
            End Select

            ' A project is due when its next date is today or earlier, however many periods have
            ' been missed.
            If ld_LastInvoiceDate <= Date.Today Then
                fi_Counter = fi_Counter + 1
                lrow_Details = f_dtReminderDetails.NewRow

                ' A null or zero recurring amount leaves the billing amount at 0.
                If Not IsDBNull(fdr_Reader("ProjectBillSchedRecurrAmt")) Then
                    If fdr_Reader("ProjectBillSchedRecurrAmt") <> 0 Then
                        ld_BillingAmount = fdr_Reader("ProjectBillSchedRecurrAmt")
                    End If
                End If

                ld_BillingAmount = Format(ld_BillingAmount, "Currency")
                ld_GrandTotal += ld_BillingAmount
                Dim ls_temp As String
                Dim rowString As String

                rowString = " Process Invoice for " & ls_ProjectID
                ls_temp = ls_ProjectID

                ' Column 1 holds the formatted currency text, while ld_GrandTotal accumulates the
                ' numeric amount.
                lrow_Details.Item(0) = rowString
                lrow_Details.Item(1) = Format(ld_BillingAmount, "Currency")
                lrow_Details.Item(2) = "Billing"
                lrow_Details.Item(3) = ls_temp
                lrow_Details.Item(4) = "Billing Reminders"
                ' A zero-amount project is not added and the counter increment is undone, so the
                ' returned count matches the rows added.
                If ld_BillingAmount = 0 Then
                    fi_Counter -= 1
                Else
                    f_dtReminderDetails.Rows.Add(lrow_Details)
                End If

            End If

        End While


        Return fi_Counter

    End Function


    ''------------------------------------------------------------------------------------------------------
    '' This following function is for Non-Approved Time Entries  
    ''------------------------------------------------------------------------------------------------------
    Private Sub fp_GetNonAppTimeEntries()
        Dim lrow_Details As DataRow

        Try
            Dim ls_ObjectID As String = "ProjectID"
            Dim ls_SQLString As String
            ' The inner query picks, for each linked record and workflow type, the workflow row
            ' with the latest LastUpdated value. It keeps only those with EntryType 8 and action 1
            ' or 3; time entries joined to them are then counted per project and type.
            ls_SQLString = "SELECT Count(TimeEntry.Ahours) AS CountTE, TimeEntry." & ls_ObjectID & ", Workflow.WorkFlowType"
            ls_SQLString += " FROM TimeEntry INNER JOIN "
            ls_SQLString += " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"

            ls_SQLString += " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            ls_SQLString += " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            ls_SQLString += " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            ls_SQLString += " LastWFItems.MaxofLastUpdated)"
            ls_SQLString += " WHERE (WorkFlow.EntryType = 8) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "
            ' Non-supervisors see only workflow items sent to their own user ID, while SUPERVISOR
            ' sees items for everyone.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_SQLString += " AND (WorkFlow.SentTo='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            ls_SQLString += " ) WorkFlow "

            ' With the SQL provider the IDs match directly. Other providers store TEID with
            ' braces, so the linked ID is wrapped in '{' and '}' before comparing.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SQLString += " ON TimeEntry.TEID=WorkFlow.LinkedRecordID "
            Else
                ls_SQLString += " ON TimeEntry.TEID=('{' + WorkFlow.LinkedRecordID + '}') "
            End If

            ls_SQLString += "  GROUP BY TimeEntry." & ls_ObjectID & ", WorkFlow.WorkFlowType;"

            Dim ls_TempMessage As String
            ' ls_ObjectID is fixed to "ProjectID", so the IIf always picks the project custom
            ' label.
            ls_TempMessage = "Time Entries waiting for your [@] approval for " & IIf(ls_ObjectID = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))

            fdr_Reader = gf_ExecuteReader(ls_SQLString, Session("cnGlobal"))
            Dim li_Value As Integer
            Dim ls_temp As String
            Dim ls_ObjectValue As String
            Dim i As Integer
            Dim rowString As String
            While fdr_Reader.Read()
                ' i counts rows actually added: it is incremented for every row read and
                ' decremented for each skipped row.
                i += 1
                lrow_Details = f_dtReminderDetails.NewRow

                li_Value = fdr_Reader("CountTE") & ""
                ' A zero count is skipped and not counted, and the following rows are still read.
                If li_Value = 0 Then
                    i = i - 1
                    Continue While
                Else
                    ls_temp = fdr_Reader(ls_ObjectID) & ""
                    ' The "@" placeholder becomes the workflow type, so a type "Manager" yields
                    ' "waiting for your [Manager] approval", followed by the project ID.
                    rowString = ls_TempMessage.Replace("@", fdr_Reader("WorkFlowType")) & " " & ls_temp
                    ls_ObjectValue = ls_temp
                    lrow_Details.Item(0) = rowString
                    lrow_Details.Item(1) = li_Value
                    lrow_Details.Item(2) = "TimeEntry"
                    lrow_Details.Item(3) = ls_ObjectValue
                    lrow_Details.Item(4) = "Time Entry Reminders"
                    ' A reminder the user has dismissed is matched by the key Chr(254) & "[" &
                    ' category & "]" & ID & Chr(254). For example, "[TimeEntry]P1" between two
                    ' Chr(254) characters hides the row for project P1, and that row is not
                    ' counted.
                    If fsRemoveRemindersString.Contains(Chr(254) & "[" & lrow_Details(2) & "]" & lrow_Details(3) & "" & Chr(254)) Then
                        i = i - 1
                    Else
                        f_dtReminderDetails.Rows.Add(lrow_Details)
                    End If

                    rowString = ""
                End If
            End While
            ' The summary row is added only when at least one detail row was added, and its text
            ' carries the count in parentheses.
            If i > 0 Then
                lrow_Details = f_dtReminderSummary.NewRow
                lrow_Details.Item(0) = "Time Entry Reminders"
                lrow_Details.Item(1) = "Time Entry Reminders " & "(" & i & ")"
                f_dtReminderSummary.Rows.Add(lrow_Details)
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so rows added before the failure remain in the
            ' tables.
            gp_LogExceptionHandler(ex)
        Finally
            ' The reader is closed in every case, leaving fdr_Reader free for the next method.
            Call gp_CloseReader(fdr_Reader)
            lrow_Details = Nothing
        End Try
    End Sub
    ''------------------------------------------------------------------------------------------------------
    '' This following function is for Non-Submitted Time Entries  
    ''------------------------------------------------------------------------------------------------------
    Private Sub fp_GetUnSubmittedTimeEntries()

        ' Holds the summed hours as text, taken straight from the SumTE column.
        Dim li_Value As String
        Dim lrow_Details As DataRow
        Try
            Dim ls_ObjectID As String = "ProjectID"
            Dim ls_SQLString As String
            Dim ls_TempMessage As String
            ' SUPERVISOR sums unsubmitted entries of all employees that have no VendorBillID.
            ' Other users sum only their own entries, matched on the upper-cased user ID, with no
            ' VendorBillID condition.
            If Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                ls_SQLString = "SELECT SUM(Ahours) as SumTE, Timeentry." & ls_ObjectID & " "
                ls_SQLString += " FROM TimeEntry WHERE "
                ls_SQLString += " TimeEntry.ApprovalStatus = 0 "
                ls_SQLString += " AND (VendorBillID IS NULL) GROUP BY " & ls_ObjectID & " ;"
                ls_TempMessage = "Time Entries waiting for submission for " & IIf(ls_ObjectID = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))

            Else

                ls_SQLString = "SELECT SUM(Ahours) as SumTE ,Timeentry." & ls_ObjectID & " "
                ls_SQLString += " FROM TimeEntry WHERE "
                ls_SQLString += " TimeEntry.ApprovalStatus = 0" & " AND TimeEntry.EmployeeID = '" & Session("gs_UserID").ToString.ToUpper.Replace("'", "''") & "'" & " GROUP BY " & ls_ObjectID & " ;"
                ls_TempMessage = "Time Entries waiting for submission for " & IIf(ls_ObjectID = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))
            End If
            fdr_Reader = gf_ExecuteReader(ls_SQLString, Session("cnGlobal"))
            Dim ls_temp As String
            Dim ls_ObjectValue As String
            Dim i As Integer
            Dim rowString As String
            While fdr_Reader.Read()
                i += 1
                lrow_Details = f_dtReminderDetails.NewRow

                ' Appending "" turns a null sum into an empty string instead of DBNull.
                li_Value = fdr_Reader("SumTE") & ""
                ls_temp = fdr_Reader(ls_ObjectID) & ""

                rowString = ls_TempMessage & " " & ls_temp
                ls_ObjectValue = ls_temp
                lrow_Details.Item(0) = rowString
                lrow_Details.Item(1) = li_Value
                lrow_Details.Item(2) = "UnSubmittedTimeEntry"
                lrow_Details.Item(3) = ls_ObjectValue
                lrow_Details.Item(4) = "Time Entry Un-Submitted Reminders"
                ' Rows the user has dismissed, keyed "[UnSubmittedTimeEntry]" plus the project ID
                ' between Chr(254) characters, are skipped and not counted.
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & lrow_Details(2) & "]" & lrow_Details(3) & "" & Chr(254)) Then
                    i = i - 1
                Else
                    f_dtReminderDetails.Rows.Add(lrow_Details)
                End If

                rowString = ""
            End While

            ' As with the other groups, the summary row is written only when the count is above
            ' zero.
            If i > 0 Then
                lrow_Details = f_dtReminderSummary.NewRow
                lrow_Details.Item(0) = "Time Entry Un-Submitted Reminders"
                lrow_Details.Item(1) = "Time Entry Un-Submitted Reminders " & "(" & i & ")"
                f_dtReminderSummary.Rows.Add(lrow_Details)
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        Finally
            Call gp_CloseReader(fdr_Reader)
            lrow_Details = Nothing
        End Try
    End Sub

    ''------------------------------------------------------------------------------------------------------
    '' This following function is for Non Approved Expense Entries  
    ''------------------------------------------------------------------------------------------------------
    Private Sub fp_GetNonAppExpenseEntries()
        Try
            Dim ls_ObjectID As String = "ProjectID"
            Dim ls_SQLString As String

            ls_SQLString = "SELECT Count(*) as CountEL, Expenselog." & ls_ObjectID & ",  Workflow.WorkFlowType"
            ls_SQLString += " FROM Expenselog INNER JOIN "
            ls_SQLString += " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"

            ls_SQLString += " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            ls_SQLString += " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            ls_SQLString += " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            ls_SQLString += " LastWFItems.MaxofLastUpdated)"
            ls_SQLString += " WHERE (WorkFlow.EntryType = 7) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_SQLString += " AND (WorkFlow.SentTo='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            ls_SQLString += " ) WorkFlow "

            ' Matches the SQL-provider and braced-ID join forms used for time entries, here on
            ' ELID.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SQLString += " ON Expenselog.ELID=WorkFlow.LinkedRecordID "
            Else
                ls_SQLString += " ON Expenselog.ELID=('{' + WorkFlow.LinkedRecordID + '}') "
            End If

            ls_SQLString += " GROUP BY Expenselog." & ls_ObjectID & ", Workflow.WorkFlowType;"

            Dim ls_TempMessage As String
            ls_TempMessage = "Expense Entries waiting for your [@] approval for " & IIf(ls_ObjectID = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))

            fdr_Reader = gf_ExecuteReader(ls_SQLString, Session("cnGlobal"))
            Dim li_Value As Integer
            Dim lrow_Details As DataRow
            Dim ls_temp As String
            Dim ls_ObjectValue As String
            Dim i As Integer = 0
            Dim rowString As String
            While fdr_Reader.Read()
                i += 1
                lrow_Details = f_dtReminderDetails.NewRow

                li_Value = fdr_Reader("CountEL") & ""
                If li_Value = 0 Then
                    Exit While
                Else
                    ls_temp = fdr_Reader(ls_ObjectID) & ""
                    ' The "@" placeholder becomes the workflow type, as in the time-entry message.
                    rowString = ls_TempMessage.Replace("@", fdr_Reader("WorkFlowType")) & " " & ls_temp
                    ls_ObjectValue = ls_temp
                    lrow_Details.Item(0) = rowString
                    lrow_Details.Item(1) = li_Value
                    lrow_Details.Item(2) = "ExpenseLog"
                    lrow_Details.Item(3) = ls_ObjectValue
                    lrow_Details.Item(4) = "Expense Entry Reminder"
                    ' Dismissed expense reminders use the category key "ExpenseLog" in the same
                    ' Chr(254)-delimited format.
                    If fsRemoveRemindersString.Contains(Chr(254) & "[" & lrow_Details(2) & "]" & lrow_Details(3) & "" & Chr(254)) Then
                        i = i - 1
                    Else
                        f_dtReminderDetails.Rows.Add(lrow_Details)
                    End If

                    rowString = ""
                End If
            End While

            ' The summary row's column 0 must equal the detail rows' group title "Expense Entry
            ' Reminder" so the two tables line up.
            If i > 0 Then
                lrow_Details = f_dtReminderSummary.NewRow
                lrow_Details.Item(0) = "Expense Entry Reminder"
                lrow_Details.Item(1) = "Expense Entry Reminders " & "(" & i & ")"
                f_dtReminderSummary.Rows.Add(lrow_Details)
            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex)

        Finally
            ' The reader is closed even after an exception, so later methods can reuse fdr_Reader.
            Call gp_CloseReader(fdr_Reader)

        End Try

    End Sub

End Class
