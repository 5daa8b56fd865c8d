' Members the vendor bill, purchase order and vendor batch change pages call.
Partial Public Module mdlGProc

    ''' <summary>
    ''' Cost, amount, markup, taxes, reimbursable flag and classification of an expense for a
    ''' project and employee or vendor, as the expense look-up of BRINOMEXAjax finds them.
    ''' </summary>
    Public Sub gp_GetCorrectExpenseRates(ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pExpenseID As String,
                                         ByRef pAmount As Double, ByRef pCostRate As Double, ByRef pMarkUp As Double,
                                         ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double,
                                         ByRef pReimbursable As Integer, ByRef pClassification As String, Optional ByRef pOther As String = "")
        BRINOMEXAjax.GetAjaxExpenseRatesAndClassification(HttpContext.Current, pProjectID, pEmployeeID, pExpenseID, pAmount, pCostRate, pMarkUp,
                                                          pTax1, pTax2, pTax3, pReimbursable, pClassification, 0)
    End Sub

    ''' <summary>
    ''' A module's security string with its settings removed, holding only pValue (e.g. "H"); the
    ''' main module (0) keeps the encrypted employee ID in front, as the security templates do.
    ''' </summary>
    Public Function gf_getDefaultSecuritySettings(ByVal pEncEmpID As String, ByVal pValue As String, ByVal pModuleID As Integer) As String
        If pModuleID = 0 Then Return pEncEmpID & "|" & pValue
        Return pValue
    End Function

End Module
