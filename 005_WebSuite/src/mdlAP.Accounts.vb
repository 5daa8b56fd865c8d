' The default accounts gp_LoadAccountDefaults fills from the AccountMapping table, with the same
' starting values as the accounting library's own.
Partial Public Module mdlAP
    Public ccAPAccount As String = "20000"
    Public ccARAccount As String = "11000"
    Public ccUnDepositedFundAccount As String = "12000"
    Public ccDefaultIncomeAccount As String = "40000"
    Public ccDefaultExpenseAccount As String = "60001"
    Public ccDefaultRetainerLiabilityAccount As String = "2200"
    Public cDefaultClassID As String = ""
End Module
