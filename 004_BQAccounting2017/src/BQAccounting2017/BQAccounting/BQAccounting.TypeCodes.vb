Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting

        ''' <summary>
        ''' Lets the SQL builders read this instance's accounts as BQAccounting.cXxx.
        ''' </summary>
        Private ReadOnly BQAccounting As BQAccounting = Me

        ''' <summary>
        ''' Codes written to ARTransactionDetails.TransactionType, in TransactionType numbering
        ''' (the Jet total-row union spells the sales lines as 12, 11, 25, 26, 27, 29 and 42).
        ''' </summary>
        Public Enum JournalEntryType As Short
            Sales_Invoice = TransactionType.Invoice
            Sales_Item_User = TransactionType.Invoice
            Sales_Item_User_Time = TransactionType.Invoice
            Sales_Item_User_Expense = TransactionType.Invoice
            Sales_Item_NonItem = TransactionType.Invoice
            Sales_Item_OnlyServices = TransactionType.Invoice
            Sales_Item_OnlyExpenses = TransactionType.Invoice
            Item_Sale_Revenue = TransactionType.Invoice
            Sales_Item_DiscountUser = TransactionType.Discount
            Sales_Item_Stax = TransactionType.ServiceTaxBilled
            Sales_Item_Exptax = TransactionType.ExpTaxBilled
            Sales_Item_Main_Stax = TransactionType.MST
            Sales_Item_Main_Exptax = TransactionType.MET
            Sales_Item_FixedFee = TransactionType.FixedFee
            Inventory_Sales_Taxes = TransactionType.TAXPMT
            Inventory_Purchase_Tax = TransactionType.PurchaseTax
            Prepayments_Payments_Applied = TransactionType.Retainer_Applied
            Expense = TransactionType.Expense
        End Enum

        ''' <summary>
        ''' A vendor bill's own AP rows (see InsertVBIntoAPTables); any other row is a payment.
        ''' </summary>
        Private Enum enuAPTransactionType As Short
            VendorBill = TransactionType.Bill
            CancelledTransaction = TransactionType.PurchaseTax
            VoidVB = TransactionType.JRNL_PARENT_ENTRY
        End Enum

        ''' <summary>
        ''' A card payment of expenses is a card charge, as IsTimeEntryExpenseLogLinkedToPaidAP
        ''' reads it back.
        ''' </summary>
        Private Enum enumTransactionType As Short
            PayReimburseWithCC = TransactionType.CCCHARGE
        End Enum

        Private Enum enumAPTransactionType As Short
            VendorBillPayment = TransactionType.BillPay
        End Enum

        ''' <summary>
        ''' The card's own line, typed as in CreateCCChargeForImport.
        ''' </summary>
        Private Enum enumAPRegisterType As Short
            EmployeeExpensesAccount = TransactionType.CCCREDIT
        End Enum

        ''' <summary>
        ''' A subcontractor is paid as a vendor (IsSub), as InsertReimbursableVB does.
        ''' </summary>
        Private Enum enumPayeeType As Short
            SubContractor = PayeeType.VENDOR
            Employee = PayeeType.EMPLOYEE
        End Enum

    End Class
End Namespace
