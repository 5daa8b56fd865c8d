' The default accounts gp_LoadAccountDefaults fills from the AccountMapping table (with the same
' starting values as the accounting library's own) and the working accounts the settings screens
' set, beside the ones mdlGProc.25 declares.
Partial Public Module mdlGProc
    Public ccAPAccount As String = "20000"
    Public ccARAccount As String = "11000"
    Public ccUnDepositedFundAccount As String = "12000"
    Public ccDefaultIncomeAccount As String = "40000"
    Public ccDefaultExpenseAccount As String = "60001"
    Public cDefaultClassID As String = ""
    Public cAPAccount As String
    Public cUnDepositedFundAccount As String
    Public cDefaultRetainerLiabilityAccount As String
    Public cMainExpenseTaxAccount As String
End Module
