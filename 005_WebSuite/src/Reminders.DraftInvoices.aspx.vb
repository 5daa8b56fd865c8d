' Builds reminder rows for draft invoices and for billing that is due, adding detail rows to
' f_dtReminderDetails and one summary row per group to f_dtReminderSummary. Each group's query is
' narrowed by session security flags and per-module security settings unless the user is
' SUPERVISOR. A reminder whose key appears in fsRemoveRemindersString is left out and is not
' counted. Due billing merges three sources: billing schedule rows up to fs_StartDate,
' non-recurring projects whose billing frequency has elapsed since their last invoice, and the
' count returned by fp_getRecurringProjects. Errors are logged, not rethrown, and the shared
' fdr_Reader is closed in every case.
Partial Public Class Reminders
    Inherits BasePage

    Private Sub fp_getDraftInv()
        Dim ldr_DraftInvRow As DataRow
        Dim ls_InvTotal As Double = 0.0
        Dim li_count As Integer = 0
        Dim ls_amount, ls_name, ls_number, ls_fullname As String
        Dim ls_Linetotal, ls_Readname, ls_RemoveString As String
        Dim lb_Ok As Boolean = True

        Try
            ' BAS and LITE sessions skip the EmployeeControl restriction; other flavors read
            ' setting 11 of the InvoiceReview module.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                lb_Ok = True
            Else
                lb_Ok = gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 11)
            End If
            ls_Readname = _
                "SELECT Sum(TransactionTable.TransactionInvBillAmt) AS cAmount "
            ' The restriction applies only when setting 11 is off, security is on and the user is
            ' not SUPERVISOR. The inner join then keeps transactions whose project is one of the
            ' user's ControlType 1 controls. Single quotes in the user ID are doubled so the value
            ' stays inside the SQL literal.
            If Not lb_Ok And (Session("gb_SecurityOn") = True) And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_Readname &= " FROM (TransactionTable "
                ls_Readname &= " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                ls_Readname &= " ON TransactionTable.ProjectID = EC.ControlID "
                ls_Readname &= " )"
            Else
                ls_Readname &= " FROM TransactionTable "
            End If
            ' This is a second, independent restriction that keeps only projects whose EmployeeID
            ' is the current user. It is added when setting 5 is off for a non-SUPERVISOR user
            ' with security on. Each branch ends the text so that the draft conditions below can
            ' be appended after WHERE or AND.
            If (Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR") AndAlso Not gf_GetSingleSecuritySetting(SecurityModuleID.InvoiceReview, 5) Then
                ls_Readname &= " INNER JOIN (SELECT ProjectID AS PID, EmployeeID as EID FROM Project) AS Prj ON TransactionTable.ProjectID = Prj.PID "
                ls_Readname = ls_Readname & " WHERE EID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' AND "
            Else
                ls_Readname = ls_Readname & " WHERE "
            End If
            ' IsDraft = -1 matches a true boolean stored as -1. Transactions that already have a
            ' PayID are excluded.
            ls_Readname = ls_Readname & "TransactionTable.IsDraft=-1 AND "
            ls_Readname = ls_Readname & " TransactionTable.PayID Is Null "
            ' Grouping by invoice number makes each reader row one invoice's summed amount. The
            ' row count is therefore the number of draft invoices, for example sums 100, 250 and
            ' 50 give li_count 3 and a total of 400.
            ls_Readname &= "GROUP BY TransactionTable.TransactionInvNum;"
            fdr_Reader = gf_ExecuteReader(ls_Readname, Session("cnGlobal"))
            While fdr_Reader.Read
                li_count = li_count + 1
                ls_InvTotal = ls_InvTotal + fdr_Reader.Item(0)
            End While
            fdr_Reader.Close()
            If (li_count > 0) Then
                ldr_DraftInvRow = f_dtReminderDetails.NewRow
                ls_number = CStr(li_count)
                ls_name = " You have " & ls_number & " Draft Invoices"

                ls_amount = ls_InvTotal
                ' The Double total is turned into text and formatted as currency for the detail
                ' row.
                ls_amount = Format(ls_amount, "Currency")

                ls_Linetotal = "Invoice"
                ' ls_Readname is reused to hold the count, so the dismissal key becomes
                ' "[Invoice]3". When the number of drafts changes, the key changes, and a
                ' dismissed reminder shows again.
                ls_Readname = ls_number

                ls_fullname = ls_name & vbTab & ls_amount & vbTab & ls_Linetotal & vbTab & ls_Readname

                ldr_DraftInvRow(0) = ls_name
                ldr_DraftInvRow(1) = ls_amount
                ldr_DraftInvRow(2) = ls_Linetotal
                ldr_DraftInvRow(3) = ls_Readname
                ldr_DraftInvRow(4) = "Draft Invoices"

                ls_RemoveString = fsRemoveRemindersString

                ' Dismissed reminders are stored as keys of the form "[Type]Key", each bounded by
                ' Chr(254).
                If Not ls_RemoveString.Contains(Chr(254) & "[" & ls_Linetotal & "]" & ls_Readname & Chr(254)) Then
                    f_dtReminderDetails.Rows.Add(ldr_DraftInvRow)
                Else
                    ' Zeroing the count stops the summary row below from being added for a
                    ' dismissed reminder.
                    li_count = 0
                End If

            End If
            If li_count > 0 Then
                ldr_DraftInvRow = f_dtReminderSummary.NewRow
                ldr_DraftInvRow(0) = "Draft Invoices"
                ldr_DraftInvRow(1) = "Draft Invoices" & " (" & li_count.ToString & ")"
                f_dtReminderSummary.Rows.Add(ldr_DraftInvRow)
            End If

        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so any rows added before the failure stay in
            ' the tables.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

    Private Sub fp_GetDueBilling()
        Dim ldr_BillRow As DataRow
        Dim ls_QueryString, ls_Name, ls_ScalarAmount As String
        Dim ls_Amount, ls_ProjectNumber, ls_Readname As String
        Dim lui_BDSCounter As Guid
        Dim li_counter As Integer = 0
        Dim ldec_TotalBillAmount As Decimal = 0.0
        Dim ls_Frequency, ls_LastBilled As String
        Dim ldt_LastDate As Date

        Dim ds_Dataset As DataTable

        Try


            ' fs_StartDate is the cutoff date; CDate parses it before it is written as a
            ' provider-specific date literal.
            ls_QueryString = fs_StartDate


            'Get Billings that are saved but not pending payment.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' The SQL provider uses plain SELECT with an ISO date string; the other branch
                ' uses DISTINCTROW and #date# literals in Access syntax.
                ls_Readname = "Select BSDCounter, BillingScheduleDetail.ProjectID, BSDBillNum, "
            Else
                ls_Readname = "Select DISTINCTROW BSDCounter, BillingScheduleDetail.ProjectID, BSDBillNum, "
            End If

            ls_Readname = ls_Readname & " BSDAmount, BSDNotes, "
            ls_Readname = ls_Readname & " BSDDate, TransactionID, "
            ls_Readname = ls_Readname & " BSDStatus, calc_BSDNetBill"
            ls_Readname = ls_Readname & " FROM BillingScheduleDetail"
            ls_Readname = ls_Readname & " INNER JOIN Project On BillingScheduleDetail.ProjectID = Project.ProjectID"
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ls_Readname = ls_Readname & " WHERE (((BillingScheduleDetail.BSDDate)<= '" & gf_ConvertDateToISOFormat(CDate(ls_QueryString)) & "') AND"
            Else
                ls_Readname = ls_Readname & " WHERE (((BillingScheduleDetail.BSDDate)<= #" & MakeUSDATE(CDate(ls_QueryString), False) & "#) AND"
            End If
            If Not gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 4) And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_Readname = ls_Readname & " (Project.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') AND"
            End If
            ls_Readname = ls_Readname & " ((BillingScheduleDetail.BSDStatus) Is Null)) OR "
            ls_Readname = ls_Readname & " (((BillingScheduleDetail.BSDStatus)<>'P'));"

            fdr_Reader = gf_ExecuteReader(ls_Readname, Session("cnGlobal"))
            While fdr_Reader.Read
                li_counter = li_counter + 1
                ldr_BillRow = f_dtReminderDetails.NewRow
                ' Appending "" turns a DBNull value into an empty string before use.
                ls_ProjectNumber = fdr_Reader("ProjectID") & ""
                lui_BDSCounter = fdr_Reader("BSDCounter")
                ls_Amount = fdr_Reader("BSDAmount") & ""
                ls_Amount = Format(ls_Amount, "Currency")
                ls_Name = " Process Invoice for " & ls_ProjectNumber
                ldr_BillRow(0) = ls_Name
                ldr_BillRow(1) = ls_Amount
                ldec_TotalBillAmount = ldec_TotalBillAmount + CDec(ls_Amount)
                ldr_BillRow(2) = "Billing"
                ldr_BillRow(3) = ls_ProjectNumber
                ldr_BillRow(4) = "Billing Reminders"

                ' Schedule rows with a zero amount are dropped, and the counter increment made for
                ' them is undone.
                If ls_Amount = 0 Then
                    li_counter -= 1
                    'Skip the this row
                Else
                    ' The key "[Billing]ProjectID" matches the dismissal format, so dismissing one
                    ' project hides all of its billing rows.
                    If Not fsRemoveRemindersString.Contains(Chr(254) & "[" & ldr_BillRow(2) & "]" & ldr_BillRow(3) & "" & Chr(254)) Then
                        f_dtReminderDetails.Rows.Add(ldr_BillRow)
                    Else
                        li_counter -= 1
                    End If


                End If

            End While


            '' Modified Code For E - Recurring maintanence and check these are already billed or not

            ls_QueryString = "SELECT ProjectID, ProjectBillSchedFreq, ProjectBillSchedRecurrAmt FROM Project "
            ls_QueryString = ls_QueryString + "WHERE ProjectBillSchedFreq IS NOT NULL "

            ' Recurring contract types are left out here because fp_getRecurringProjects counts
            ' them at the end of the method.
            ls_QueryString = ls_QueryString + "AND NOT(ProjectConType = 'Recurring' OR ProjectConType = 'Recurring With Cap' OR ProjectConType = 'Recurring + Expense' OR ProjectConType = 'Recurring + Hourly') "
            If Not gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 4) And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_QueryString = ls_QueryString + "AND (Project.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
            End If
            ls_QueryString = ls_QueryString + ";"

            ' The per-project last invoice date is loaded once into a DataTable and then looked up
            ' in memory for each project. When setting 12 is off for a PRO or ENT user with
            ' security on, only the user's ControlType 1 projects are included. Invoice number '0'
            ' and paid transactions are ignored.
            If Not gf_GetSingleSecuritySetting(SecurityModuleID.BillingFunction, 12) And (Session("gs_ProdFlavor") = "PRO" OrElse Session("gs_ProdFlavor") = "ENT") And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ls_ProjectNumber = "SELECT Max(InvoiceDate) as IDate,ProjectID FROM "
                ls_ProjectNumber = ls_ProjectNumber & "TransactionTable "
                ls_ProjectNumber = ls_ProjectNumber & "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = 1 AND EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                ls_ProjectNumber = ls_ProjectNumber & "ON TransactionTable.ProjectID = EC.ControlID "
                ls_ProjectNumber = ls_ProjectNumber & "WHERE  (PayID IS NULL) AND (TransactionInvNum <> '0')  Group By ProjectID  ;"
            Else
                ls_ProjectNumber = "SELECT Max(InvoiceDate) as IDate,ProjectID FROM "
                ls_ProjectNumber = ls_ProjectNumber & "TransactionTable "
                ls_ProjectNumber = ls_ProjectNumber & "WHERE "
                ls_ProjectNumber = ls_ProjectNumber & " (PayID IS NULL) AND (TransactionInvNum <> '0')  Group By ProjectID ;"
            End If

            ds_Dataset = gf_GetDataTable2(CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection), ls_ProjectNumber, True)

            ' The first reader is closed before fdr_Reader is reassigned to the project query.
            Call gp_CloseReader(fdr_Reader)

            fdr_Reader = gf_ExecuteReader(ls_QueryString, Session("cnGlobal"))
            While fdr_Reader.Read
                ls_ProjectNumber = fdr_Reader("ProjectID") & ""
                ls_Frequency = fdr_Reader("ProjectBillSchedFreq") & ""
                ' If a project has no matching invoice rows, Compute returns DBNull, which becomes
                ' "". That project is then skipped, so a project that has never been invoiced gets
                ' no frequency reminder.
                ls_LastBilled = ds_Dataset.Compute("MAX(IDate)", "ProjectID='" & ls_ProjectNumber & "'") & ""
                If ls_LastBilled <> "" Then
                    ldt_LastDate = CDate(ls_LastBilled)
                    ' The next billing date is the last invoice date plus one period. For example,
                    ' MONTHLY with the last invoice 40 days ago is due about 10 days ago and
                    ' counts. WEEKLY with the last invoice 5 days ago is due in 2 days and is
                    ' skipped. Frequency text must match these case labels exactly after ToUpper.
                    Select Case ls_Frequency.ToUpper
                        Case "WEEKLY"
                            ldt_LastDate = ldt_LastDate.AddDays(7)
                        Case "BIWEEKLY"
                            ldt_LastDate = ldt_LastDate.AddDays(14)
                        Case "SEMIMONTHLY"
                            ldt_LastDate = ldt_LastDate.AddDays(15)
                        Case "MONTHLY"
                            ldt_LastDate = ldt_LastDate.AddMonths(1)
                        Case "BIMONTHLY"
                            ldt_LastDate = ldt_LastDate.AddMonths(2)
                        Case "QUARTERLY"
                            ldt_LastDate = ldt_LastDate.AddMonths(3)
                        Case "SEMI-ANNUALY"
                            ldt_LastDate = ldt_LastDate.AddMonths(6)
                        Case "ANNUALY"
                            ldt_LastDate = ldt_LastDate.AddMonths(12)
                        Case "UPON LIMIT"
                            ' For UPON LIMIT - Since today’s date is never going to be reached so setting the reminder date one year in advance instead of 100 years.
                            ldt_LastDate = Now.AddMonths(12)
                        Case Else
                            ' An unrecognised frequency, like UPON LIMIT, sets the date a year
                            ' ahead, so the project is never due.
                            ldt_LastDate = Now.AddMonths(12)
                    End Select

                    If ldt_LastDate <= Date.Today Then
                        li_counter = li_counter + 1
                        ldr_BillRow = f_dtReminderDetails.NewRow
                        ' A non-null, non-zero recurring amount is used as it stands; otherwise
                        ' the amount is built from unbilled time and expenses.
                        If Not IsDBNull(fdr_Reader("ProjectBillSchedRecurrAmt")) AndAlso fdr_Reader("ProjectBillSchedRecurrAmt") <> 0 Then
                            ls_Amount = fdr_Reader("ProjectBillSchedRecurrAmt")
                        Else 'Need to check Expenses and pick up the right amount.
                            'Get TimeExpense tax wased billable unbilled amount.
                            ls_QueryString = "SELECT SUM(TEHours*TEBillRate*WUD*(1 + (TETax1+TETax2+TETax3)/100)*(1+ELMarkUP)*(-1*TEBill)) AS Amount "
                            ls_QueryString = ls_QueryString + "FROM TimeExpense WHERE (ProjectID = '" & Replace(ls_ProjectNumber, "'", "''") & "') AND  ((TEBillStatus IS NULL) OR (TEBillStatus <> 'P'));"
                            ls_ScalarAmount = gf_ExecuteQueryScalar(ls_QueryString, Session("cnGlobal"))
                            ' An empty, "0" or "0.00" result counts as no time amount, and the
                            ' amount starts at "0".
                            If ls_ScalarAmount <> "" And ls_ScalarAmount <> "0" And ls_ScalarAmount <> "0.00" Then
                                ls_Amount = ls_ScalarAmount
                            Else
                                ls_Amount = "0"
                            End If

                            'get ExpenseLog tax wased billable unbilled amount.
                            ls_QueryString = "SELECT SUM(ELChgAmt * (-1*ELBillable)) as Amount "
                            ls_QueryString = ls_QueryString + "FROM ExpenseLog WHERE (ProjectID = '" & Replace(ls_ProjectNumber, "'", "''") & "') AND  ((ELBilled IS NULL) OR (ELBilled <> 'P'));"
                            ls_ScalarAmount = gf_ExecuteQueryScalar(ls_QueryString, Session("cnGlobal"))

                            If ls_ScalarAmount <> "" And ls_ScalarAmount <> "0" And ls_ScalarAmount <> "0.00" Then
                                ' Billable unbilled expense charges are added to the time amount.
                                ls_Amount = CDec(ls_ScalarAmount) + CDec(ls_Amount)
                            End If
                        End If
                        ls_Amount = Format(ls_Amount, "Currency")
                        ldec_TotalBillAmount = ldec_TotalBillAmount + CDec(ls_Amount)
                        ls_Name = " Process Invoice for " & ls_ProjectNumber
                        ' Only positive amounts become detail rows; otherwise the counter
                        ' increment for this project is undone. Unlike the schedule rows, these
                        ' rows are not checked against fsRemoveRemindersString.
                        If CDec(ls_Amount) > 0 Then
                            ldr_BillRow(0) = ls_Name
                            ldr_BillRow(1) = ls_Amount
                            ldr_BillRow(2) = "Billing"
                            ldr_BillRow(3) = ls_ProjectNumber
                            ldr_BillRow(4) = "Billing Reminders"
                            If ls_Amount = 0 Then
                                li_counter -= 1
                                'Skip the this row
                            Else
                                f_dtReminderDetails.Rows.Add(ldr_BillRow)
                            End If
                        Else
                            li_counter -= 1
                        End If
                    End If
                End If
            End While

            'Now add recurring contract to count so far to under billed number.
            li_counter += fp_getRecurringProjects(f_dtReminderDetails, ldec_TotalBillAmount)

            If li_counter > 0 Then
                ldr_BillRow = f_dtReminderSummary.NewRow
                ldr_BillRow(0) = "Billing Reminders"
                ' The summary text reads, for example, "Billing Reminders (3 invoices worth
                ' $1,250.00)", with the total formatted to two decimal places.
                ldr_BillRow(1) = "Billing Reminders (" & li_counter.ToString & " invoices worth " & FormatCurrency(ldec_TotalBillAmount, 2) & ")"
                f_dtReminderSummary.Rows.Add(ldr_BillRow)
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The Finally block closes whichever reader is current, even when a query or a
            ' conversion fails partway through.
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

End Class
