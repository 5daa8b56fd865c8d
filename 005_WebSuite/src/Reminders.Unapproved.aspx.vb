' Builds the reminder rows for three kinds of pending items: unsubmitted expense entries, invoices
' awaiting approval, and purchase orders awaiting approval. Each routine runs one or two SQL
' queries through gf_ExecuteReader on the session connection and reads the shared fdr_Reader
' field. It adds detail rows to f_dtReminderDetails and then, if anything survived, one summary
' row to f_dtReminderSummary. A candidate row is dropped when its key appears in
' fsRemoveRemindersString, and the count it added is taken back. Queries are narrowed to the
' session user unless the user ID is SUPERVISOR, compared without regard to case.
Imports System.Data.OleDb
Imports System.Web.UI

Partial Public Class Reminders
    Inherits BasePage

#Region "Refactoring Variables"
#End Region

#Region "Section6"
    ''' <summary>
    ''' Adds one reminder per project with expense entries whose ApprovalStatus is 0, showing their
    ''' summed ELChgAmt. It adds the summary row only when at least one detail row survives the
    ''' removal filter.
    ''' </summary>
    Private Sub fp_GetUnSubmittedExpenseEntries()
        Try
            Dim SumELstring As String
            Dim fs_SQLStatement As String
            fs_SQLStatement = ""
            Dim lsReminderHeader As String
            Dim lsURLRedirect As String
            Dim lsReminderDetails As String
            Dim lsEntityID As String
            Dim liEntityCount As Integer = 0

            Dim drReminderRow As System.Data.DataRow
            Dim lsMainGroupByValue As String
            ' Grouping is fixed to ProjectID, so the IIf calls below always choose the project
            ' label. The field read from each result row is likewise ProjectID.
            lsMainGroupByValue = "ProjectID"

            ' The supervisor query covers every employee but skips entries already tied to a
            ' VendorBillID. Other users see only their own entries, with no VendorBillID
            ' condition.
            If Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                fs_SQLStatement = "SELECT SUM(ELChgAmt) as SumEL, ExpenseLog." & lsMainGroupByValue & " "
                fs_SQLStatement = fs_SQLStatement & " FROM ExpenseLog WHERE "
                fs_SQLStatement = fs_SQLStatement & " ExpenseLog.ApprovalStatus = 0 "
                fs_SQLStatement = fs_SQLStatement & " AND (VendorBillID IS NULL) GROUP BY " & lsMainGroupByValue & " ;"
                lsReminderHeader = "Expense Entries waiting for submission for " & IIf(lsMainGroupByValue = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))
            Else
                'Sql to Get the List of Expense Entries Un-Submitted by this user
                fs_SQLStatement = "SELECT SUM(ELChgAmt) as SumEL ," & "ExpenseLog." & lsMainGroupByValue & " "
                fs_SQLStatement = fs_SQLStatement & " FROM ExpenseLog WHERE "
                ' The user ID has each single quote doubled before it is placed in the literal, so
                ' a name like O'Neil stays inside the quoted value.
                fs_SQLStatement += " ExpenseLog.ApprovalStatus = 0 AND ExpenseLog.EmployeeID = '" & Session("gs_UserID").ToString.Replace("'", "''") & "' GROUP BY " & lsMainGroupByValue & " ;"
                lsReminderHeader = "Expense Entries waiting for submission for " & IIf(lsMainGroupByValue = "EmployeeID", Session("gs_Employee_CusLabels_0"), Session("gs_Project_CusLabels_0"))
            End If

            ' fdr_Reader is a shared field rather than a local, and the Finally block closes it.
            fdr_Reader = gf_ExecuteReader(fs_SQLStatement, Session("cnGlobal"))
            While fdr_Reader.Read
                ' The count rises for every row read and drops again below when the row is
                ' suppressed. For example, three projects with one dismissed gives 2.
                liEntityCount += 1
                drReminderRow = f_dtReminderDetails.NewRow()
                ' The sum is read as text and turned into a currency string with two decimals in
                ' column 1.
                SumELstring = fdr_Reader("SumEL") & ""
                lsEntityID = fdr_Reader(lsMainGroupByValue) & ""
                lsReminderDetails = lsReminderHeader & " " & lsEntityID
                lsURLRedirect = lsEntityID
                ' Column 0 is the display text and column 2 is the reminder type code. Column 3
                ' holds the ID used for redirection and column 4 the category, which must match
                ' column 0 of the summary row.
                drReminderRow(0) = lsReminderDetails
                drReminderRow(1) = FormatCurrency(SumELstring, 2)
                drReminderRow(2) = "UnSubmittedExpenseLog"
                drReminderRow(3) = lsURLRedirect
                drReminderRow(4) = "Expense Entry Un-Submitted Reminder"
                ' A dismissed reminder is stored as Chr(254) + "[" + type + "]" + ID + Chr(254).
                ' For project P1 the key is Chr(254)[UnSubmittedExpenseLog]P1Chr(254), so only an
                ' exact type and ID match suppresses the row.
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    liEntityCount -= 1
                End If
                lsReminderDetails = ""
            End While
            ' The summary text embeds the surviving count, e.g. "Expense Entry Un-Submitted
            ' Reminders (2)".
            If liEntityCount > 0 Then
                drReminderRow = f_dtReminderSummary.NewRow()
                drReminderRow(0) = "Expense Entry Un-Submitted Reminder"
                drReminderRow(1) = "Expense Entry Un-Submitted Reminders" & " (" & liEntityCount & ")"
                f_dtReminderSummary.Rows.Add(drReminderRow)
            End If
            ' Leaving early here still runs the Finally block, so the reader is closed on both
            ' paths.
            Exit Sub
        Catch ex As Exception
            ' Errors are logged and swallowed, so any rows already added stay in the tables.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

    ''' <summary>
    ''' Builds invoice approval reminders in two passes: invoices whose latest workflow step awaits
    ''' action, then draft invoices with no approval step. Each pass yields at most one detail row
    ''' per workflow type. InvoiceCount totals both passes for a single summary row.
    ''' </summary>
    Private Sub fp_GetNonAppInvoices()
        Dim InvoiceCount As Integer = 0
        Dim lsSQLStatement As String
        Dim liCount As Integer
        Dim lsReminderDetails As String = ""
        Dim lsURLRedirect As String
        Dim lsEntityID As String
        Dim drReminderRow As System.Data.DataRow
        Dim lbmb As Integer
        Dim lbm As Integer
        Dim lb As Integer

        Try
            ' The derived table takes, for each linked record and workflow type, the workflow row
            ' with the latest LastUpdated. It keeps that row only when its EntryType is 9 and its
            ' action is 1 or 3, so earlier steps of the same record are ignored.
            lsSQLStatement = "SELECT  Count(*) as CountIR, TransactionTable.TransactionInvNum, Workflow.WorkFlowType "
            lsSQLStatement = lsSQLStatement & " FROM TransactionTable INNER JOIN "

            lsSQLStatement = lsSQLStatement & " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"
            lsSQLStatement = lsSQLStatement & " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            lsSQLStatement = lsSQLStatement & " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            lsSQLStatement = lsSQLStatement & " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            lsSQLStatement = lsSQLStatement & " LastWFItems.MaxofLastUpdated)"
            lsSQLStatement = lsSQLStatement & " WHERE (WorkFlow.EntryType = 9) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "

            ' Non-supervisors see only workflow items whose SentTo is their own user ID.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsSQLStatement += " AND (WorkFlow.SentTo='" & Session("gs_UserID").ToString.Replace("'", "''") & "')"
            End If
            lsSQLStatement = lsSQLStatement & " ) WorkFlow "
            lsSQLStatement = lsSQLStatement & " ON TransactionTable.TransactionInvNum = WorkFlow.LinkedRecordID "
            ' Grouping by invoice number and type gives one result row per invoice per workflow
            ' type.
            lsSQLStatement = lsSQLStatement & "  GROUP BY TransactionTable.TransactionInvNum, Workflow.WorkFlowType;"

            Dim lsReminderHeader As String = "Invoices waiting for your [@] approval "
            liCount = 0
            Dim lsEntityIDBP As String = ""
            Dim lsEntityIDB As String = ""
            Dim lsEntityIDP As String = ""
            lbmb = 0
            lbm = 0
            lb = 0
            ' Rows are sorted by WorkFlowType into three counters, each with its own comma list of
            ' quoted invoice numbers. Types other than these three strings are skipped.
            fdr_Reader = gf_ExecuteReader(lsSQLStatement, Session("cnGlobal"))
            While fdr_Reader.Read   '-- Invoice request Reminders
                If (fdr_Reader("WorkFlowType") = "Billing and Payroll") Then
                    lbmb = lbmb + 1
                    lsEntityIDBP += "'" & fdr_Reader("TransactionInvNum") & "',"
                ElseIf (fdr_Reader("WorkFlowType") = "Billing") Then
                    lbm = lbm + 1
                    lsEntityIDB += "'" & fdr_Reader("TransactionInvNum") & "',"
                ElseIf (fdr_Reader("WorkFlowType") = "Payroll") Then
                    lb = lb + 1
                    lsEntityIDP += "'" & fdr_Reader("TransactionInvNum") & "',"
                End If
            End While
            If (lbmb <> 0) Then
                InvoiceCount = InvoiceCount + lbmb
                ' The trailing comma is dropped. For invoices A1 and A2 the list goes from
                ' 'A1','A2', to 'A1','A2'. This runs only when the counter is nonzero, so the list
                ' is never empty here.
                lsEntityIDBP = lsEntityIDBP.Substring(0, Len(lsEntityIDBP) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                drReminderRow(0) = lsReminderHeader.Replace("@", "Billing and Payroll")
                ' Column 1 holds the number of invoices of this type, not a money amount.
                drReminderRow(1) = lbmb
                drReminderRow(2) = "IR"
                ' Column 3 carries the whole quoted list. The removal key therefore matches only
                ' when the same invoice numbers appear in the same order; any new invoice produces
                ' a new key and brings the reminder back.
                drReminderRow(3) = lsEntityIDBP
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    ' A dismissed row takes back the invoices it added, so they are not counted in
                    ' the summary.
                    InvoiceCount = InvoiceCount - lbmb
                End If
            End If

            If lbm <> 0 Then
                InvoiceCount = InvoiceCount + lbm
                lsEntityIDB = lsEntityIDB.Substring(0, Len(lsEntityIDB) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                drReminderRow(0) = lsReminderHeader.Replace("@", "Billing")
                drReminderRow(1) = lbm
                drReminderRow(2) = "IR"
                drReminderRow(3) = lsEntityIDB
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    InvoiceCount = InvoiceCount - lbm
                End If
            End If

            If lb <> 0 Then
                InvoiceCount = InvoiceCount + lb
                lsEntityIDP = lsEntityIDP.Substring(0, Len(lsEntityIDP) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                drReminderRow(0) = lsReminderHeader.Replace("@", "Payroll")
                drReminderRow(1) = lb
                drReminderRow(2) = "IR"
                drReminderRow(3) = lsEntityIDP
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    InvoiceCount = InvoiceCount - lb
                End If
            End If


            ' The second query finds draft invoices (IsDraft = -1) with a workflow action of 1 or
            ' 3. The LEFT JOIN with LRID IS NULL excludes any invoice and type that already has an
            ' action-2 workflow row for the invoice entry type.
            If Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                lsSQLStatement = "SELECT Count(*) as CountIR, TransactionTable.TransactionInvNum, Workflow.WorkFlowType"
                lsSQLStatement = lsSQLStatement & " FROM (Workflow INNER JOIN TransactionTable ON "
                lsSQLStatement = lsSQLStatement & " Workflow.LinkedRecordID = TransactionTable.TransactionInvNum )"
                lsSQLStatement = lsSQLStatement & " LEFT JOIN (SELECT LinkedRecordID AS LRID, WorkFlowType AS WFT FROM WorkFlow WF WHERE WF.WorkFlowAction = 2 AND WF.EntryType = " & WorkflowEntryTypEnum.Invoices & ") AS Approved "
                lsSQLStatement = lsSQLStatement & " ON Workflow.LinkedRecordID = Approved.LRID AND Workflow.WorkFlowType = Approved.WFT"
                lsSQLStatement = lsSQLStatement & " WHERE ((((Workflow.WorkFlowAction)=1 Or (Workflow.WorkFlowAction)=3) AND IsDraft = -1 )"
                lsSQLStatement = lsSQLStatement & " AND LRID IS NULL)"
                lsSQLStatement = lsSQLStatement & " GROUP BY TransactionInvNum, Workflow.WorkFlowType;"
                lsReminderHeader = "Draft Invoices waiting for your [@] approval "
            Else
                lsSQLStatement = "SELECT Count(*) as CountIR, TransactionTable.TransactionInvNum, Workflow.WorkFlowType"
                lsSQLStatement = lsSQLStatement & " FROM (Workflow INNER JOIN TransactionTable ON "
                lsSQLStatement = lsSQLStatement & " Workflow.LinkedRecordID = TransactionTable.TransactionInvNum )"
                lsSQLStatement = lsSQLStatement & " LEFT JOIN (SELECT LinkedRecordID AS LRID, WorkFlowType AS WFT FROM WorkFlow WF WHERE WF.WorkFlowAction = 2 AND WF.EntryType = " & WorkflowEntryTypEnum.Invoices & ") AS Approved "
                lsSQLStatement = lsSQLStatement & " ON Workflow.LinkedRecordID = Approved.LRID AND Workflow.WorkFlowType = Approved.WFT"
                ' Non-supervisors are filtered on ApprovedBy here, whereas the first query uses
                ' SentTo.
                lsSQLStatement = lsSQLStatement & " WHERE ( ((ApprovedBy = '" & Session("gs_UserID").ToString.Replace("'", "''") & "') AND ((Workflow.WorkFlowAction)=1 Or (Workflow.WorkFlowAction)=3)  AND IsDraft = -1 )"
                lsSQLStatement = lsSQLStatement & " AND LRID IS NULL)"
                lsSQLStatement = lsSQLStatement & " GROUP BY TransactionInvNum, Workflow.WorkFlowType;"
                lsReminderHeader = "Draft Invoices waiting for your [@] approval "
            End If

            ' All counters and lists are reset so the draft pass builds its rows separately.
            ' InvoiceCount is kept, so it sums both passes.
            liCount = 0
            lsEntityID = ""
            lsEntityIDBP = ""
            lsEntityIDB = ""
            lsEntityIDP = ""
            lbmb = 0
            lbm = 0
            lb = 0
            ' The first reader must be closed before the field is reassigned. The Finally block
            ' closes only whatever fdr_Reader holds at the end.
            gp_CloseReader(fdr_Reader)
            fdr_Reader = gf_ExecuteReader(lsSQLStatement, Session("cnGlobal"))
            While fdr_Reader.Read   '-- Invoice request Reminders
                If (fdr_Reader("WorkFlowType") = "Billing and Payroll") Then
                    lbmb = lbmb + 1
                    lsEntityIDBP += "'" & fdr_Reader("TransactionInvNum") & "',"
                ElseIf (fdr_Reader("WorkFlowType") = "Billing") Then
                    lbm = lbm + 1
                    lsEntityIDB += "'" & fdr_Reader("TransactionInvNum") & "',"
                ElseIf (fdr_Reader("WorkFlowType") = "Payroll") Then
                    lb = lb + 1
                    lsEntityIDP += "'" & fdr_Reader("TransactionInvNum") & "',"
                End If
            End While
            If (lbmb <> 0) Then
                InvoiceCount = InvoiceCount + lbmb
                lsEntityIDBP = lsEntityIDBP.Substring(0, Len(lsEntityIDBP) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                ' The header now starts with "Draft", so draft rows read differently from the
                ' first pass. Their removal keys still use the "IR" type with the invoice list.
                drReminderRow(0) = lsReminderHeader.Replace("@", "Billing and Payroll")
                drReminderRow(1) = lbmb
                drReminderRow(2) = "IR"
                drReminderRow(3) = lsEntityIDBP
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    InvoiceCount = InvoiceCount - lbmb
                End If
            End If

            If lbm <> 0 Then
                InvoiceCount = InvoiceCount + lbm
                lsEntityIDB = lsEntityIDB.Substring(0, Len(lsEntityIDB) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                drReminderRow(0) = lsReminderHeader.Replace("@", "Billing")
                drReminderRow(1) = lbm
                drReminderRow(2) = "IR"
                drReminderRow(3) = lsEntityIDB
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    InvoiceCount = InvoiceCount - lbm
                End If
            End If

            If lb <> 0 Then
                InvoiceCount = InvoiceCount + lb
                lsEntityIDP = lsEntityIDP.Substring(0, Len(lsEntityIDP) - 1)
                drReminderRow = f_dtReminderDetails.NewRow()
                drReminderRow(0) = lsReminderHeader.Replace("@", "Payroll")
                drReminderRow(1) = lb
                drReminderRow(2) = "IR"
                drReminderRow(3) = lsEntityIDP
                drReminderRow(4) = "Invoice Entry Reminder"
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    InvoiceCount = InvoiceCount - lb
                End If
            End If

            ' One summary row covers both passes. For example, two Billing invoices from the first
            ' pass and one Payroll draft give "Invoice Entry Reminders (3)".
            If InvoiceCount > 0 Then
                drReminderRow = f_dtReminderSummary.NewRow()
                drReminderRow(0) = "Invoice Entry Reminder"
                drReminderRow(1) = "Invoice Entry Reminders" & " (" & InvoiceCount & ")"
                f_dtReminderSummary.Rows.Add(drReminderRow)
            End If
        Catch ex As Exception
            ' Any error in either pass is logged and stops the routine. Detail rows added before
            ' the error remain, but no summary row is written.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one reminder per purchase order whose latest workflow step awaits approval, labelled
    ''' with the session's custom purchase order name. It adds a summary row when any survive.
    ''' </summary>
    Private Sub fp_GetNonAppPOEntries()
        Dim lsSQLStatement As String
        Dim liCount As Integer
        Dim lsReminderDetails As String
        Dim lsURLRedirect As String
        Dim lsReminderHeader As String

        Dim drReminderRow As System.Data.DataRow
        Dim l_iValue As Integer
        Try
            ' This uses the same latest-step-per-record derived table as the invoice query but
            ' with EntryType 15. It joins on POID, so LinkedRecordID holds the PO's ID rather than
            ' its number.
            lsSQLStatement = "SELECT  Count(*) as CountPO, PONumber , Workflow.WorkFlowType, POID "
            lsSQLStatement = lsSQLStatement & " FROM PurchaseOrder INNER JOIN "

            lsSQLStatement = lsSQLStatement & " (SELECT WorkFlow.LinkedRecordID, Workflow.WorkFlowType FROM WorkFlow INNER JOIN"
            lsSQLStatement = lsSQLStatement & " (SELECT WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType, Max(WorkFlow.LastUpdated) AS MaxOfLastUpdated"
            lsSQLStatement = lsSQLStatement & " FROM WorkFlow GROUP BY WorkFlow.LinkedRecordID, WorkFlow.WorkFlowType) LastWFItems"
            lsSQLStatement = lsSQLStatement & " ON (WorkFlow.LinkedRecordID = LastWFItems.LinkedRecordID AND WorkFlow.WorkFlowType = LastWFItems.WorkFlowType AND WorkFlow.LastUpdated ="
            lsSQLStatement = lsSQLStatement & " LastWFItems.MaxofLastUpdated)"
            lsSQLStatement = lsSQLStatement & " WHERE (WorkFlow.EntryType = 15) AND (WorkFlow.WorkFlowAction=1 OR WorkFlow.WorkFlowAction=3) "

            ' As with invoices, only supervisors see every pending item. Others see only items
            ' with SentTo equal to their own user ID.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                lsSQLStatement += " AND (WorkFlow.SentTo='" & Session("gs_UserID").ToString.Replace("'", "''") & "')"
            End If
            lsSQLStatement = lsSQLStatement & " ) WorkFlow "
            lsSQLStatement = lsSQLStatement & " ON PurchaseOrder.POID=WorkFlow.LinkedRecordID "
            ' POID is in the grouping so that two orders sharing a PONumber stay separate rows.
            lsSQLStatement = lsSQLStatement & "  GROUP BY PurchaseOrder.POID, PurchaseOrder.PONumber, Workflow.WorkFlowType;"

            ' The "@" placeholder is filled per row with that row's workflow type. The PO number
            ' is appended after the trailing "no ".
            lsReminderHeader = Session("PurchaseOrder_CustomLabel") & " Entries waiting for your [@] approval for " & Session("PurchaseOrder_CustomLabel") & " no "
            Dim lsEntityID As String
            Dim liEntityCount As Integer
            liEntityCount = 0
            fdr_Reader = gf_ExecuteReader(lsSQLStatement, Session("cnGlobal"))
            While fdr_Reader.Read
                liEntityCount += 1
                drReminderRow = f_dtReminderDetails.NewRow()
                ' The count column is converted with CInt. A zero ends the whole loop rather than
                ' skipping just this row.
                l_iValue = CInt(fdr_Reader("CountPO") & "")
                If l_iValue = 0 Then
                    Exit While
                End If

                ' The ID used for redirection and for the removal key is POID, while the display
                ' text shows PONumber.
                lsEntityID = fdr_Reader("POID").ToString & ""
                lsReminderDetails = lsReminderHeader.Replace("@", CStr(fdr_Reader("WorkFlowType"))) & " " & fdr_Reader("PONumber").ToString
                lsURLRedirect = lsEntityID
                drReminderRow(0) = lsReminderDetails
                ' Column 1 holds the group's row count.
                drReminderRow(1) = l_iValue
                drReminderRow(2) = "PO"
                drReminderRow(3) = lsURLRedirect
                ' The category uses the custom label, so it matches the summary row built below
                ' only while the session label is unchanged between the two.
                drReminderRow(4) = Session("PurchaseOrder_CustomLabel") & " Entry Reminder"
                ' The suppression key is Chr(254)[PO]POIDChr(254). For example, dismissing PO with
                ' POID 42 hides only that order.
                If fsRemoveRemindersString.Contains(Chr(254) & "[" & drReminderRow(2) & "]" & drReminderRow(3) & "" & Chr(254)) = False Then
                    f_dtReminderDetails.Rows.Add(drReminderRow)
                Else
                    liEntityCount -= 1
                End If
                lsReminderDetails = ""
            End While

            ' The summary shows the number of purchase orders left after removals, e.g. "PO Entry
            ' Reminders (4)" when the label is PO.
            If liEntityCount > 0 Then
                drReminderRow = f_dtReminderSummary.NewRow()
                drReminderRow(0) = Session("PurchaseOrder_CustomLabel") & " Entry Reminder"
                drReminderRow(1) = Session("PurchaseOrder_CustomLabel") & " Entry Reminders (" & liEntityCount & ")"
                f_dtReminderSummary.Rows.Add(drReminderRow)
            End If
        Catch ex As Exception
            ' Errors are logged without being rethrown. The Finally block closes the reader even
            ' when the loop ended early.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(fdr_Reader)
        End Try
    End Sub

#End Region


End Class
