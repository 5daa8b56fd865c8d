Imports System.Data.OleDb
Imports System.Convert

Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Math
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Web.HttpServerUtility
Imports BQAccounting2017

Partial Public Class br
    Inherits BasePage

    'Balance Forward variables
    Dim fi_Rows As Short
    Dim decMSTCeil As Decimal
    Dim decMETCeil As Decimal
    Dim fb_validProcess As Boolean

    '2011.11.25 Adding Draft Billing related changes

    Dim fs_ProjID() As String
    Dim fs_ConAmt() As String
    Dim fs_InvNum() As String
    Friend fs_WUD() As String ' 2011.12.05 - changed to Friend from Private for mdlGProc.vb

    Dim fs_ClientRetAvail() As String
    Dim fs_ClientRetApplied() As String

    Dim fs_PPRetApplied() As String
    Dim fs_ParentProjectRetAvail() As String

    Dim fs_ActualServiceAmt() As String

    Dim fs_Exp() As String
    Dim fs_Retainer() As String
    Dim fs_Discount() As String

    Friend fs_AmtNextDue() As String

    Dim fs_ClientID() As String
    Dim fs_RootProject() As String
    Dim fs_Row() As String

    Friend fs_ServiceAmt() As String
    Dim fs_ExpAmt() As String

    Friend fs_ServiceTaxAmt() As String
    Dim fs_ExpTaxAmt() As String

    Dim fs_ServiceAmtBilledtoDate() As String

    Dim fs_RetAvail() As String
    Dim fs_MainServiceTax() As String
    Dim fs_MainExpenseTax() As String

    Friend fs_MainServiceTaxAmt() As String
    Friend fs_MainExpenseTaxAmt() As String
    Dim fs_PercentComplete() As String
    Dim fs_PercentCompleteValueWithoutRounding() As String
    Friend fs_ExtraAmount() As String

    Protected WithEvents gridBR As System.Web.UI.WebControls.GridView
    Protected WithEvents txtBufferState As System.Web.UI.WebControls.HiddenField


    Private Sub PrintAmtPercent(ByVal i As Integer)
        Try
            'This Sub calculates Amt Next Due, Main Service and Expense Taxes

            'How do we calculate percent (previous project formula)?
            'ContractAmount - Billed To

            'Before we used to add expenses to Billed AND exclude Retainer, Discount and Agreed End Date and COS code columns

            'Now we are including them

            'What they added now:
            'Now take into account Retainer, Discount, Expense, and Extension

            'What they did not change:
            'We take WUD into account in both cases

            Dim percent As Double
            percent = Convert.ToDouble(fs_PercentComplete(i))

            ' A zero percent leaves every array for this row untouched, including amount next due,
            ' taxes, service amounts and WUD.
            If percent = 0 Then 'no need to process
                Exit Sub
            End If


            ' Worked example: 50 percent of a 10000 contract with 3000 billed to date, 200
            ' expenses and 100 extra amount gives 5000 - (3000 - 200 - 100) = 2300 next due.
            Dim TempAmtNextDue As Decimal


            'calculating amt next due

            'Amount Next Due = PercentComplete * Contract amount - (ServiceAmtBilledtoDate - Exp - ExtraAmount())

            '2011.11.24 Adding GMMDE-162 Fix VB 2) change for ExtraAmount
            TempAmtNextDue = percent / 100 * Convert.ToDecimal(fs_ConAmt(i)) - (Convert.ToDecimal(fs_ServiceAmtBilledtoDate(i)) - Convert.ToDecimal(fs_Exp(i)) - Convert.ToDecimal(fs_ExtraAmount(i)))


            ' A zero or negative result also leaves the row untouched, so nothing below runs for
            ' it.
            If TempAmtNextDue > 0 Then

                Dim decLastUnitPrice As Decimal = Decimal.Parse(fs_ServiceAmt(i), System.Globalization.NumberStyles.Currency)

                Dim decTempMainServiceTaxable As Decimal
                Dim decTempMainServiceTaxableAmt As Decimal

                Dim decTempMainExpenseTaxableAmt As Decimal
                Dim decTempMainExpenseTax As Decimal
                Dim decTempMainServiceTax As Decimal

                ' Here the contract amount already includes tax, so both taxes are backed out of
                ' the amount rather than added on top, and fs_AmtNextDue keeps the unformatted raw
                ' value.
                If blnConAmtIncTax = True Then
                    'after adjusting the Purchase Markup and Service Markup
                    'subtract all retainer, discount, orig exp from the amt next due
                    'then get the main service taxable and main expense taxable

                    fs_AmtNextDue(i) = TempAmtNextDue.ToString

                    'adjust the amount next due to take into account retainer, Discount, expense
                    Dim decTempNextDue As Decimal
                    Dim decTempNextDueTaxable As Decimal

                    ' Retainer and discount are added back so that tax is worked out on the full
                    ' billed value, not on what remains after them.
                    decTempNextDueTaxable = TempAmtNextDue + Convert.ToDecimal(fs_Retainer(i)) + Convert.ToDecimal(fs_Discount(i))

                    '2011.11.10 Adding DLM031 Fix
                    decTempNextDue = Convert.ToDecimal(fs_ExpAmt(i)) + Convert.ToDecimal(fs_ExpTaxAmt(i))

                    ' Gross expense amount, e.g. base 1000 at 10 percent gives 1100, so the
                    ' expense tax below is 100.
                    decTempMainExpenseTaxableAmt = decTempNextDue + decTempNextDue * (Convert.ToDecimal(fs_MainExpenseTax(i)) / 100)


                    decTempMainExpenseTax = decTempMainExpenseTaxableAmt - decTempNextDue

                    '2011.12.06 Adding apply ceiling amount
                    If decMETCeil > 0 Then
                        ' When the tax is over the ceiling, the excess comes off the gross too;
                        ' with a ceiling of 60 the example becomes gross 1060 and tax 60.
                        If decTempMainExpenseTax > decMETCeil Then
                            decTempMainExpenseTaxableAmt = decTempMainExpenseTaxableAmt - decTempMainExpenseTax + decMETCeil
                            decTempMainExpenseTax = CDec(decMETCeil.ToString)
                        End If

                    End If
                    '2011.12.06 End  Adding apply ceiling amount

                    'take out main expense tax

                    '2011.07.28 Saving decTempMainServiceTaxable
                    decTempMainServiceTaxable = decTempNextDueTaxable - decTempMainExpenseTaxableAmt

                    'subtract the service markup
                    decTempMainServiceTax = decTempMainServiceTaxable / (1 + Convert.ToDecimal(fs_MainServiceTax(i)) / 100)

                    ' At this point decTempMainServiceTax holds the service amount with tax taken
                    ' out, and this line leaves the tax itself in decTempMainServiceTaxableAmt;
                    ' e.g. 1100 at 10 percent gives 1000 and 100.
                    decTempMainServiceTaxableAmt = decTempMainServiceTaxable - decTempMainServiceTax
                    '2011.12.06 Adding apply ceiling amount
                    If decMSTCeil > 0 Then
                        If decTempMainServiceTaxableAmt > decMSTCeil Then
                            ' The tax above the ceiling moves back into the service amount so
                            ' their sum is unchanged; tax 100 with a ceiling of 60 gives 1040 and
                            ' 60.
                            decTempMainServiceTax = decTempMainServiceTax + (decTempMainServiceTaxableAmt - decMSTCeil)
                            decTempMainServiceTaxableAmt = CDec(decMSTCeil.ToString)
                        End If
                    End If
                    '2011.12.06 End Adding apply ceiling amount

                    'set the fs_MainServiceTaxAmt()
                    fs_MainExpenseTaxAmt(i) = FormatNumber(decTempMainExpenseTax, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))).ToString
                    ' fs_MainServiceTaxAmt receives the tax, not the taxable amount, despite the
                    ' variable name.
                    fs_MainServiceTaxAmt(i) = FormatNumber(decTempMainServiceTaxableAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))).ToString

                    ' The factor keeps the previous split between service amount and service tax;
                    ' a service amount below 0.01 uses 1 so there is no division by zero.
                    Dim dblDiscFact As Double
                    '2011.11.22 Adding deleting leave items at 0 rate
                    If fs_ServiceAmt(i) < 0.01 Then

                        dblDiscFact = 1

                    Else
                        ' E.g. service 800 and service tax 200 give 1.25, so a new total of 1000
                        ' splits into 800 and 200 again.
                        dblDiscFact = (Convert.ToDecimal(fs_ServiceAmt(i)) + Convert.ToDecimal(fs_ServiceTaxAmt(i))) / Convert.ToDecimal(fs_ServiceAmt(i))
                    End If


                    ' The next line reads the value just written here, so these two lines must
                    ' stay in this order.
                    fs_ServiceAmt(i) = Convert.ToString(decTempMainServiceTax / dblDiscFact)
                    fs_ServiceTaxAmt(i) = Convert.ToString(decTempMainServiceTax - Convert.ToDecimal(fs_ServiceAmt(i)))

                Else
                    'adjust the amount next due to take into account retainer, Discount, expense
                    Dim decTempNextDue As Decimal
                    Dim decTempNextDueTax As Decimal

                    ' Without included tax, retainer and discount are added back before the taxes
                    ' are added on top.
                    decTempNextDue = TempAmtNextDue + Convert.ToDecimal(fs_Retainer(i)) + Convert.ToDecimal(fs_Discount(i))

                    '2011.11.10 Adding DLM031 Fix
                    decTempNextDueTax = Convert.ToDecimal(fs_ExpAmt(i)) + Convert.ToDecimal(fs_ExpTaxAmt(i))

                    'get the taxable and tax amount for exp and fees
                    decTempMainExpenseTaxableAmt = decTempNextDueTax + (decTempNextDueTax * (Convert.ToDecimal(fs_MainExpenseTax(i)) / 100))
                    decTempMainExpenseTax = decTempMainExpenseTaxableAmt - decTempNextDueTax


                    ' Here the expense base, not the taxed expense amount, is taken out of the
                    ' service portion.
                    decTempMainServiceTaxable = decTempNextDue - decTempNextDueTax
                    decTempMainServiceTax = decTempMainServiceTaxable + decTempMainServiceTaxable * (Convert.ToDecimal(fs_MainServiceTax(i)) / 100)
                    decTempMainServiceTaxableAmt = decTempMainServiceTax - decTempMainServiceTaxable

                    '2011.12.06 Adding apply ceiling amount
                    If decMSTCeil > 0 Then
                        ' In this branch a ceiling only caps the tax; nothing is moved back
                        ' because the tax is added on top of the amount.
                        If decTempMainServiceTaxableAmt > decMSTCeil Then
                            decTempMainServiceTaxableAmt = decMSTCeil
                        End If
                    End If

                    If decMETCeil > 0 Then
                        If decTempMainExpenseTax > decMETCeil Then
                            decTempMainExpenseTax = decMETCeil
                        End If
                    End If

                    'add main service tax and main expense tax
                    fs_MainExpenseTaxAmt(i) = FormatNumber(decTempMainExpenseTax, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))).ToString
                    ' The capped taxes, not the raw ones, go into fs_AmtNextDue below, so the
                    ' ceiling checks must stay above it.
                    fs_MainServiceTaxAmt(i) = FormatNumber(decTempMainServiceTaxableAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))).ToString

                    'AmtNextDue is the percentage complete minus any billed figures
                    fs_AmtNextDue(i) = FormatNumber(TempAmtNextDue + decTempMainExpenseTax + decTempMainServiceTaxableAmt, CInt(HttpContext.Current.Session("DecimalPlacesForAmounts"))).ToString


                    Dim dblDiscFactor As Double

                    '2011.11.22 Adding deleting leave items at 0 rate
                    If fs_ServiceAmt(i) < 0.01 Then
                        dblDiscFactor = 1
                    Else
                        dblDiscFactor = (Convert.ToDecimal(fs_ServiceAmt(i)) + Convert.ToDecimal(fs_ServiceTaxAmt(i))) / Convert.ToDecimal(fs_ServiceAmt(i))
                    End If


                    ' As above, the tax line reads the service amount written here, so the order
                    ' matters.
                    fs_ServiceAmt(i) = Convert.ToString(decTempMainServiceTaxable / dblDiscFactor)

                    fs_ServiceTaxAmt(i) = Convert.ToString(decTempMainServiceTaxable - Convert.ToDecimal(fs_ServiceAmt(i)))


                End If

                ' WUD uses the service amount just recalculated, so it has to come after the
                ' branches above.
                If fs_ActualServiceAmt(i) Is Nothing Then
                    'do nothing
                Else
                    'save the WUD
                    'Special situation - if there were expeneses, needs to take into account
                    If ViewState("skipWUDXtraTE") = True Then
                        '2011.07.19 retainer shall be removed to have fs_WUD value into calculation VB
                        'If has extraAmount then - remove the extra amount and get the WUD
                        If Decimal.Parse(fs_ActualServiceAmt(i) - fs_ExtraAmount(i), System.Globalization.NumberStyles.Currency) > 0 Then
                            ' With the flag set, the extra amount is removed from both sides
                            ' before taking the ratio.
                            fs_WUD(i) = Convert.ToDouble((Decimal.Parse(fs_ServiceAmt(i) - fs_ExtraAmount(i), System.Globalization.NumberStyles.Currency)) / Decimal.Parse(fs_ActualServiceAmt(i) - fs_ExtraAmount(i), System.Globalization.NumberStyles.Currency)).ToString
                        Else
                            ' A zero or negative actual amount gives a factor of 1, meaning no
                            ' write-up or write-down.
                            fs_WUD(i) = "1"
                        End If

                    Else
                        'For everyother scenario 
                        'WUD = LineAmt per bill / ActualServiceAmt
                        If Decimal.Parse(fs_ActualServiceAmt(i), System.Globalization.NumberStyles.Currency) > 0 Then
                            ' E.g. a new service amount of 1100 against 1000 actual gives a WUD of
                            ' 1.1.
                            fs_WUD(i) = Convert.ToDouble((Decimal.Parse(fs_ServiceAmt(i), System.Globalization.NumberStyles.Currency)) / Decimal.Parse(fs_ActualServiceAmt(i), System.Globalization.NumberStyles.Currency)).ToString
                        Else
                            fs_WUD(i) = "1"
                        End If
                    End If

                End If


            End If

        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failure part way through can leave this
            ' row's arrays partly updated.
            gp_LogExceptionHandler(ex, False, "")
        Finally

        End Try

    End Sub
    Public Function gf_GetClientRetainerPaid(ByVal pClientID As String) As Decimal
        Dim ls_SQL As String
        Dim ls_temp As String

        ' Retainer payments are transactions with invoice number 0 on the client retainer project
        ' for this client.
        ls_SQL = "SELECT  Sum(TransactionPayAmtApplied) AS RetPaid "
        ls_SQL = ls_SQL & "FROM TransactionTable "
        ls_SQL = ls_SQL & "WHERE (TransactionTable.TransactionInvNum = '0') "
        ls_SQL = ls_SQL & "AND (TransactionTable.ClientID = '" & Replace(pClientID, "'", "''") & "') "
        ls_SQL = ls_SQL & "AND (ProjectID = '{CLIENT RETAINER}');"
        ls_temp = mdlGDataAccess.gf_ExecuteQueryScalar(ls_SQL, CType(Session("CnGlobal"), OleDbConnection))

        ' An empty result is treated as zero paid.
        If ls_temp = "" Then
            ls_temp = "0"
        End If


        Return ls_temp
    End Function
    '2012.05.28 Adding fix to avoid Transfer JOurnal Entry does not change the client retainer balance issue
    '2) retainer payment is applied to a different client - client retainer available amount is updated to the real available amount but invoice shows an over applied amount (the client retainer amt that was not available during the setup date)
    'Step 1 - Create a function that calculates retainer $ paid
    '2012.06.27 - Changed retainer balance to retainer applied since the applied value is what is being recalculated

    Public Function gf_GetClientRetainerApplied(ByVal pClientID As String) As Decimal
        Dim ls_SQL As String
        Dim ls_temp As String

        ' This sums CRA over every transaction of the client, with no invoice or project filter.
        ls_SQL = "SELECT Sum(TransactionTable.CRA) "
        ls_SQL = ls_SQL + "AS RetAmtApplied From TransactionTable "
        ls_SQL = ls_SQL + "WHERE "
        ls_SQL = ls_SQL + " (((TransactionTable.ClientID)= '" & Replace(pClientID, "'", "''") & "'));"
        ls_temp = mdlGDataAccess.gf_ExecuteQueryScalar(ls_SQL, CType(Session("CnGlobal"), OleDbConnection))

        If ls_temp = "" Then
            ls_temp = "0"
        End If

        Return ls_temp
    End Function

    Private Sub fp_RecalRetainerBS(ByVal i As Integer, ByRef bsClientReatinerUSed As Dictionary(Of String, String), ByRef bsPPReatinerUSed As Dictionary(Of String, String), ByRef bsProjectReatinerUSed As Dictionary(Of String, String))
        ' Any exception ends this update and is logged; the balances and dictionaries changed so
        ' far stay as they are.
        Try
            'Calculate the new retainer left
            'The first client entry is being processed, change the Retainer to what ever left after taking out the applied
            Dim decNewRetainer As Double
            Dim decNewParentRetainer As Double

            ' Client retainer still available after this row's applied amount is taken out.
            decNewRetainer = Convert.ToDouble(fs_ClientRetAvail(i)) - fp_ToDbl(fs_ClientRetApplied(i))

            ' A root project keeps its own available retainer unreduced; a subproject takes its
            ' parent's balance less the amount applied from the parent.
            If fs_ProjID(i) = fs_RootProject(i) Then
                'Taking the Root Project's Available LOE and adjust it according to change
                decNewParentRetainer = fs_RetAvail(i)
            Else
                'Taking the parent's PROJECT's available and adjust it
                decNewParentRetainer = Convert.ToDouble(fs_ParentProjectRetAvail(i)) - fp_ToDbl(fs_PPRetApplied(i))
            End If


            ' Push the new balances into every other selected row so later rows in the same run
            ' see what this row used.
            Dim r As Integer
            'Adjusting the client available, parent project available and retainer available
            'i is the record to be cancelled
            'r is all the other record that selected on the grid.  Need to adjust the envitonment if two or more client projects are cancelled
            For r = 0 To fs_ProjID.Length - 1
                'Same client
                If fs_ClientID(r) = fs_ClientID(i) Then
                    ' Every row of the same client, including row i, gets the reduced client
                    ' balance.
                    fs_ClientRetAvail(r) = decNewRetainer.ToString
                End If

                'Same parent project - if not root project
                If fs_RootProject(r) <> fs_ProjID(r) Then
                    If fs_RootProject(r) = fs_RootProject(i) Then
                        fs_ParentProjectRetAvail(r) = decNewParentRetainer.ToString
                    End If
                End If
                If fs_PPRetApplied(i) <> "" Then 'only apply to subprojects when their PP is getting applied the deposit
                    ' 2011.07.13 it seems PPRetApplied is not match the value applied to the projID, instead, it is the sum of all sub projects getting applied. because fs_root project may
                    'contains more than 1 subprojects but the PppRetApplied was only used once
                    ' This reduces the availible $ for deposits for all selected subprojects that are getting deposits applied that have the same parent
                    'If these subprojects did not have a sufficient balance on their own w/o their parents' deposit, they'd miss the sufficient deposit amount
                    'As a result of being sufficient deposit missed, it failed to update the converted retainer for the relevent subproject which caused the processor returns a failure
                    'gs_ProjectID is the equivalent of subproject's projectId and root_project is the parent project id
                    'When testing KIR reversal invoice function, be sure to check the conditions carefully to use the right variables name and the right ways on the left and right conditions of the "=

                    If fs_RootProject(i) = fs_ProjID(r) Then

                        'this is part of the actual fix of "Balance Forward and Retainer Projects- attempt to balance forward retainer amount not available" 2012-10-01
                        If fs_RetAvail(r) = "" Then
                            ' An empty balance is treated as 0 before subtracting.
                            fs_RetAvail(r) = 0
                        End If
                        ' This runs once per processed subproject, so several subprojects of one
                        ' parent each lower the parent row's balance.
                        fs_RetAvail(r) = CDbl(fs_RetAvail(r)) - CDbl(fs_PPRetApplied(i))
                    End If
                End If
            Next

            'Client 
            If bsClientReatinerUSed.ContainsKey(fs_ClientID(i)) Then
                ' Running total per client key; the dictionaries are shared across rows by the
                ' caller.
                bsClientReatinerUSed(fs_ClientID(i)) = fp_ToDbl(bsClientReatinerUSed(fs_ClientID(i))) + fp_ToDbl(fs_ClientRetApplied(i))
            Else
                ' The first entry stores the applied value as given; later calls add to it
                ' numerically.
                bsClientReatinerUSed.Add(fs_ClientID(i), fs_ClientRetApplied(i))
            End If

            'Parent Project
            If bsPPReatinerUSed.ContainsKey(fs_RootProject(i)) Then
                bsPPReatinerUSed(fs_RootProject(i)) = fp_ToDbl(bsPPReatinerUSed(fs_RootProject(i))) + fp_ToDbl(fs_PPRetApplied(i))
            Else
                bsPPReatinerUSed.Add(fs_RootProject(i), fs_PPRetApplied(i))
            End If



            'Add the used retainer
            'Sub Project
            If bsProjectReatinerUSed.ContainsKey(fs_ProjID(i)) Then
                bsProjectReatinerUSed(fs_ProjID(i)) = CDbl(bsProjectReatinerUSed(fs_ProjID(i))) + CDbl(fs_Retainer(i))
            Else
                bsProjectReatinerUSed.Add(fs_ProjID(i), fs_Retainer(i))
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")

        End Try

    End Sub

    Private Function fp_ToDbl(ByVal s As String) As Double
        If String.IsNullOrEmpty(s) Then
            Return 0
        End If
        Return CDbl(s)
    End Function

    Protected Sub lnkProcess_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkProcess.Click
        fp_ProcessInvoices()

        'Re-get the data
        cmdBegin_Click(Session("MessageDisplayed"))

    End Sub

    Protected Sub lnkProcessDraft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkProcessDraft.Click
        '2011.11.25 Adding set the draft billing to true
        fb_DraftInvoice = True

        ' The draft flag stays true through processing and the grid reload, and is cleared
        ' afterwards.
        fp_ProcessInvoices()

        'Re-get the data
        cmdBegin_Click(Session("MessageDisplayed"))

        '2011.11.25 Adding set the draft billing as false after process the draft invoices
        fb_DraftInvoice = False

    End Sub

    Protected Sub fp_ReFillPercentCompleteArray()
        Dim i As Integer
        Dim conValue As String
        Dim rowCount As Long = 0
        ' This is the last row index, so an empty grid gives -1 and a zero-length array.
        rowCount = gridBR.Rows.Count - 1
        fs_PercentCompleteValueWithoutRounding = Nothing
        Dim dblConAmtNoCurrency As Double
        ReDim fs_PercentCompleteValueWithoutRounding(CInt(rowCount))
        fi_Rows = CShort(rowCount + 1)

        For i = 0 To CInt(rowCount)
            Try
                '2011.05.31 FIx GMMDE-15 VA
                Dim gvRow As GridViewRow = gridBR.Rows(i)
                conValue = mdlWebUI.gp_GetCellText(gvRow, "ContractAmount")
                '2011.05.31 Fix GMMDE-15 VB
                If CType(gridBR.Rows(i).FindControl("txtPercentComplete"), TextBox).Text.Contains(mdlGProc.gs_decCurrSym) Then
                    ' A currency symbol means the user typed an amount, which is converted to a
                    ' percent of the contract amount.
                    dblConAmtNoCurrency = FormatNumber(CDbl(gridBR.Rows(i).Cells(16).Text.Replace("&#160;", "")), mdlGProc.gs_BQNumberFormatInfo.NumberDecimalDigits)
                    '2) Running process billing with only retainer yields Failure @ row = 1 - 2013-01-10
                    'if the dblConAmtNoCurrency is equal to 0 then it will be fo/0 which makes the calculation return N/A value, and the cvDec and all the other validators
                    'fail having it throw an error, so by setting it to 0, we won't have anything to process.
                    If dblConAmtNoCurrency > 0 Then
                        ' E.g. 2500 entered against a 10000 contract gives 25 percent, kept to 10
                        ' decimals.
                        fs_PercentCompleteValueWithoutRounding(i) = FormatNumber(CDbl(mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(i).FindControl("txtPercentComplete"), TextBox).Text.Replace(mdlGProc.gs_decCurrSym, ""))) / dblConAmtNoCurrency * 100, 10)
                    Else
                        fs_PercentCompleteValueWithoutRounding(i) = CStr(0) 'set it to 0
                    End If

                Else

                    ' A zero or negative contract amount gives 0 percent so nothing is processed
                    ' for that row.
                    If CDbl(conValue) > 0 Then
                        fs_PercentCompleteValueWithoutRounding(i) = FormatNumber(CDbl(mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(gridBR.Rows(i).FindControl("txtPercentComplete"), TextBox).Text)), 10)
                    Else
                        fs_PercentCompleteValueWithoutRounding(i) = CStr(0) 'set it to 0
                    End If


                End If


            Catch ex As Exception
                ' A failing row is logged and left as Nothing; the other rows still fill in.
                gp_LogExceptionHandler(ex, False, "")
            End Try
        Next i

        ' Kept in ViewState so the unrounded values are still there on the next postback.
        Me.ViewState("PercentCompleteArrayWithoutRounding") = fs_PercentCompleteValueWithoutRounding

    End Sub

    Private Sub fp_ProcessInvoices()
        '2011.05.25 Must prevent processing Draft Invoice with Zero populated
        If gridBR.Rows.Count = 0 Then
            ' An empty grid must never reach processing, draft or final.
            Exit Sub
        End If

        '2011.04.27 make the processing of bills to next invoice number
        'lastest invoice number that should process
        gp_GetLastInvNum(HttpContext.Current.Session, -1)
        ' The last invoice number is loaded into the session before bills are processed from it.
        gs_LastInvNum = Session("LastInvNum")
        fp_ProcessBills()

        If fb_validProcess = False Then
            ' An invalid run stops here, before the buffer is marked dirty, journal entries are
            ' relinked or bills are generated.
            Exit Sub
        End If
        '2011.06.29 Adding fix to make the dirty buffer popup message with the right information
        '2012-10-02 Moved the registration of this script here once it passed the fb_validProcess test.
        txtBufferState.Value = "-1"

        Page.ClientScript.RegisterStartupScript(GetType(br), "MakeBRBufferDirty", "<script language=Javascript> isBufferDirty = -1; gi_DirtyBufferCustomMessageNum = 2; </script>")


        If fb_DeleteJournalEntries = True Then
            Dim ls_SQL As String
            Dim i As Integer
            'Updating Journal_Entries, set invoice field
            For i = 0 To gridBR.Rows.Count - 1
                ' Journal entries held under the row key followed by {} are moved to the new
                ' invoice number.
                ls_SQL = "UPDATE ProjectJournal SET LinkID='" & Replace(fs_InvNum(i), "'", "''") & "' WHERE LinkID='" & Replace(fs_Row(i), "'", "''") & "{}'"
                ' Only a run that actually updated entries writes to the event log.
                If mdlGDataAccess.gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_SQL) > 0 Then
                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Project Journal", "New", fs_InvNum(i))
                End If
            Next i

        End If

        ' Bills are generated only after the journal entries carry their invoice numbers.
        fp_GenerateBills()

    End Sub


End Class
