' Builds the billing review grid one project at a time and recalculates the per-project amounts
' that feed it. All values live in parallel string arrays indexed by project position (fs_ProjID,
' fs_AmtNextDue, fs_ServiceAmt and so on), which these routines read and overwrite in place.
' fp_AddData copies one index of those arrays into a new row of f_dtBillingReview, optionally
' summing labour and expenses from the database first. The fixed-fee, main-service-tax, retainage
' and tax-ceiling routines each adjust AmtNextDue or the bill amount by the difference from a
' previously applied value, so calling them again replaces the earlier amount instead of adding to
' it.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Globalization
Partial Public Class br
    Inherits BasePage

#Region " Variables "


#End Region

#Region " Procedure "

    ''' <summary>
    ''' Appends the project at ai_Index as a new row of f_dtBillingReview and increments fi_Rows.
    ''' With pSkipRecalc set, the labour and expense totals become 0 and no summing queries run.
    ''' </summary>
    Private Sub fp_AddData(ByVal ai_Index As Int16, Optional ByVal pSkipRecalc As Boolean = False)
        ' Any runtime error jumps to Skip, whose Resume Next continues with the statement after
        ' the failing one. A single bad column or query therefore does not stop the row from being
        ' added.
        On Error GoTo Skip
        Dim l_dr As DataRow
        Dim bValue As Boolean
        Dim strExpression As String
        Dim strTotalLabour As String
        Dim dSum As Double
        ' The session number format has its commas turned into dots before it is embedded as the
        ' FORMAT pattern in the non-SQL queries.
        Dim l_strNumberFormat As String = CStr(Session("NumberFormat")).Replace(",", ".")

        If pSkipRecalc = False Then
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' On SQL providers each TimeEntry row (WUD × hours × bill rate) is cast to
                    ' DECIMAL(32,4) and rounded to DecimalPlacesForAmounts before summing. For
                    ' example, 1.0 × 2.5 × 80.333 gives 200.8325, which becomes 200.83 at 2
                    ' places.
                    strTotalLabour = "SELECT SUM(ROUND(CAST((TimeEntry.WUD)*TEHours*TEBillRate AS DECIMAL(32,4))," & Context.Session("DecimalPlacesForAmounts") & _
                        ")) FROM TimeEntry WHERE ProjectID = '" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
                Case Else
                    ' Other providers round each row through FORMAT with the session number
                    ' pattern instead of CAST and ROUND.
                    strTotalLabour = "SELECT SUM(FORMAT((TimeEntry.WUD)*TEHours*TEBillRate,'" & l_strNumberFormat & _
                        "')) FROM TimeEntry WHERE ProjectID = '" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
            End Select

            dSum = gf_ExecuteQueryScalar(strTotalLabour, Session("CnGlobal"), "Double")
            fs_TotalLabour(ai_Index) = FormatNumber(dSum, Context.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ""

            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    ' Expense total per row is ELCost × ELUnits, rounded the same way as labour
                    ' before it is summed.
                    strTotalLabour = "SELECT SUM(ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & Context.Session("DecimalPlacesForAmounts") & _
                        ")) FROM ExpenseLog WHERE ProjectID = '" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
                Case Else
                    strTotalLabour = "SELECT SUM(FORMAT(ELCost*ELUnits,'" & l_strNumberFormat & _
                        "')) FROM ExpenseLog WHERE ProjectID = '" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
            End Select

            ' The sum is reset so the labour figure cannot carry over if the expense query yields
            ' nothing.
            dSum = 0
            dSum = gf_ExecuteQueryScalar(strTotalLabour, Session("CnGlobal"), "Double")
            fs_TotalExpense(ai_Index) = FormatNumber(dSum, Context.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ""
        Else
            fs_TotalLabour(ai_Index) = 0
            fs_TotalExpense(ai_Index) = 0
        End If

        l_dr = f_dtBillingReview.NewRow

        l_dr("ProjectID") = fs_ProjID(ai_Index)
        ' Builds a session-wide list of quoted project IDs, each followed by a comma. After P1 and
        ' P2 it ends in "P1","P2", with a trailing comma.
        Session("BR_TEDProjectID") += """" & fs_ProjID(ai_Index) & """" & ","
        l_dr("Description") = fs_Description(ai_Index)
        l_dr("ContractType") = fs_ConType(ai_Index)
        l_dr("ContractAmount") = fs_ConAmt(ai_Index)
        l_dr("ProjectPONum") = fs_PONum(ai_Index)
        If fs_DueDate(ai_Index) IsNot Nothing AndAlso fs_DueDate(ai_Index) <> "" Then
            l_dr("DueDate") = fs_DueDate(ai_Index)
        End If
        ' In Visual Basic, Nothing compares equal to "", so both a missing and an empty due date
        ' are stored as DBNull.
        If fs_DueDate(ai_Index) = "" Then
            l_dr("DueDate") = DBNull.Value
        Else
            l_dr("DueDate") = fs_DueDate(ai_Index)
        End If

        ' Empty retainer-available values are normalised to "0" in the array itself, so later code
        ' sees a number.
        If fs_ClientRetAvail(ai_Index) = "" Then
            fs_ClientRetAvail(ai_Index) = "0"
        End If
        If fs_ParentProjectRetAvail(ai_Index) = "" Then
            fs_ParentProjectRetAvail(ai_Index) = "0"
        End If
        l_dr("ClientRetAvail") = fs_ClientRetAvail(ai_Index)
        l_dr("ParentProjectRetAvail") = fs_ParentProjectRetAvail(ai_Index)
        l_dr("RootProjectID") = gf_GetGrandParentOfProject(fs_ProjID(ai_Index))
        l_dr("AmtBilled") = fs_AmtBilled(ai_Index)
        l_dr("AmtPaid") = fs_AmtPaid(ai_Index)
        l_dr("AmtOwed") = fs_AmtOwed(ai_Index)
        l_dr("Hrs") = fs_Hrs(ai_Index)
        l_dr("AmtBillable") = fs_AmtBillable(ai_Index)
        l_dr("Exp") = fs_Exp(ai_Index)
        l_dr("Discount") = fs_Discount(ai_Index)
        ' Retainer shown is the sum of the project's own retainer, the parent-project retainer
        ' applied and the client retainer applied. For example, 100 + 50 + 25 gives 175.
        l_dr("Retainer") = CDbl(fs_Retainer(ai_Index)) + CDbl(fs_PPRetApplied(ai_Index)) + CDbl(fs_ClientRetApplied(ai_Index))
        l_dr("RetainageAmt") = fs_RetainageAmt(ai_Index)
        l_dr("RetainageTillDate") = fs_retainageTillDate(ai_Index)
        l_dr("MaxRetainageAmt") = fs_MaxRetainageAmt(ai_Index)
        l_dr("FixedFeeAmt") = fs_fixedFee(ai_Index)

        ' Rounds AmtNextDue to DecimalPlacesForAmounts by formatting it as currency and parsing
        ' back with NumberStyles.Currency. For example, 12.3456 at 2 places is stored as "12.35".
        l_dr("AmtNextDue") = CStr(Double.Parse(FormatCurrency(fs_AmtNextDue(ai_Index), Context.Session("DecimalPlacesForAmounts"), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), NumberStyles.Currency))

        If fs_Bill(ai_Index) <> "" Then l_dr("Bill") = CBool(fs_Bill(ai_Index))
        ' Joint is gated on Bill being non-empty, not on Joint itself. When Bill is empty, Joint
        ' stays unset even if it has a value.
        If fs_Bill(ai_Index) <> "" Then l_dr("Joint") = CBool(fs_Joint(ai_Index))

        l_dr("ClientID") = fs_ClientID(ai_Index)
        l_dr("ParentProject") = fs_ParentProject(ai_Index)
        l_dr("PhaseDescription") = fs_PhaseDescription(ai_Index)
        l_dr("ProjectStatus") = fs_ProjectStatus(ai_Index)
        l_dr("ProjMgr") = fs_ProjMgr(ai_Index)
        l_dr("Row") = fs_Row(ai_Index)
        l_dr("ClassID") = fs_ClassID(ai_Index)
        l_dr("ARAccountID") = fs_ARAccountID(ai_Index)
        l_dr("IncomeAccountID") = fs_IncomeAccountID(ai_Index)

        If fs_Bill(ai_Index) <> "" Then l_dr("BillSched") = CBool(fs_BillSched(ai_Index))
        l_dr("BSDCounter") = fs_BSDCounter(ai_Index)

        ' Setting FRMBILLREV_USEMEMO2, default "0", decides which memo column receives the project
        ' memo.
        bValue = gf_GetSettings(CType(Context.Session("cnGlobal"), OleDbConnection), "FRMBILLREV_USEMEMO2", "0", False, "", False)

        Dim strProjectMemoStatus As String = ""
        Dim strProjectMemo As String = ""
        strExpression = "SELECT UseProjectMemoOnInv From Project Where ProjectID='" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
        strProjectMemoStatus = gf_ExecuteQueryScalar(strExpression, Context.Session("cnGlobal"))

        ' The project memo is used only when UseProjectMemoOnInv is not "0" and the memo text is
        ' non-empty. It then goes into Memo2 or Memo and clears the other; otherwise the memos
        ' already in the arrays are kept.
        If strProjectMemoStatus <> "0" Then
            strExpression = "SELECT ProjectMemo From Project Where ProjectID='" & Replace(fs_ProjID(ai_Index), "'", "''") & "'"
            strProjectMemo = gf_ExecuteQueryScalar(strExpression, Context.Session("cnGlobal"))

            If strProjectMemo <> "" Then
                If bValue = True Then
                    fs_Memo2(ai_Index) = strProjectMemo
                    fs_Memo(ai_Index) = ""
                Else
                    fs_Memo2(ai_Index) = ""
                    fs_Memo(ai_Index) = strProjectMemo
                End If
            End If
        End If
        l_dr("Memo") = fs_Memo(ai_Index)
        l_dr("Memo2") = fs_Memo2(ai_Index)
        l_dr("RetPaid") = fs_RetPaid(ai_Index)
        l_dr("RetApply") = fs_RetApply(ai_Index)
        l_dr("RetAvail") = fs_RetAvail(ai_Index)
        l_dr("ExtraAmount") = fs_ExtraAmount(ai_Index)
        l_dr("ExtraAmountBilledToDate") = fs_ExtraAmountBilledToDate(ai_Index)
        l_dr("ExtraTaxAmtBilledToDate") = fs_ExtraTaxAmtBilledToDate(ai_Index)
        l_dr("ExtraExpAmountBilledToDate") = fs_ExtraExpAmountBilledToDate(ai_Index)
        l_dr("ExtraExpTaxAmtBilledToDate") = fs_ExtraExpTaxAmtBilledToDate(ai_Index)
        l_dr("ServiceAmt") = fs_ServiceAmt(ai_Index)
        l_dr("ExpAmt") = fs_ExpAmt(ai_Index)
        l_dr("ServiceTaxAmt") = fs_ServiceTaxAmt(ai_Index)
        l_dr("ExpTaxAmt") = fs_ExpTaxAmt(ai_Index)
        If fs_Bill(ai_Index) <> "" Then l_dr("ProjJointFlag") = fs_ProjJointFlag(ai_Index)
        l_dr("InvDate") = fs_InvDate(ai_Index)
        l_dr("CliConID") = fs_CliConID(ai_Index)
        l_dr("MainServiceTaxAmt") = fs_MainServiceTaxAmt(ai_Index)
        l_dr("MainExpenseTaxAmt") = fs_MainExpenseTaxAmt(ai_Index)
        l_dr("MST") = fs_MainServiceTax(ai_Index)
        l_dr("MET") = fs_MainExpenseTax(ai_Index)
        ' PercentComplete must parse as a number and is rounded to gs_DecimalPlaces.
        l_dr("PercentComplete") = Math.Round(Double.Parse(fs_PercentComplete(ai_Index)), gs_DecimalPlaces)
        l_dr("TotalLabour") = fs_TotalLabour(ai_Index)
        l_dr("TotalExpense") = fs_TotalExpense(ai_Index)
        l_dr("ServiceAmtBilledtoDate") = fs_ServiceAmtBilledtoDate(ai_Index)
        l_dr("FixedFeeAmtBilledtoDate") = fs_fixedFeeToDate(ai_Index)
        l_dr("ServiceTaxAmtBilledtoDate") = fs_ServiceTaxAmtBilledtoDate(ai_Index)
        l_dr("MSTBilledToDate") = fs_MSTBilledToDate(ai_Index)
        l_dr("METBilledToDate") = fs_METBilledToDate(ai_Index)
        l_dr("ExpTaxAmtBilledToDate") = fs_ExpTaxAmtBilledToDate(ai_Index)
        l_dr("ExpAmtBilledtoDate") = fs_ExpAmtBilledtoDate(ai_Index)
        l_dr("WUD") = fs_WUD(ai_Index)
        l_dr("ExtraTaxAmount") = fs_ExtraTaxAmount(ai_Index)
        l_dr("ExtraExpAmount") = fs_ExtraExpAmount(ai_Index)
        l_dr("ExtraExpTaxAmount") = fs_ExtraExpTaxAmount(ai_Index)
        l_dr("TermID") = fs_TermID(ai_Index)

        l_dr("CurrencyID") = fs_CurID(ai_Index)

        f_dtBillingReview.Rows.Add(l_dr)
        fi_Rows += 1
        l_dr = Nothing
        Exit Sub
Skip:
        Resume Next
        l_dr = Nothing
        gp_LogExceptionHandler(Nothing, False, "Billing Review - fp_AddData()" & Environment.NewLine & Err.Number & vbNewLine & Err.ToString & vbNewLine & fs_ProjID(ai_Index).ToString)
    End Sub

    ''' <summary>
    ''' Recomputes the main service tax for project i from Project.MainServiceTax and swaps it into
    ''' AmtNextDue in place of the previous value. A missing rate is treated as 0.
    ''' </summary>
    Friend Sub fp_CalculateFinalMST(ByVal i As Integer)
        Dim lstrQuery As String = "Select MainServiceTax from Project where ProjectID = '" & Replace(fs_ProjID(i), "'", "''") & "'"
        Dim lstrMainServiceTax = gf_ExecuteQueryScalar(lstrQuery, Session("CnGlobal")) & ""
        Dim lstrMST As Double
        If lstrMainServiceTax = "" Then
            lstrMainServiceTax = "0"
        End If
        ' With fs_ExcludeServiceLineTaxes "0", the rate applies to services plus service-line tax;
        ' otherwise it applies to services only. For example, 1000 + 50 at 5% gives 52.5, while
        ' 1000 alone gives 50.
        If fs_ExcludeServiceLineTaxes(i) = "0" Then
            lstrMST = (CDbl(fs_ServiceAmt(i)) + CDbl(fs_ServiceTaxAmt(i))) * Convert.ToDouble(CDec(lstrMainServiceTax)) / 100
        Else
            lstrMST = CDbl(fs_ServiceAmt(i)) * Convert.ToDouble(CDec(lstrMainServiceTax)) / 100
        End If

        Try
            ' Subtracts the old main service tax and adds the new one. Old 50 and new 52.5 turn an
            ' AmtNextDue of 1100 into 1102.5. A conversion failure is swallowed and leaves the tax
            ' amount unchanged.
            fs_AmtNextDue(i) = CDbl(fs_AmtNextDue(i)) - CDbl(fs_MainServiceTaxAmt(i)) + lstrMST
            fs_MainServiceTaxAmt(i) = CStr(lstrMST)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Recalculates the fixed fee for cost-plus contracts. FixedFeeAmtTillDate holds the fee
    ''' applied by the previous call, which is removed from the base and from the totals so repeated
    ''' calls do not compound. Other contract types are left untouched.
    ''' </summary>
    Friend Sub fp_calculateFixedFee(ByVal i As Integer)

        Dim strExpression As String = ""
        Dim strFixedFeePer As String
        Dim FixedFeeAmtTillDate As Double

        FixedFeeAmtTillDate = CDbl(fs_fixedFee(i))

        If fs_ConType(i) = "Cost + Fixed Fee" Then
            If fs_ExpensesPartOfContract(i) = "1" Then
                ' The fee share is the billable base times ProjectFixedFee ÷ ConAmt, with expenses
                ' included only when they are part of the contract. For example, (1000 − 0) × 500
                ' ÷ 10000 gives 50.
                fs_fixedFee(i) = (CDbl(fs_ServiceAmt(i)) + CDbl(fs_ServiceTaxAmt(i)) + CDbl(fs_ExpAmt(i)) + CDbl(fs_ExpTaxAmt(i)) - FixedFeeAmtTillDate) * CDbl(fs_ProjectFixedFee(i)) / CDbl(fs_ConAmt(i))
            Else
                fs_fixedFee(i) = (CDbl(fs_ServiceAmt(i)) + CDbl(fs_ServiceTaxAmt(i)) - FixedFeeAmtTillDate) * CDbl(fs_ProjectFixedFee(i)) / CDbl(fs_ConAmt(i))
            End If

            ' Caps the fee at what remains of the project fee. With a fee of 500 and 480 already
            ' billed, 50 becomes 20; a negative result is then floored to zero.
            If (CDbl(fs_fixedFee(i)) > (CDbl(fs_ProjectFixedFee(i)) - CDbl(fs_fixedFeeToDate(i)))) Then
                fs_fixedFee(i) = CDbl(fs_ProjectFixedFee(i)) - CDbl(fs_fixedFeeToDate(i))
            End If
            If (CDbl(fs_fixedFee(i)) < 0) Then
                fs_fixedFee(i) = "0" & gs_decChar & "00"
            End If

            ' AmtNextDue and ServiceAmt change only by the difference between the new fee and the
            ' fee already folded in.
            fs_AmtNextDue(i) = CDbl(fs_AmtNextDue(i)) + CDbl(fs_fixedFee(i)) - FixedFeeAmtTillDate

            fs_ServiceAmt(i) = CDbl(fs_ServiceAmt(i)) + CDbl(fs_fixedFee(i)) - FixedFeeAmtTillDate

        ElseIf fs_ConType(i) = "Cost + Percentage" Then
            ' Cost + Percentage takes its rate from Project.FixedFeePercentage as a percentage of
            ' the same base.
            strExpression = "SELECT FixedFeePercentage FROM Project WHERE ProjectID = '" & Replace(fs_ProjID(i), "'", "''") & "'"
            strFixedFeePer = gf_ExecuteQueryScalar(strExpression, Session("cnGlobal"))
            If fs_ExpensesPartOfContract(i) = "1" Then
                fs_fixedFee(i) = (CDbl(fs_ServiceAmt(i)) + CDbl(fs_ServiceTaxAmt(i)) + CDbl(fs_ExpAmt(i)) + CDbl(fs_ExpTaxAmt(i)) - FixedFeeAmtTillDate) * CDbl(strFixedFeePer) / 100
            Else
                fs_fixedFee(i) = (CDbl(fs_ServiceAmt(i)) + CDbl(fs_ServiceTaxAmt(i)) - FixedFeeAmtTillDate) * CDbl(strFixedFeePer) / 100
            End If
            If (CDbl(fs_fixedFee(i)) < 0) Then
                fs_fixedFee(i) = "0.00"
            End If
            ' Rounds the fee to DecimalPlacesForAmounts with halves going away from zero, so
            ' 12.345 becomes 12.35.
            fs_fixedFee(i) = Decimal.Round(Decimal.Parse(fs_fixedFee(i), NumberStyles.Currency), CInt(Context.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)
            fs_AmtNextDue(i) = CDbl(fs_AmtNextDue(i)) + CDbl(fs_fixedFee(i)) - FixedFeeAmtTillDate
            fs_ServiceAmt(i) = CDbl(fs_ServiceAmt(i)) + CDbl(fs_fixedFee(i)) - FixedFeeAmtTillDate
        End If
    End Sub

    ''' <summary>
    ''' Sets retainage for project i as a percentage of AmtNextDue, using Project.RetainagePercent.
    ''' This depends on AmtNextDue already holding its final value.
    ''' </summary>
    Friend Sub fp_calculateRetainage(ByVal i As Integer)
        Dim strExpression As String = ""
        Dim strRetainagePercent As String

        strExpression = "SELECT RetainagePercent FROM Project WHERE ProjectID = '" & Replace(fs_ProjID(i), "'", "''") & "'"
        strRetainagePercent = gf_ExecuteQueryScalar(strExpression, Session("cnGlobal"))

        ' For example, an AmtNextDue of 2000 at 10% gives a retainage of 200.
        fs_RetainageAmt(i) = CDbl(fs_AmtNextDue(i)) * CDbl(strRetainagePercent) / 100

        ' A maximum of 0 means no cap. Otherwise retainage is limited to what remains under the
        ' maximum: a maximum of 500 with 400 already held caps 200 at 100.
        If CDbl(fs_MaxRetainageAmt(i)) = 0 Then

        Else
            If CDbl(fs_RetainageAmt(i)) > (CDbl(fs_MaxRetainageAmt(i)) - CDbl(fs_retainageTillDate(i))) Then
                fs_RetainageAmt(i) = CDbl(fs_MaxRetainageAmt(i)) - CDbl(fs_retainageTillDate(i))
            End If
        End If

        ' A negative result, for instance when more than the maximum has already been held, is
        ' floored to zero using the session decimal character.
        If (CDbl(fs_RetainageAmt(i)) < 0) Then
            fs_RetainageAmt(i) = "0" & gs_decChar & "00"
        End If
    End Sub

    ''' <summary>
    ''' Limits the main service tax and main expense tax to their ceilings, treating a ceiling of
    ''' zero or less as no limit. Any excess above a ceiling is taken off the bill amount, so an MST
    ''' of 120 with a ceiling of 100 lowers a bill of 1120 to 1100. All three values are parsed and
    ''' returned as strings through ByRef.
    ''' </summary>
    Private Sub subApplyTaxCeiling(ByRef strMST As String, ByRef strMET As String, ByRef strBillAmt As String)
        If decMSTCeil > 0 AndAlso Convert.ToDecimal(strMST) > decMSTCeil Then
            strBillAmt = (Convert.ToDecimal(strBillAmt) - Convert.ToDecimal(strMST) + decMSTCeil).ToString
            strMST = decMSTCeil.ToString
        End If
        If decMETCeil > 0 AndAlso Convert.ToDecimal(strMET) > decMETCeil Then
            strBillAmt = (Convert.ToDecimal(strBillAmt) - Convert.ToDecimal(strMET) + decMETCeil).ToString
            strMET = decMETCeil.ToString
        End If
    End Sub

#End Region

End Class
