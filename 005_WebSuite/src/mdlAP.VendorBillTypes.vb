' AP transaction types under the names the vendor bill pages use (numbers as in TransactionType).
Partial Public Module mdlAP

    ''' <summary>APTransactionTable.TransactionType of a vendor bill, whose type 20 rows hold its amount (as the other AP pages read it).</summary>
    Public Enum enumBankTransType As Short
        enPaymentMade = TransactionType.Bill
    End Enum

    ''' <summary>A vendor bill's own APTransactionDetails rows; any other row with its ID pays it.</summary>
    Public Enum enumAPTransType As Short
        enInvoice = TransactionType.Bill
        enDebitNote = TransactionType.JRNL_PARENT_ENTRY
        enManualCreditApplied = TransactionType.PurchaseTax
    End Enum

    Public Enum enumTransactionType As Short
        VBPaymentAmount = TransactionType.JRNL_PARENT_ENTRY
        ERDebitOrCreditVB = TransactionType.Bill
        APCreditsClaimed = TransactionType.PurchaseTax
    End Enum

End Module
