' Enumerations the shared modules and pages name as mdlGProc members. Where a number is stored in or
' compared with a database column, it is the number the code's own SQL uses (WorkFlow.EntryType 7, 8,
' 9, 11, 12, 15, 16; LinkedFiles.EntryType 1, 2, 9, 10; WorkFlowAction 1 to 4; SecurityTable.ModuleID
' as the literal module numbers the pages pass); the other members take free numbers.
Partial Public Module mdlGProc

    Public Enum enTables
        Clients = 1
        Employees = 2
        Projects = 3
        Vendors = 4
        ExpenseLog = 7
        TimeEntries = 8
        Invoices = 9
        Payments = 10
        VendorBill = 11
        PaySummaries = 12
        Budget = 13
        Estimates = 14
        Purchase_Order = 15
        PTO = 16
        Tasks = 18
    End Enum

    ''' <summary>WorkFlow.EntryType of a submitted document, as SubmitForm receives it in PEntryType.</summary>
    Public Enum gEnumEntryType
        Expense = enTables.ExpenseLog
        TimeEntry = enTables.TimeEntries
        Invoice = enTables.Invoices
        VendorBill = enTables.VendorBill
        Budget = enTables.Budget
        Estimate = enTables.Estimates
        PurchaseOrder = enTables.Purchase_Order
        PTO = enTables.PTO
    End Enum

    Public Enum WorkflowEntryTypEnum
        Invoices = enTables.Invoices
    End Enum

    ''' <summary>WorkFlow.WorkFlowAction as stored: 1 submitted, 2 approved, 3 forwarded (pending again), 4 rejected.</summary>
    Public Enum enWorkFlowAction
        Submit = 1
        Approve = 2
        Forward = 3
        Reject = 4
        UnSubmit = 5
    End Enum

    Public Enum WorkFlowActions
        Submitted = enWorkFlowAction.Submit
        ReOpen = enWorkFlowAction.Forward
        Rejected = enWorkFlowAction.Reject
    End Enum

    Public Enum ApprovalTypes
        APPROVE
        UNAPPROVE
        REJECT
        Billed
        UnBilled
    End Enum

    ''' <summary>LinkedFiles.EntryType.</summary>
    Public Enum FileAttachmentEntryType
        None = 0
        ExpenseLog = 1
        TimeEntry = 2
        ProjectJournal = 3
        Messaging = 4
        Client = 5
        Invoice = 9
        Payment = 10
        VendorBill = 11
        Budget = enTables.Budget
        Purchase_Order = 15
        PTO = 16
    End Enum

    ''' <summary>NotificationMembers.EntryType.</summary>
    Public Enum NotificationType
        Allocation = 1
    End Enum

    Public Enum EmailSettingType
        Invoices
        Statements
        ReportsGeneral
        ReportsPO
        PaymentReceipt
    End Enum

    Public Enum EmailSettingFields
        Subject
        PDFFileName
        JointINVPDFFileName
        Message
    End Enum

    ''' <summary>SecurityTable.ModuleID.</summary>
    Public Enum SecurityModuleID
        Main = 0
        Client = 5
        Project = 6
        TimeEntry = 8
        Vendor = 9
        ExpenseLog = 10
        BillingFunction = 11
        BillingReview = 12
        InvoiceReview = 13
        Payment = 14
        Employee = 16
        ReportCenter = 17
        Settings = 20
        ToDoTasks = 26
        Budget = 27
        Estimate = 28
        ServiceFeeSchedule = 29
        ExpenseFeeSchedule = 30
        ProjectJournal = 32
        Attachments = 33
        MemorizedInvoices = 34
        PurchaseOrder = 44
        VendorBill = 46
        PersonalTimeOff = 49
        BankAccountJournal = 64
        Classes = 74
    End Enum

    ''' <summary>RecurringSchedules.BQTableID: what a memorized transaction repeats.</summary>
    Public Enum BQTableName
        TimeExpense = 0
        Invoice = 1
        Prepayment = 2
        VendorBill = 3
        TimeLineApTransaction = 4
    End Enum

    Public Enum BQTableID
        VendorBill = BQTableName.VendorBill
        Check = BQTableName.TimeLineApTransaction
        MemorizedTransactions = SecurityModuleID.MemorizedInvoices
    End Enum

    Public Enum SecurityGroupID
        MainSecurity = SecurityModuleID.Main
        Reports = 18
    End Enum

    ''' <summary>Module numbers the screens pass to gf_GetSecuritySettings under other names.</summary>
    Public Enum SetSecurity
        Project = SecurityModuleID.Project
    End Enum

    Public Enum PageNumber
        CreditCard = 67
    End Enum

    Public Enum SecurityOptions
        Reports_And_General_Journal = 66
    End Enum

    ''' <summary>Bit numbers within a module's security string.</summary>
    Public Enum SecurityModuleSetting
        Read = 0
        InvoiceView = 5
    End Enum

    Public Enum SecurityModuleFunctionsCheck
        View = 0
        Create = 1
    End Enum

    Public Enum SecurityOption
        EnterMemos = 3
        EnterExpenseMemos = 3
        EnterCostRates = 8
        SeeExpAddlCosts = 9
    End Enum

    Public Enum MenuSecurity
        accView = 0
    End Enum

    Public Enum OverrideSecurityPermissionIndex
        accChangeExisting = 1
    End Enum

    ''' <summary>AccountList.AccountTypeID (4 credit card, as the account journal tests it).</summary>
    Public Enum AccountType
        Credit_Card = 4
    End Enum

    ''' <summary>APTransactionDetails.AccountLineIDType: 0 when AccountLineID holds a vendor.</summary>
    Public Enum AccountLineIDTypes
        AcctLineIDVendor = 0
    End Enum

    ''' <summary>
    ''' Employee.VendorType: 0 a plain vendor; the other types are the consultants that the employee
    ''' lists take in with the employees.
    ''' </summary>
    Public Enum VendorType
        Vendor = 0
        Consultant = 1
    End Enum

    ''' <summary>ChangeIDHistory.OperationID: 0 the record's ID changed, 1 the record is gone (both IDs the same).</summary>
    Public Enum ChangeIDHistTypeEnum
        Lost = 1
    End Enum

    ''' <summary>Bit numbers of the expense log's security string: edit billed (14) and approved (15) entries.</summary>
    Public Enum SecurityAccessType
        UNBILL = 14
        RevertApprovedStatus = 15
    End Enum

    ''' <summary>Bit numbers of the pay bills security string (module 58).</summary>
    Public Enum SecOptApPayBills
        AllowDiscounts = 2
    End Enum

    ''' <summary>Column names of the AccountList table, for its rows and readers.</summary>
    Public NotInheritable Class AccountListFields
        Public Const AccountTypeID As String = "AccountTypeID"
        Public Const AccountDesc As String = "AccountDesc"
        Public Const OpenBalance As String = "OpenBalance"
        Public Const OpenBalanceDate As String = "OpenBalanceDate"
    End Class

End Module
