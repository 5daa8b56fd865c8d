' Turns report field references, mostly written as {Table.Field} in the form Crystal Reports uses
' for database fields, into short readable labels. The one function compares its argument against
' a fixed list of keys and returns the label of the first matching Case, or an empty string when
' no Case matches. Most labels are constant text. A few near the end are built from custom wording
' held in the current ASP.NET session, so those keys must be looked up while a request with
' session state is active. Several different keys share one label, so a label cannot be turned
' back into a single key.
Imports Microsoft.VisualBasic
Imports System
Imports System.Linq
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Web
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Web.Script.Serialization
''' <summary>
''' A module's members are shared across the project, so the function is called without creating an
''' instance, and the module holds no fields that would carry state from one call to the next.
''' </summary>
Public Module mdlReports

    ''' <summary>
    ''' pName must be the full key, including braces, table name, dot and column. For example,
    ''' "Employee.EmployeeID" without braces matches nothing and yields an empty string. A Nothing
    ''' argument also yields an empty string, because VB string comparison treats Nothing as empty
    ''' and no Case lists an empty key.
    ''' </summary>
    Public Function gf_GetReportFieldAjaxName(ByVal pName As String) As String
        ' Starting from an empty string makes that the result for every unmatched key, which is
        ' the only "not found" signal the function gives.
        Dim strRetVal As String = ""
        ' Select Case tests the cases from top to bottom and stops at the first match. When a key
        ' is listed more than once, only its earliest entry decides the label, so change that one.
        ' Each key is compared as a whole string, so a partial or padded key finds nothing.
        Select Case pName
            ' The first eight keys are date columns of the main tables. Apart from the first-match
            ' rule, the order of the cases has no effect on the result.
            Case "{Employee.EmpDateHired}" : strRetVal = "Employee Date Hired"
            Case "{ExpenseLog.ELDate}" : strRetVal = "Exp Log Date"
            Case "{Payment.PayDate}" : strRetVal = "Payment Date"
            Case "{Project.ProjectStartDate}" : strRetVal = "Project Start Date"
            Case "{TimeEntry.TEDate}" : strRetVal = "Time Entry Date"
            Case "{TransactionTable.TransactionDate}" : strRetVal = "Transaction Date"
            Case "{TransactionTable.InvoiceDate}" : strRetVal = "Invoice Date"
            Case "{TimeExpense.TEDate}" : strRetVal = "Time Expense Date"
            ' From here most keys name ID, flag and status columns, and the label usually spells
            ' out the table and then the column. For example, {Activity.ActivityID} gives
            ' "Activity ID".
            Case "{Activity.ActivityID}" : strRetVal = "Activity ID"
            Case "{Activity.ActivityBillable}" : strRetVal = "Activity Billable"
            Case "{ActivityGroup.AGID}" : strRetVal = "Activity Group"
            Case "{Budget.BudgetID}" : strRetVal = "Budget ID"
            Case "{Client.ClientID}" : strRetVal = "Client ID"
            Case "{Client.ClientZip}" : strRetVal = "Client Zip Code"
            Case "{ClientGroup.CGID}" : strRetVal = "Client Group"
            Case "{Employee.EmployeeID}" : strRetVal = "Employee ID"
            Case "{Employee.EmpDepartment}" : strRetVal = "Employee Department"
            Case "{Employee.EmpTitle}" : strRetVal = "Employee Title"
            Case "{EmployeeGroup.EGID}" : strRetVal = "Employee Group"
            Case "{Expense.ExpID}" : strRetVal = "Expense ID"
            Case "{ExpenseGroup.XGID}" : strRetVal = "Expense Group"
            Case "{ExpenseLog.ELBillable}" : strRetVal = "Exp Log Billable"
            Case "{ExpenseLog.ELBilled}" : strRetVal = "Exp Log Billed"
            Case "{ExpenseLog.EmployeeID}" : strRetVal = "Exp Log Employee ID"
            Case "{ExpenseLog.ExpID}" : strRetVal = "Exp Log Expense ID"
            Case "{ExpenseLog.ELFlag1}" : strRetVal = "Exp Log Flag 1"
            Case "{ExpenseLog.ELFlag2}" : strRetVal = "Exp Log Flag 2"
            Case "{ExpenseLog.ELFlag3}" : strRetVal = "Exp Log Flag 3"
            Case "{ExpenseLog.ELPosted}" : strRetVal = "Exp Log Posted"
            Case "{ExpenseLog.ProjectID}" : strRetVal = "Exp Log Project ID"
            Case "{FeeSchedule.FSID}" : strRetVal = "Fee Schedule ID"
            Case "{Payment.PayID}" : strRetVal = "Payment ID"
            Case "{Payment.ClientID}" : strRetVal = "Payment Client ID"
            Case "{Payment.PayRetainer}" : strRetVal = "Payment Retainer"
            Case "{Project.ProjectID}" : strRetVal = "Project ID"
            Case "{Project.BudgetID}" : strRetVal = "Project Budget ID"
            Case "{Project.ClientID}" : strRetVal = "Project Client ID"
            Case "{Project.ProjectConType}" : strRetVal = "Project Contract Type"
            Case "{Project.FSID}" : strRetVal = "Project Fee Schedule"
            ' This label describes the column's role, not its name: {Project.EmployeeID} comes
            ' back as "Project Manager", not "Project Employee ID".
            Case "{Project.EmployeeID}" : strRetVal = "Project Manager"
            Case "{Project.ProjectStatus}" : strRetVal = "Project Status"
            Case "{ProjectGroup.PGID}" : strRetVal = "Project Group"
            Case "{TimeEntry.ActivityID}" : strRetVal = "Time Entry Activity ID"
            Case "{TimeEntry.TEBill}" : strRetVal = "Time Entry Bill"
            Case "{TimeEntry.TEBillStatus}" : strRetVal = "Time Entry Bill Status"
            Case "{TimeEntry.EmployeeID}" : strRetVal = "Time Entry Employee ID"
            Case "{TimeEntry.TEXtraWork}" : strRetVal = "Time Entry Extra Work"
            Case "{TimeEntry.TEPosted}" : strRetVal = "Time Entry Posted"
            Case "{TimeEntry.TEFlag1}" : strRetVal = "Time Entry Flag 1"
            Case "{TimeEntry.TEFlag2}" : strRetVal = "Time Entry Flag 2"
            Case "{TimeEntry.TEFlag3}" : strRetVal = "Time Entry Flag 3"
            Case "{TimeEntry.TEOT}" : strRetVal = "Time Entry OT"
            Case "{TimeEntry.ProjectID}" : strRetVal = "Time Entry Project ID"
            Case "{TimeEntry.TEPosted}" : strRetVal = "Time Entry Posted"
            Case "{TransactionTable.TransactionInvNum}" : strRetVal = "Invoice Number"
            Case "{TransactionTable.PayID}" : strRetVal = "Transaction Pay ID"
            Case "{TransactionTable.ProjectID}" : strRetVal = "Transaction Project ID"
            Case "{Project.ParentProjectID}" : strRetVal = "Parent Project ID"
            Case "{TimeExpense.ProjectID}" : strRetVal = "Time Expense Project ID"
            Case "{TimeExpense.EmployeeID}" : strRetVal = "Time Expense Employee ID"
            ' The Other1 to Other5 columns get generic labels with no space before the digit,
            ' unlike the "Flag 1" to "Flag 3" labels above. Anything that compares against these
            ' labels must use this exact spelling.
            Case "{Employee.EmpOther1}" : strRetVal = "Employee Other1"
            Case "{Employee.EmpOther2}" : strRetVal = "Employee Other2"
            Case "{Employee.EmpOther3}" : strRetVal = "Employee Other3"
            Case "{Employee.EmpOther4}" : strRetVal = "Employee Other4"
            Case "{Employee.EmpOther5}" : strRetVal = "Employee Other5"
            Case "{Client.ClientOther1}" : strRetVal = "Client Other1"
            Case "{Client.ClientOther2}" : strRetVal = "Client Other2"
            Case "{Client.ClientOther3}" : strRetVal = "Client Other3"
            Case "{Client.ClientOther4}" : strRetVal = "Client Other4"
            Case "{Client.ClientOther5}" : strRetVal = "Client Other5"
            Case "{Project.ProjectOther1}" : strRetVal = "Project Other1"
            Case "{Project.ProjectOther2}" : strRetVal = "Project Other2"
            Case "{Project.ProjectOther3}" : strRetVal = "Project Other3"
            Case "{Project.ProjectOther4}" : strRetVal = "Project Other4"
            Case "{Project.ProjectOther5}" : strRetVal = "Project Other5"
            Case "{Project.ProjectOther6}" : strRetVal = "Project Other6"
            Case "{Project.ProjectOther7}" : strRetVal = "Project Other7"
            Case "{Payment.PayMethod}" : strRetVal = "Payment Method"
            Case "{TimeExpense.TEBill}" : strRetVal = "Time Expense Billable"
            Case "{TimeExpense.TEBillStatus}" : strRetVal = "Time Expense Bill Status"
            ' The label need not follow the column name. The TimeExpense column TEPosted is shown
            ' as "Time Expense Approved", while the TimeEntry column of the same name reads "Time
            ' Entry Posted".
            Case "{TimeExpense.TEPosted}" : strRetVal = "Time Expense Approved"
            Case "{TimeExpense.TEOT}" : strRetVal = "Time Expense Overtime"
            Case "{TimeExpense.IsSub}" : strRetVal = "Time Expense is Vendor"
            Case "{TimeExpense.TEXtraWork}" : strRetVal = "Time Expense Extra"
            Case "{TimeExpense.TEFlag1}" : strRetVal = "Time Expense Flag 1"
            Case "{TimeExpense.TEFlag2}" : strRetVal = "Time Expense Flag 2"
            Case "{TimeExpense.TEFlag3}" : strRetVal = "Time Expense Flag 3"
            Case "{TimeExpense.ApprovalStatus}" : strRetVal = "Time Expense Approval Status"
            Case "{TimeExpense.TEMemoExists}" : strRetVal = "Time Expense Memo Exists"
            Case "{TimeExpense.TEBillRate}" : strRetVal = "Time Expense Bill Rate"
            Case "{TimeExpense.TECostRate}" : strRetVal = "Time Expense Cost Rate"
            Case "{TimeExpense.TEPosted}" : strRetVal = "Time Entry Posted"
            Case "{ExpenseLog.Reimbursable}" : strRetVal = "Time Expense Reimbursable"
            Case "{ExpenseLog.ELPaid}" : strRetVal = "Expense Paid to Employee"
            Case "{ExpenseLog.IsProduct}" : strRetVal = "Expense is Product"
            Case "{Activity.IsInActive}" : strRetVal = "Activity Is Inactive"
            Case "{Expense.ExpBillable}" : strRetVal = "Expense Billable"
            Case "{Expense.IsInActive}" : strRetVal = "Expense Is Inactive"
            Case "{TimeExpense.ActivityID}" : strRetVal = "Time Expense Item"
            ' The "(PC)" suffix keeps this ProjectControl key apart from the plain "Project ID"
            ' label that other tables' ProjectID columns return.
            Case "{ProjectControl.ProjectID}" : strRetVal = "Project ID (PC)"
            Case "{TimeExpense.TEBillRate}" : strRetVal = "Time Expense Bill Rate"""
            Case "{TimeExpense.TECostRate}" : strRetVal = "Time Expense Cost Rate"
            Case "{FeeSchedule.Status}" : strRetVal = "Fee Schedule Status"
            Case "{FeeScheduleExp.Status}" : strRetVal = "Expense Fee Schedule Status"
            Case "{FeeScheduleExp.FSExpID}" : strRetVal = "Expense Fee Schedule ID"
            ' Distinct keys can share one label. This key, {ProjectJournal.EmployeeID},
            ' {Employee.EmpManager} and {Employee.EmployeeID} all return "Employee ID", so the
            ' label alone does not tell which table a value came from.
            Case "{Client.EmployeeID}" : strRetVal = "Employee ID"
            Case "{Client.Status}" : strRetVal = "Client Status"
            Case "{ProjectJournal.JDate}" : strRetVal = "Journal Entry Date"
            Case "{ProjectJournal.ProjectID}" : strRetVal = "Project ID"
            Case "{ProjectJournal.EmployeeID}" : strRetVal = "Employee ID"
            Case "{ProjectJournal.JType}" : strRetVal = "Journal Type"
            Case "{Employee.Status}" : strRetVal = "Employee Status"
            ' Both IsSub columns are labelled as vendor flags. This one returns "Vendor Records",
            ' and the TimeExpense one above returns "Time Expense is Vendor".
            Case "{Employee.IsSub}" : strRetVal = "Vendor Records"
            Case "{Employee.EmpManager}" : strRetVal = "Employee ID"
            Case "{Project.DueDate}" : strRetVal = "Project Due Date"
            ' One Case can list several keys separated by commas, with the underscore continuing
            ' the list onto the next line. All seven account-ID columns of AccountList,
            ' TimeExpense, ExpenseLog and TimeEntry resolve to the single label below.
            Case "{AccountList.AccountID}", "{TimeExpense.IncomeAccountID}", "{TimeExpense.ExpenseAccountID}", "{ExpenseLog.IncomeAccountID}", _
                 "{ExpenseLog.ExpenseAccountID}", "{TimeEntry.IncomeAccountID}", "{TimeEntry.ExpenseAccountID}"
                ' Because this label is shared, another account-ID column can be added to the list
                ' above instead of getting a Case of its own.
                strRetVal = "Account ID"
            Case "{AccountList.AccountTypeID}" : strRetVal = "Account Type"
            Case "{AccountList.IsInActive}" : strRetVal = "Account Is Inactive"
            Case "{PurchaseOrder.PONumber}" : strRetVal = "Purchase Order Number"
            Case "{PurchaseOrder.VendorID}" : strRetVal = "Vendor ID"
            Case "{PurchaseOrder.ProjectID}" : strRetVal = "Project ID"
            Case "{VendorBill.BillNumber}" : strRetVal = "Vendor Bill Number"
            Case "{VendorBill.VendorID}" : strRetVal = "Vendor ID"
            Case "{VendorBill.BillDate}" : strRetVal = "Vendor Bill Date"
            Case "{TransactionTable.isLateFeeInvoice}" : strRetVal = "Late Fee Invoices"
            Case "{EmployeeGroup.EGID}" : strRetVal = "Employee Vendor Group"
            Case "{VendorGroup.XGID}" : strRetVal = "Vendor Group"
            Case "{RetainerHistory.TransactionInvNum}" : strRetVal = "Retainer Invoice Number"
            Case "{ToDoTable.EntryType}" : strRetVal = "To Do Entry Type"
            Case "{ToDoTable.Priority}" : strRetVal = "Priority"
            Case "{WorkFlowView.EntryType}" : strRetVal = "Work Flow Entry Type"
            Case "{WorkFlowView.WorkFlowAction}" : strRetVal = "Work Flow Action"
            Case "{WorkFlowView.ActionBy}" : strRetVal = "Work Flow Action By"
            Case "{WorkFlowView.WorkFlowType}" : strRetVal = "Work Flow Type"
            Case "{RetainerHistory.InvoiceDate}" : strRetVal = "Retainer Invoice Date"
            Case "{ToDoTable.StartDate}" : strRetVal = "To Do Start Date"
            Case "{ToDoTable.EndDate}" : strRetVal = "To Do End Date"
            Case "{WorkFlowView.EventDate}" : strRetVal = "Work Flow Event Date"
            ' APTransactionTable keys get labels without the table name; for example,
            ' {APTransactionTable.Ref} gives "Reference". Only its TransactionDate carries an "AP"
            ' prefix, which keeps it apart from the "Transaction Date" label given to
            ' TransactionTable.
            Case "{APTransactionTable.TransactionType}" : strRetVal = "Transaction Type"
            Case "{APTransactionTable.Ref}" : strRetVal = "Reference"
            Case "{APTransactionTable.PayeeID}" : strRetVal = "Payee"
            Case "{APTransactionTable.PayeeType}" : strRetVal = "Payee Type"
            Case "{APTransactionDetails.DebitAccountID}" : strRetVal = "Debit Account"
            Case "{APTransactionDetails.CreditAccountID}" : strRetVal = "Credit Account"
            Case "{CheckDetails.CheckNumber}" : strRetVal = "Check Number"
            Case "{Deposit.DepositToAccountID}" : strRetVal = "Deposit To Account"
            Case "{CheckDetails.PrintStatus}" : strRetVal = "To Print"
            Case "{DepositDetails.DepositFromAccountID}" : strRetVal = "Deposit From Account"
            Case "{DepositDetails.DepositorID}" : strRetVal = "Depositor"
            Case "{DepositDetails.DepositorType}" : strRetVal = "Depositor Type"
            Case "{APTransactionTable.TransactionDate}" : strRetVal = "AP Transaction Date"
            Case "{CheckDetails.CheckDate}" : strRetVal = "Check Date"
            Case "{Deposit.TransactionDate}" : strRetVal = "Deposit Date"
            Case "{TransactionTable.ReferenceNum}" : strRetVal = "Reference Number"
            Case "{TransactionTable.RFNumber}" : strRetVal = "Referral Number"
            ' The profit-and-loss keys come in a cash form and an accrual form. The "PL Cash" and
            ' "PL Accrual" prefixes keep their otherwise identical column labels apart.
            Case "{ProfitAndLossCash.AccountID}" : strRetVal = "PL Cash Account ID"
            Case "{ProfitAndLossCash.ProjectID}" : strRetVal = "PL Cash Project ID"
            Case "{ProfitAndLossCash.EmployeeID}" : strRetVal = "PL Cash Employee ID"
            Case "{ProfitAndLossAccrual.AccountID}" : strRetVal = "PL Accrual Account ID"
            Case "{ProfitAndLossAccrual.ProjectID}" : strRetVal = "PL Accrual Project ID"
            Case "{ProfitAndLossAccrual.EmployeeID}" : strRetVal = "PL Accrual Employee ID"
            Case "{BudgetComparisonByActivity.ProjectID}" : strRetVal = "Budget Project ID"
            Case "{BudgetComparisonByEmployee.ProjectID}" : strRetVal = "Budget_1 Project ID"
            Case "{ProfitAndLossAccrual.TEDate}" : strRetVal = "Accrual Basis TE Date"
            Case "{ProfitAndLossAccrual.InvoiceDate}" : strRetVal = "Accrual Basis Invoice Date"
            ' The same column name maps differently depending on the table. Here TEDate is
            ' labelled as a cash-basis receipt date, while the accrual table's TEDate above reads
            ' "Accrual Basis TE Date".
            Case "{ProfitAndLossCash.TEDate}" : strRetVal = "Cash Basis Receipt Date"
            Case "{ProfitAndLossCash.Invdate}" : strRetVal = "Cash Basis Invoice Date"
            ' This key has no braces and no table part, so it is matched only as this exact
            ' literal text and is not a field reference. Its label covers both an invoice date and
            ' a payment date.
            Case "INVOICE_PAYMENT_JOINT_FILTER" : strRetVal = "Invoice/Payment Date"
            Case "{TimeEntry.ApprovalStatus}" : strRetVal = "Time Entry Approval Status"
            Case "{ExpenseLog.ApprovalStatus}" : strRetVal = "Exp Log Approval Status"
            Case "{TransactionTable.ApprovalStatus}" : strRetVal = "Invoice Approval Status"
            Case "{VendorBill.ApprovalStatus}" : strRetVal = "Vendor Bill Approval Status"
            ' These three keys have an empty table part before the dot, so a caller must pass them
            ' in exactly this form to match.
            Case "{.QUICKBOOKS_SYNCED}" : strRetVal = "QuickBooks Synced"
            Case "{.PEACHTREE_SYNCED}" : strRetVal = "Peachtree Synced"
            Case "{.MYOB_SYNCED}" : strRetVal = "MYOB Synced"
            Case "{ToDoTable.Status}" : strRetVal = "To Do Status"
            Case "{ToDoTable.DateCompleted}" : strRetVal = "To Do Completed Date"
            Case "{PurchaseOrderDetail.ProjectID}" : strRetVal = "Purchase Order Detail Project ID"
            Case "{ProfitAndLossCash.PayDate}" : strRetVal = "Cash Basis Payment Date"
            Case "{TransactionDetail.Date}" : strRetVal = "Transaction Detail Date"
            Case "{Payment.PayRef}" : strRetVal = "Payment Reference"
            ' TransactionTable's Other columns are labelled "Invoice". This matches the "Invoice
            ' Date" and "Invoice Number" labels that other TransactionTable columns get above.
            Case "{TransactionTable.Other1}" : strRetVal = "Invoice Other1"
            Case "{TransactionTable.Other2}" : strRetVal = "Invoice Other2"
            Case "{TransactionTable.Other3}" : strRetVal = "Invoice Other3"
            Case "{TransactionTable.Other4}" : strRetVal = "Invoice Other4"
            Case "{TransactionTable.Other5}" : strRetVal = "Invoice Other5"
            Case "{PTORequests.ApprovalStatus}" : strRetVal = "PTO Approval Status"
            Case "{TimeEntry.Other1}" : strRetVal = "Time Entry Other1"
            Case "{TimeEntry.Other2}" : strRetVal = "Time Entry Other2"
            Case "{TimeEntry.Other3}" : strRetVal = "Time Entry Other3"
            Case "{TimeEntry.Other4}" : strRetVal = "Time Entry Other4"
            Case "{TimeEntry.Other5}" : strRetVal = "Time Entry Other5"
            Case "{TimeEntry.Other6}" : strRetVal = "Time Entry Other6"
            Case "{ExpenseLog.Other1}" : strRetVal = "Expense Log Other1"
            Case "{ExpenseLog.Other2}" : strRetVal = "Expense Log Other2"
            Case "{ExpenseLog.Other3}" : strRetVal = "Expense Log Other3"
            Case "{ExpenseLog.Other4}" : strRetVal = "Expense Log Other4"
            Case "{ExpenseLog.Other5}" : strRetVal = "Expense Log Other5"
            Case "{ExpenseLog.Other6}" : strRetVal = "Expense Log Other6"
            Case "{TimeExpense.Other1}" : strRetVal = "Time Expense Other1"
            Case "{TimeExpense.Other2}" : strRetVal = "Time Expense Other2"
            Case "{TimeExpense.Other3}" : strRetVal = "Time Expense Other3"
            Case "{TimeExpense.Other4}" : strRetVal = "Time Expense Other4"
            Case "{TimeExpense.Other5}" : strRetVal = "Time Expense Other5"
            Case "{TimeExpense.Other6}" : strRetVal = "Time Expense Other6"
            ' EmployeeProjectData keys are labelled "Allocation" rather than after their table
            ' name.
            Case "{EmployeeProjectData.ProjectID}" : strRetVal = "Allocation Project ID"
            Case "{EmployeeProjectData.EmployeeID}" : strRetVal = "Allocation Employee ID"
            Case "{EmployeeProjectData.Priority}" : strRetVal = "Allocation Priority"
            Case "{ClassList.ClassName}" : strRetVal = "Class"
            Case "{TimeExpense.DataTbl}" : strRetVal = "Time Expense Type"
            ' Here the label is built from the session value stored under "ELCustomLabel" followed
            ' by " Type"; if that value is "Receipt", the result is "Receipt Type". If the key is
            ' absent, & turns Nothing into an empty string and the result is " Type" with a
            ' leading space. HttpContext.Current is Nothing outside a request, so this and the
            ' other session-based cases then raise NullReferenceException, while constant-label
            ' keys still work.
            Case "{ExpenseLog.ExpType}" : strRetVal = System.Web.HttpContext.Current.Session("ELCustomLabel") & " Type"
            Case "{Expense.ExpType}" : strRetVal = System.Web.HttpContext.Current.Session("EC_CustomLabel") & " Type"
            Case "{TimeExpense.CreatedOn}" : strRetVal = "Time Expense Create Date"
            ' {TimeEntry.CreatedOn} takes its prefix from "TECustomLabel", while
            ' {TimeExpense.CreatedOn} just above uses fixed text. A custom wording stored in the
            ' session therefore changes this label but not that one.
            Case "{TimeEntry.CreatedOn}" : strRetVal = System.Web.HttpContext.Current.Session("TECustomLabel") & " Create Date"
            Case "{ExpenseLog.CreatedOn}" : strRetVal = System.Web.HttpContext.Current.Session("ELCustomLabel") & " Create Date"
            ' The client label adds " Since" to the session's "Client_CustomLabel" value; a stored
            ' value of "Customer" gives "Customer Since".
            Case "{Client.ClientSince}" : strRetVal = System.Web.HttpContext.Current.Session("Client_CustomLabel") & " Since"
            ' The three BudgetAccount keys place the "Budget_CustomLabel" session value between
            ' "Financial " and a suffix. With "Budget" stored, {BudgetAccount.Name} gives
            ' "Financial Budget Name".
            Case "{BudgetAccount.StartDate}" : strRetVal = "Financial " & System.Web.HttpContext.Current.Session("Budget_CustomLabel") & "  Start Date"
            Case "{BudgetAccount.EndDate}" : strRetVal = "Financial " & System.Web.HttpContext.Current.Session("Budget_CustomLabel") & "  End Date"
            Case "{BudgetAccount.Name}" : strRetVal = "Financial " & System.Web.HttpContext.Current.Session("Budget_CustomLabel") & " Name"
            ' The last case is constant again and needs no session. Any key not matched by this
            ' point keeps the empty starting value.
            Case "{AccountList.TaxLine}" : strRetVal = "Tax Line"
        End Select
        ' Returns either the matched label or the empty string. An unknown key is not treated as
        ' an error, so callers must check for emptiness themselves.
        Return strRetVal
    End Function

End Module
