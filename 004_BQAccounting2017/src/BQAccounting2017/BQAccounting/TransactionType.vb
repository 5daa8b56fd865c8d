' Short-backed codes that classify accounting transactions. Unvalued members count up from Check
' at 0 through Retainer_Applied at 24. Later members have fixed values.
Imports System.Data.SqlClient

Namespace BQAccounting2017.BQAccounting


    Public Enum TransactionType As Short
        Check = 0
        ''' <summary>
        ''' Implicit values follow declaration order, so inserting a member here shifts every later
        ''' implicit value, such as Bill from 6.
        ''' </summary>
        EFT
        Transfer
        Deposit
        BillPay
        GENJRNL
        Bill
        BillCredit
        CREDMEMO
        CCCHARGE
        CCCREDIT
        Discount
        Invoice
        ITEMRCPT
        LIABCHK
        PAYCHK
        Payment
        STMTCHG 'Call it Debit Memo
        RCPT
        TAXPMT
        JRNL_PARENT_ENTRY
        OTHER
        MNLINV
        Retainer
        Retainer_Applied



        PayExpense = -4
        ExpTaxBilled = 26
        ServiceTaxBilled = 25
        MST = 27
        MET = 29

        InvoiceCredit = 34

        WriteOff = 33
        NSF = 30
        Debit = 31
        LegacyPayment = 32
        FixedFee = 42
        Service = 43
        Expense = 44

        PurchaseTax = 35

        ' A vendor bill's own AP rows, under the names UpdateReimbPayExpenses uses.
        VendorBill = Bill
        ''' <summary>
        ''' The aliases share numbers (VendorBill 6, Reimbursments 35, VendorPay 20), so converting
        ''' those numbers to text may produce either name.
        ''' </summary>
        Reimbursments = PurchaseTax
        VendorPay = JRNL_PARENT_ENTRY

    End Enum


End Namespace
