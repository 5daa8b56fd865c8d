' Declares the shared enumerations for database kind, calling page or control, target table,
' status filter, compensation frequency and grouping view. It also declares the numeric codes
' stored for payment methods and payee types. Members without explicit values count up from the
' previous one, so their order fixes their numbers.
Namespace BQENUMS

#Region " Enumeration "

    Public Enum BQWS_DataBaseType
        MSAccess
        SQL
        MSDE
    End Enum

    ''' <summary>
    ''' Starts at 1, so Activity is 2, Expense 3 and Project 4, and a value of 0 matches no member.
    ''' </summary>
    Public Enum BQWS_ProjectControlType
        Employee = 1
        Activity
        Expense
        Project
    End Enum

    ''' <summary>
    ''' Project is 1 here but 4 in the project control type, so values do not carry over between the
    ''' two.
    ''' </summary>
    Public Enum BQWS_EmployeeControlType
        Project = 1
        Activity
        Expense
    End Enum

    ''' <summary>
    ''' Numbered from 0, so an unset value is TimeCardPage, not None.
    ''' </summary>
    Public Enum BQWS_CallingPage
        TimeCardPage
        ExpenseLogPage
        SimpleTimeCardPage
        ProjectControl
        EmployeeConrol
        SimpleExpenseLog
        None
    End Enum

    Public Enum BQWS_FillGridAS
        Employee
        Activity
        Expense
        Project
    End Enum

    Public Enum BQWS_TableName
        Employees
        Projects
        Activities
        Expenses
        Vendors
        EmpVen
        Items
        ControlActivity
        ControlExpenses
        ControlProject
        IncomeExpenseAccount
        EmpVenGroup
        EmpGroup
        EmpVenClient
        Accounts
        BankAccount
        Depositor
        ReconciliationAccounts
    End Enum

    Public Enum BQWS_Status
        Active
        InActive
        All
        ActiveAndPending
    End Enum

    Public Enum BQWS_CompTimeFrequency
        Daily
        Weekly
        BiWeekly
        SemiMonthly
        Monthly
        Yearly
    End Enum

    Public Enum BQWS_ViewBY
        Client
        Project
        Invoice
        ReferenceNum
    End Enum

    ''' <summary>
    ''' Payment.PayMethod as stored: the numbers the payment page gives each method in its list.
    ''' </summary>
    Public Enum BQWS_PayMethod
        Writeoff = 4
        Debit = 6
        UseRetainer = 10
        NSF = 11
        Payment = 15
        ''' <summary>
        ''' Retainer takes 16 and RetainerLiability 17 by following Payment, so inserting a member
        ''' before them would change the stored numbers.
        ''' </summary>
        Retainer
        RetainerLiability
    End Enum

    ''' <summary>
    ''' APTransactionDetails.PayeeType beyond the accounting library's vendor (0), employee (1) and
    ''' client (2): a check written against accounts only.
    ''' </summary>
    Public Enum BQWS_PayeeType
        Other = 3
    End Enum

#End Region

End Namespace
