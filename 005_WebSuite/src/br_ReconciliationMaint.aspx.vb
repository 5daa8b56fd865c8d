' Computes an extra-line charge from text inputs: cost times units, with purchase tax removed,
' then marked up, then taxed by three summed percentage rates, returning either the full charge or
' only its tax portion.
Imports System.Data.SqlClient
Imports System.Math

Partial Public Class br
    Inherits BasePage

    Private Function fp_GetELChargeAmount(ByVal pELCost As String, ByVal pELUnits As String, ByVal pELTax1 As String, ByVal pELTax2 As String, ByVal pELTax3 As String, ByVal pELMarkup As String, ByVal pELPurchaseTaxRate As String, ByVal pTaxOnly As Boolean) As Double
        Dim vELCost As Decimal
        Dim vELUnits As Decimal
        Dim vELMarkup As Decimal
        Dim vELTax1 As Decimal
        Dim vELTax2 As Decimal
        Dim vELTax3 As Decimal
        Dim vELPurchaseTaxRate As Decimal
        Dim vResult As Decimal
        Dim vCostPlusMarkup As Decimal
        Dim vTax As Decimal

        ' Each text value is read as a US-format number and converted to Decimal, so the
        ' arithmetic below runs in Decimal and only the final result becomes Double.
        vELCost = CDec(gf_ConvertUSNumToGlobalDecimal(pELCost))
        vELUnits = CDec(gf_ConvertUSNumToGlobalDecimal(pELUnits))
        vELMarkup = CDec(gf_ConvertUSNumToGlobalDecimal(pELMarkup))
        vELTax1 = CDec(gf_ConvertUSNumToGlobalDecimal(pELTax1))
        vELTax2 = CDec(gf_ConvertUSNumToGlobalDecimal(pELTax2))
        vELTax3 = CDec(gf_ConvertUSNumToGlobalDecimal(pELTax3))
        vELPurchaseTaxRate = CDec(gf_ConvertUSNumToGlobalDecimal(pELPurchaseTaxRate))

        vResult = vELCost * vELUnits
        ' Example: cost 10, units 2, purchase rate 25, markup 50, taxes 5+5+0 gives 20/1.25=16,
        ' then 24, tax 2.4, total 26.4.
        vResult = vResult / (1 + (vELPurchaseTaxRate / 100))

        vCostPlusMarkup = vResult * (1 + (vELMarkup / 100))

        vTax = vCostPlusMarkup * ((vELTax1 + vELTax2 + vELTax3) / 100)

        ' When pTaxOnly is True, only the tax (2.4 in the example) is returned, without the
        ' marked-up cost.
        If pTaxOnly = True Then
            Return CDbl(vTax)
        Else
            vResult = vCostPlusMarkup + vTax
            Return CDbl(vResult)
        End If

    End Function

End Class
