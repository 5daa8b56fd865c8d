Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Data
Imports System.Globalization


Partial Public Class br
    Inherits BasePage


#Region "Procedures"
    ''' <summary>
    ''' Adds a review slot for each recurring, forced-in (AlwaysInBR) or already selected project
    ''' that matches strFilter. A project that is not due is skipped unless it was already selected.
    ''' Each slot is one shared index into the page's parallel fs_ arrays. The method works out the
    ''' amount due, retainer use, taxes and retainage, then passes the slot to fp_AddData. After the
    ''' loop it numbers joint-invoice groups across the collected rows. Errors in the outer body are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub fp_AddRecurringProjects(ByVal strFilter As String)

        Dim drProjects As IDataReader
        ' Short holds the slot index, so indexes range from 0 to 32767.
        Dim intTempCnt As Short
        Dim intProjectCount As Integer, intRecurringCount As Integer
        Dim strBillSched As String
        Dim strSqlString As String
        ' Holds the SelectionFlag of the project being processed. A value of -1 lets a project
        ' that is not yet due be added anyway, through the jump from checkAlreadySelected back to
        ' nextRow.
        Dim intAlreadySelected As Integer
        Dim dblTempRetainerApplied As Double

        Dim drTemp As DataRow
        Dim dsTemp As New DataSet()
        Dim daTemp As OleDb.OleDbDataAdapter = Nothing
        Dim strParentID As String
        ' Set True when the frequency check finds the project not due, or its frequency unknown.
        ' checkAlreadySelected reads it with intAlreadySelected to decide whether to add the
        ' project anyway.
        Dim blnContinue As Boolean
        Try
            Dim strRetDate As String
            strRetDate = ""
            Dim strMinAmtForBill As String
            strMinAmtForBill = ""
            Dim strProjID As String
            strProjID = ""
            Dim strTemp As String
            strTemp = ""
            Dim intMonthDiff, intDayDiff, intYearDiff As Short
            intAlreadySelected = 0
            ' sumAmt is keyed by client ID, alreadyRetApplied by project or root project ID, and
            ' retRem by root project ID. All three start empty on each call and are handed to
            ' fp_RecalRetainerBS. Whatever it records is subtracted from the client, parent and
            ' project retainer offered to later projects in the same pass.
            Dim sumAmt As New Dictionary(Of String, String)
            Dim alreadyRetApplied As New Dictionary(Of String, String)
            Dim retRem As New Dictionary(Of String, String)
            Dim strIDFrom As String = txtIDFrom.Text & ""
            Dim strIDTo As String = txtIDTo.Text & ""
            Dim strIDFrom2 As String = txtIDFrom.Text & ""
            Dim strIDTo2 As String = txtIDTo.Text & ""
            Dim strIDFrom3 As String = txtIDFrom.Text & ""
            Dim strIDTo3 As String = txtIDTo.Text & ""

            ' look for projects with a contract type of recurring
            strSqlString = "SELECT Project.* "
            strSqlString &= "FROM Project "
            ' Employee control applies only when security is on, the skip flag is off and the user
            ' is not SUPERVISOR. The inner join then limits results to projects listed for this
            ' user with ControlType 1. Single quotes in the user ID are doubled so it stays one
            ' SQL string literal.
            If Session("giBR_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                strSqlString &= "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                strSqlString &= "ON Project.ProjectID = EC.ControlID "
            End If
            ' A project qualifies by a recurring contract type, a SelectionFlag of -1 or a nonzero
            ' AlwaysInBR. It must be Active unless it is already selected. The clause ends in "AND
            ' ", so strFilter has to be a complete boolean condition; it is appended as raw SQL
            ' text.
            strSqlString &= "WHERE  (ProjectConType = 'Recurring' OR ProjectConType = 'Recurring With Cap' OR ProjectConType = 'Recurring + Expense' OR ProjectConType='Recurring + Hourly' OR SelectionFlag = -1 OR AlwaysInBR <> 0) AND (ProjectStatus = 'Active' OR SelectionFlag = -1) AND "
            strSqlString &= strFilter

            ' populate the table
            daTemp = New OleDb.OleDbDataAdapter(strSqlString, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If Not dsTemp.Tables("Temp") Is Nothing Then dsTemp.Tables("Temp").Clear()
            daTemp.Fill(dsTemp, "Temp")


            ' For each project row, the loop skips the project if it already has a slot. Otherwise
            ' it sizes and defaults every parallel array at a new index and loads project fields
            ' and billed totals. It then decides from the frequency whether the project is due,
            ' works out retainer and tax amounts, and adds the slot to the review data.
            For intProjectCount = 0 To dsTemp.Tables("Temp").Rows.Count - 1
                drTemp = dsTemp.Tables("Temp").Rows(intProjectCount)
                strProjID = drTemp.Item("ProjectID") & ""
                ' Check for recurring first
                If Array.IndexOf(fs_ProjID, strProjID) >= 0 Then
                    GoTo checkAlreadySelected
                End If

                ' The new slot index equals the current row count of f_dtBillingReview. Index N in
                ' every fs_ array therefore describes the row at position N of that table, and the
                ' ReDim calls below make N the upper bound.
                intTempCnt = f_dtBillingReview.Rows.Count

                ' ReDim Preserve keeps existing entries and grows each array to length intTempCnt
                ' + 1. An array not grown here would throw IndexOutOfRange when written at the new
                ' index.
                ReDim Preserve fs_Grp(intTempCnt)
                ReDim Preserve fs_ProjID(intTempCnt)
                ReDim Preserve fs_Description(intTempCnt)
                ReDim Preserve fs_ConType(intTempCnt)
                ReDim Preserve fs_ConAmt(intTempCnt)
                ReDim Preserve fs_InvNum(intTempCnt)
                ReDim Preserve fs_DueDate(intTempCnt)
                ReDim Preserve fs_VenServiceAmt(intTempCnt)
                ReDim Preserve fs_VenServiceTaxAmt(intTempCnt)
                ReDim Preserve fs_VenExpAmt(intTempCnt)
                ReDim Preserve fs_VenExpTaxAmt(intTempCnt)
                ReDim Preserve fs_HasRules(intTempCnt)
                ReDim Preserve fs_WUD(intTempCnt)
                ReDim Preserve fs_ExpMarkup(intTempCnt)
                ReDim Preserve fs_ActualServiceAmt(intTempCnt)
                ReDim Preserve fs_Memo2(intTempCnt)
                ReDim Preserve fs_PONum(intTempCnt)
                ReDim Preserve fs_TermID(intTempCnt)
                ReDim Preserve fs_CurID(intTempCnt)
                ReDim Preserve fs_AmtBilled(intTempCnt)
                ReDim Preserve fs_AmtPaid(intTempCnt)
                ReDim Preserve fs_AmtOwed(intTempCnt)
                ReDim Preserve fs_Hrs(intTempCnt)
                ReDim Preserve fs_AmtBillable(intTempCnt)
                ReDim Preserve fs_Exp(intTempCnt)
                ReDim Preserve fs_Retainer(intTempCnt)
                ReDim Preserve fs_Discount(intTempCnt)
                ReDim Preserve fs_AmtNextDue(intTempCnt)
                ReDim Preserve fs_Bill(intTempCnt)
                ReDim Preserve fs_Joint(intTempCnt)
                ReDim Preserve fs_ClientID(intTempCnt)
                ReDim Preserve fs_ParentProject(intTempCnt)
                ReDim Preserve fs_RootProject(intTempCnt)
                ReDim Preserve fs_PPRetApplied(intTempCnt)
                ReDim Preserve fs_ParentProjectRetAvail(intTempCnt)
                ReDim Preserve fs_PhaseDescription(intTempCnt)
                ReDim Preserve fs_ProjectStatus(intTempCnt)
                ReDim Preserve fs_ProjMgr(intTempCnt)
                ReDim Preserve fs_Row(intTempCnt)
                ReDim Preserve fs_BillSched(intTempCnt)
                ReDim Preserve fs_BSDCounter(intTempCnt)
                ReDim Preserve fs_Memo(intTempCnt)
                ReDim Preserve fs_RetPaid(intTempCnt)
                ReDim Preserve fs_RetApply(intTempCnt)
                ReDim Preserve fs_RetAvail(intTempCnt)
                ReDim Preserve fs_ClientRetAvail(intTempCnt)
                ReDim Preserve fs_ExtraAmount(intTempCnt)
                ReDim Preserve fs_ExtraAmountBilledToDate(intTempCnt)

                ReDim Preserve fs_ServiceAmt(intTempCnt)
                ReDim Preserve fs_ExpAmt(intTempCnt)
                ReDim Preserve fs_ServiceTaxAmt(intTempCnt)
                ReDim Preserve fs_ExpTaxAmt(intTempCnt)
                ReDim Preserve fs_ProjJointFlag(intTempCnt)
                ReDim Preserve fs_InvDate(intTempCnt)
                ReDim Preserve fs_CliConID(intTempCnt)
                ReDim Preserve fs_MainServiceTax(intTempCnt)
                ReDim Preserve fs_MainExpenseTax(intTempCnt)
                ReDim Preserve fs_MainServiceTaxAmt(intTempCnt)
                ReDim Preserve fs_MainExpenseTaxAmt(intTempCnt)
                ReDim Preserve fs_PercentComplete(intTempCnt)
                ReDim Preserve fs_RetainageAmt(intTempCnt)
                ReDim Preserve fs_retainageTillDate(intTempCnt)
                ReDim Preserve fs_MaxRetainageAmt(intTempCnt)
                ReDim Preserve fs_fixedFee(intTempCnt)
                ReDim Preserve fs_fixedFeeToDate(intTempCnt)
                ReDim Preserve fs_ProjectFixedFee(intTempCnt)
                ReDim Preserve fs_ExcludeServiceLineTaxes(intTempCnt)
                ReDim Preserve fs_ExcludeExpenseLineTaxes(intTempCnt)
                ReDim Preserve fs_ExpensesPartOfContract(intTempCnt)
                ReDim Preserve fs_SkipCustomInvoiceUpdate(intTempCnt)
                ReDim Preserve fs_RetainagePayAmtToDate(intTempCnt)
                ReDim Preserve gs_LinkTEAttachments(intTempCnt)
                ReDim Preserve gs_LinkELAttachments(intTempCnt)
                ReDim Preserve fs_ExtraTaxAmount(intTempCnt)
                ReDim Preserve fs_ExtraExpAmount(intTempCnt)
                ReDim Preserve fs_ExtraExpTaxAmount(intTempCnt)
                ReDim Preserve fs_ExtraTaxAmtBilledToDate(intTempCnt)
                ReDim Preserve fs_ExtraExpAmountBilledToDate(intTempCnt)
                ReDim Preserve fs_ExtraExpTaxAmtBilledToDate(intTempCnt)
                ReDim Preserve fs_ClassID(intTempCnt)
                ReDim Preserve fs_ARAccountID(intTempCnt)
                ReDim Preserve fs_IncomeAccountID(intTempCnt)

                ' Amounts that later go through CDec or CDbl start at "0", so conversion never
                ' meets an empty string; text fields start empty. The per-index Session keys set
                ' here mirror the retainer values so they can be read back by slot index.
                fs_Grp(intTempCnt) = ""
                fs_ProjID(intTempCnt) = ""
                fs_Description(intTempCnt) = ""
                fs_ConType(intTempCnt) = ""
                fs_ConAmt(intTempCnt) = ""
                If IsDBNull(drTemp.Item("DueDate")) Then
                    fs_DueDate(intTempCnt) = ""
                Else
                    fs_DueDate(intTempCnt) = Format((drTemp.Item("DueDate")), "Short Date")
                End If
                fs_VenServiceAmt(intTempCnt) = "0"
                fs_VenServiceTaxAmt(intTempCnt) = "0"
                fs_VenExpAmt(intTempCnt) = "0"
                fs_VenExpTaxAmt(intTempCnt) = "0"
                fs_HasRules(intTempCnt) = "-1"
                fs_WUD(intTempCnt) = "1"
                fs_ExpMarkup(intTempCnt) = "1"
                fs_ActualServiceAmt(intTempCnt) = "0"
                fs_Memo2(intTempCnt) = ""
                fs_PONum(intTempCnt) = ""
                fs_TermID(intTempCnt) = ""
                fs_CurID(intTempCnt) = ""
                fs_AmtBilled(intTempCnt) = "0"
                fs_AmtPaid(intTempCnt) = "0"
                fs_AmtOwed(intTempCnt) = "0"
                fs_Hrs(intTempCnt) = ""
                fs_AmtBillable(intTempCnt) = ""
                fs_Exp(intTempCnt) = ""
                fs_Discount(intTempCnt) = "0"
                fs_Retainer(intTempCnt) = "0"
                fs_AmtNextDue(intTempCnt) = ""
                fs_Bill(intTempCnt) = "0"
                fs_Joint(intTempCnt) = ""
                fs_ClientID(intTempCnt) = ""
                fs_ProjMgr(intTempCnt) = ""
                fs_Row(intTempCnt) = ""
                fs_BillSched(intTempCnt) = "0"
                fs_BSDCounter(intTempCnt) = Nothing
                fs_Memo(intTempCnt) = ""
                fs_RetPaid(intTempCnt) = "0"
                fs_RetApply(intTempCnt) = "0"
                fs_RetAvail(intTempCnt) = "0"
                Session("fs_RetAvail" & intTempCnt) = "0"
                fs_ClientRetAvail(intTempCnt) = "0"
                Session("fs_Retainer" & intTempCnt) = "0"
                Session("fs_PPRetApplied" & intTempCnt) = "0"
                Session("fs_ClientRetApplied" & intTempCnt) = "0"
                Session("fs_ClientRetAvail" & intTempCnt) = "0"
                fs_ParentProjectRetAvail(intTempCnt) = "0"
                fs_PPRetApplied(intTempCnt) = "0"
                fs_RootProject(intTempCnt) = ""

                fs_ExtraAmount(intTempCnt) = "0"
                fs_ExtraAmountBilledToDate(intTempCnt) = "0"

                '#152
                fs_ParentProject(intTempCnt) = ""
                fs_PhaseDescription(intTempCnt) = ""
                fs_ProjectStatus(intTempCnt) = ""

                fs_ServiceAmt(intTempCnt) = "0"
                fs_ExpAmt(intTempCnt) = "0"
                fs_ServiceTaxAmt(intTempCnt) = "0"
                fs_ExpTaxAmt(intTempCnt) = "0"
                fs_ProjJointFlag(intTempCnt) = False
                ' The invoice date defaults to today's short date on the server.
                fs_InvDate(intTempCnt) = FormatDateTime(Now, DateFormat.ShortDate)
                fs_CliConID(intTempCnt) = ""

                fs_RetainageAmt(intTempCnt) = "0"
                fs_retainageTillDate(intTempCnt) = "0"
                fs_MaxRetainageAmt(intTempCnt) = "0"
                fs_fixedFee(intTempCnt) = "0"
                fs_fixedFeeToDate(intTempCnt) = "0"
                fs_ProjectFixedFee(intTempCnt) = "0"
                fs_ExcludeServiceLineTaxes(intTempCnt) = "0"
                fs_ExcludeExpenseLineTaxes(intTempCnt) = "0"
                fs_ExpensesPartOfContract(intTempCnt) = "0"
                fs_SkipCustomInvoiceUpdate(intTempCnt) = "0"
                fs_RetainagePayAmtToDate(intTempCnt) = "0"
                fs_ExtraTaxAmount(intTempCnt) = "0"
                fs_ExtraExpAmount(intTempCnt) = "0"
                fs_ExtraExpTaxAmount(intTempCnt) = "0"
                fs_ExtraTaxAmtBilledToDate(intTempCnt) = "0"
                fs_ExtraExpAmountBilledToDate(intTempCnt) = "0"
                fs_ExtraExpTaxAmtBilledToDate(intTempCnt) = "0"
                gs_LinkTEAttachments(intTempCnt) = ""
                gs_LinkELAttachments(intTempCnt) = ""
                fs_ClassID(intTempCnt) = ""
                fs_ARAccountID(intTempCnt) = ""
                fs_IncomeAccountID(intTempCnt) = ""

                ' An empty billing frequency is treated as Monthly for the due check below.
                strBillSched = drTemp.Item("ProjectBillSchedFreq") & ""
                If strBillSched = "" Then strBillSched = "Monthly"

                '#138
                If Not IsDBNull(drTemp.Item("SelectionFlag")) Then
                    ' SelectionFlag is converted through a string to Integer; a null flag counts
                    ' as not selected (0).
                    intAlreadySelected = drTemp.Item("SelectionFlag") & ""
                Else
                    intAlreadySelected = 0
                End If
                fs_ProjID(intTempCnt) = strProjID
                ' Joint_Invoice decides whether this slot takes part in the group numbering done
                ' after the loop.
                fs_ProjJointFlag(intTempCnt) = drTemp.Item("Joint_Invoice")
                fs_Description(intTempCnt) = drTemp.Item("ProjectName") & ""
                fs_ConType(intTempCnt) = drTemp.Item("ProjectConType") & ""
                fs_PONum(intTempCnt) = drTemp.Item("ProjectPONum") & ""

                If Not IsDBNull(drTemp.Item("TermID")) Then
                    fs_TermID(intTempCnt) = Convert.ToString(drTemp.Item("TermID"))
                End If
                If Not IsDBNull(drTemp.Item("CurrencyID")) Then
                    fs_CurID(intTempCnt) = Convert.ToString(drTemp.Item("CurrencyID"))
                End If
                fs_PercentComplete(intTempCnt) = drTemp.Item("PercentComplete") & ""
                If fs_PercentComplete(intTempCnt) = "" Then
                    fs_PercentComplete(intTempCnt) = "0"
                End If
                If Not IsDBNull(drTemp.Item("ProjectConAmt")) Then
                    ' The contract amount stays "" when ProjectConAmt is null, and the cap check
                    ' at nextRow then does not apply.
                    fs_ConAmt(intTempCnt) = CDbl(drTemp.Item("ProjectConAmt") & "")
                End If

                fs_MainServiceTax(intTempCnt) = drTemp.Item("MainServiceTax") & ""
                If fs_MainServiceTax(intTempCnt) = "" Then fs_MainServiceTax(intTempCnt) = "0"
                fs_MainExpenseTax(intTempCnt) = drTemp.Item("MainExpenseTax") & ""
                If fs_MainExpenseTax(intTempCnt) = "" Then fs_MainExpenseTax(intTempCnt) = "0"

                fs_Hrs(intTempCnt) = "0"
                fs_AmtBillable(intTempCnt) = "0"
                fs_Exp(intTempCnt) = "0"

                ' This is the recurring amount for one billing period. Below it may be multiplied
                ' by the periods elapsed, replaced by a schedule's net bill, capped, and increased
                ' by tax.
                If Not IsDBNull(drTemp.Item("ProjectBillSchedRecurrAmt")) Then
                    fs_AmtNextDue(intTempCnt) = CDbl((drTemp.Item("ProjectBillSchedRecurrAmt") & ""))
                    If fs_AmtNextDue(intTempCnt) = "" Then
                        fs_AmtNextDue(intTempCnt) = "0"
                    End If
                Else
                    fs_AmtNextDue(intTempCnt) = "0"
                End If

                fs_ClientID(intTempCnt) = drTemp.Item("ClientID") & ""

                fs_ParentProject(intTempCnt) = drTemp.Item("ParentProjectID") & ""

                '' after the project id determines if this project is the child of a parent project, use this 
                '' function to get the very top parent

                fs_RootProject(intTempCnt) = gf_GetGrandParentOfProject(drTemp.Item("ProjectID") & "") & ""

                '#152
                fs_PhaseDescription(intTempCnt) = drTemp.Item("PhaseDescription") & ""
                fs_ProjectStatus(intTempCnt) = drTemp.Item("ProjectStatus") & ""

                fs_CliConID(intTempCnt) = drTemp.Item("CliConID") & ""  'Obtains the Billing Contact CliConID

                fs_ProjMgr(intTempCnt) = drTemp.Item("EmployeeID") & ""
                fs_Row(intTempCnt) = intTempCnt


                fs_ProjectFixedFee(intTempCnt) = drTemp.Item("FixedFee")

                fs_ClassID(intTempCnt) = If(drTemp("ClassID") Is DBNull.Value, "", drTemp("ClassID").ToString())
                ' When the project has no AR or income account, the page-level defaults
                ' ccARAccount and ccDefaultIncomeAccount are used instead.
                fs_ARAccountID(intTempCnt) = If(drTemp("ARAccountID") Is DBNull.Value, ccARAccount, drTemp("ARAccountID").ToString())

                fs_IncomeAccountID(intTempCnt) = If(drTemp("IncomeAccountID") Is DBNull.Value, ccDefaultIncomeAccount, drTemp("IncomeAccountID").ToString())

                ' Sums invoiced transactions for this project: TransactionInvNum other than '0',
                ' late-fee invoices excluded. GROUP BY with HAVING on the project ID yields at
                ' most one row. Null sums leave the "0" defaults in place.
                strSqlString = "SELECT TransactionTable.ProjectID, Sum(TransactionTable.TransactionInvBillAmt)"
                ' changed parent retainer applied, invoice retainer applied to the totals from the TIm.
                strSqlString &= " AS SumOfTransactionInvBillAmt, Sum(TransactionPayAmtApplied) AS AmtPaid, "
                strSqlString &= " SUM(TransactionTable.ServiceAmt) AS ServiceAmtBilledtoDate, "
                strSqlString &= " SUM(TransactionTable.ServiceTaxAmt) AS ServiceTaxAmtBilledtoDate, "
                strSqlString &= "SUM(TransactionTable.FixedFee) AS FixedFeeAmtBilledtoDate, "
                strSqlString &= " SUM(TransactionTable.MainServiceTaxAmt) AS MSTBilledToDate, "
                strSqlString &= " SUM(TransactionTable.MainExpenseTaxAmt) AS METBilledToDate, "
                strSqlString &= " SUM(TransactionTable.ExpTaxAmt) AS ExpTaxAmtBilledToDate, "
                strSqlString &= " Sum(TransactionTable.PPRA) AS SumOfParentRetainerAmtApplied,"
                strSqlString &= " Sum(TransactionTable.PRA) AS SumOfInvRetainerAmtApplied,"
                strSqlString &= " Sum(TransactionTable.ExtraAmount) AS ExtraAmountBilledToDate,"
                strSqlString &= " Sum(TransactionTable.RetainageAmount) AS SumRetainageAmountToDate,"
                strSqlString &= " Sum(TransactionTable.ExtraTaxAmount) AS ExtraTaxAmtBilledToDate,"
                strSqlString &= " Sum(TransactionTable.ExtraExpAmount) AS ExtraExpAmountBilledToDate,"
                strSqlString &= " Sum(TransactionTable.ExtraExpTaxAmount) AS ExtraExpTaxAmtBilledToDate,"
                strSqlString &= " Sum (TransactionTable.ExpAmt) As ExpAmtBilledToDate "
                strSqlString &= " From TransactionTable "
                strSqlString &= " WHERE TransactionTable.TransactionInvNum <> '0' "
                strSqlString &= " AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0)"
                strSqlString &= " GROUP BY TransactionTable.ProjectID"
                strSqlString &= " HAVING (((TransactionTable.ProjectID)= '" & Replace(strProjID, "'", "''") & "'));"

                Try

                    drProjects = gf_ExecuteReader(strSqlString, Session("cnGlobal"))
                    While drProjects.Read()

                        If Not IsDBNull(drProjects("SumOfTransactionInvBillAmt")) Then
                            fs_AmtBilled(intTempCnt) = CStr(drProjects("sumoftransactionInvBillAmt")) & ""
                        End If
                        'ServiceAmt, ServiceTaxAmt
                        If Not IsDBNull(drProjects("ServiceAmtBilledtoDate")) Then
                            fs_ServiceAmtBilledtoDate(intTempCnt) = CStr(drProjects("ServiceAmtBilledtoDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("ServiceTaxAmtBilledtoDate")) Then
                            fs_ServiceTaxAmtBilledtoDate(intTempCnt) = CStr(drProjects("ServiceTaxAmtBilledtoDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("FixedFeeAmtBilledtoDate")) Then
                            fs_fixedFeeToDate(intTempCnt) = CStr(drProjects("FixedFeeAmtBilledtoDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("ExpTaxAmtBilledToDate")) Then
                            fs_ExpTaxAmtBilledToDate(intTempCnt) = CStr(drProjects("ExpTaxAmtBilledToDate")) & ""
                        End If

                        If fs_ExpTaxAmtBilledToDate(intTempCnt) = "" Then
                            fs_ExpTaxAmtBilledToDate(intTempCnt) = "0"
                        End If

                        If Not IsDBNull(drProjects("ExtraAmountBilledToDate")) Then
                            fs_ExtraAmountBilledToDate(intTempCnt) = CStr(drProjects("ExtraAmountBilledToDate")) & ""
                        End If

                        'tax & expense
                        If Not IsDBNull(drProjects("ExtraTaxAmtBilledToDate")) Then
                            fs_ExtraTaxAmtBilledToDate(intTempCnt) = CStr(drProjects("ExtraTaxAmtBilledToDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("ExtraExpAmountBilledToDate")) Then
                            fs_ExtraExpAmountBilledToDate(intTempCnt) = CStr(drProjects("ExtraExpAmountBilledToDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("ExtraExpTaxAmtBilledToDate")) Then
                            fs_ExtraExpTaxAmtBilledToDate(intTempCnt) = CStr(drProjects("ExtraExpTaxAmtBilledToDate")) & ""
                        End If

                        If Not IsDBNull(drProjects("MSTBilledToDate")) Then
                            fs_MSTBilledToDate(intTempCnt) = CStr(drProjects("MSTBilledToDate")) & ""
                        End If
                        If Not IsDBNull(drProjects("METBilledToDate")) Then
                            fs_METBilledToDate(intTempCnt) = CStr(drProjects("METBilledToDate")) & ""
                        End If

                        If Not IsDBNull(drProjects("AmtPaid")) Then
                            fs_AmtPaid(intTempCnt) = drProjects("AmtPaid") & ""

                        End If
                        'changed invoice retainer applied to be the total amount of inv ret applied until the latest billing registration
                        If Not IsDBNull(drProjects("sumofInvRetainerAmtApplied")) Then
                            fs_RetApply(intTempCnt) = drProjects("sumofInvRetainerAmtApplied") & ""

                        End If

                        ''Parent Retainer Applied
                        If Not IsDBNull(drProjects("SumOfParentRetainerAmtApplied")) Then
                            fs_PPRetApplied(intTempCnt) = drProjects("SumOfParentRetainerAmtApplied") & ""
                        End If


                        If Not IsDBNull(drProjects("SumRetainageAmountToDate")) Then
                            fs_retainageTillDate(intTempCnt) = drProjects("SumRetainageAmountToDate") & ""
                        Else
                            fs_retainageTillDate(intTempCnt) = "0"

                        End If

                        'Exp
                        If Not IsDBNull(drProjects("ExpAmtBilledToDate")) Then
                            fs_ExpAmtBilledtoDate(intTempCnt) = CStr(drProjects("ExpAmtBilledToDate")) & ""
                        End If


                        If fs_ExpAmtBilledtoDate(intTempCnt) = "" Then
                            fs_ExpAmtBilledtoDate(intTempCnt) = "0"
                        End If


                        ' Amount owed is billed minus paid, computed in Decimal from the stored
                        ' strings. For example, 5,000 billed and 3,200 paid gives 1,800.
                        fs_AmtOwed(intTempCnt) = CDec(fs_AmtBilled(intTempCnt)) - CDec(fs_AmtPaid(intTempCnt))
                    End While

                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                Finally
                    ' The reader is closed in Finally so a failed read does not leave it open on
                    ' the session connection. Errors are logged, and the slot keeps its defaults.
                    gp_CloseReader(drProjects)
                End Try


                ' Rows with TransactionInvNum '0' are not invoices; the payments applied to them
                ' sum to the retainer paid in for this project. With no such rows the While loop
                ' does not run and RetPaid stays "0".
                strSqlString = "SELECT  Sum(TransactionPayAmtApplied) AS RetPaid From TransactionTable "
                strSqlString &= " WHERE TransactionTable.TransactionInvNum = '0' GROUP BY TransactionTable.ProjectID"
                strSqlString &= " HAVING (((TransactionTable.ProjectID)= '" & Replace(strProjID, "'", "''") & "'));"

                Try

                    drProjects = gf_ExecuteReader(strSqlString, Session("cnGlobal"))
                    fs_RetPaid(intTempCnt) = "0"
                    While drProjects.Read()
                        fs_RetPaid(intTempCnt) = drProjects("RetPaid") & ""
                    End While

                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                Finally
                    gp_CloseReader(drProjects)
                End Try

                ' Keeps the CDec and CDbl conversions below from meeting an empty string when a
                ' query returned one.
                If fs_PPRetApplied(intTempCnt) = "" Then fs_PPRetApplied(intTempCnt) = "0"
                ' Project retainer available is then RetPaid minus invoice retainer applied minus
                ' parent retainer applied (from gf_GetPPRetainerApplied). For example, 1,000 paid,
                ' 300 applied on invoices and 200 applied through the parent leaves 500.
                If fs_RetPaid(intTempCnt) = "" Then fs_RetPaid(intTempCnt) = "0"

                ' Available Retainer: This should equal to the retainer total for the project plus any
                ' retainer payments from customer deposits for this project less the retainer applied

                fs_RetAvail(intTempCnt) = (CDbl(CStr(CDec(fs_RetPaid(intTempCnt)) - CDec(fs_RetApply(intTempCnt)))) - Convert.ToDouble(gf_GetPPRetainerApplied(fs_ProjID(intTempCnt))))

                ' Client Retainer Available: This should equal to the total client deposits less client retainer applied
                fs_ClientRetAvail(intTempCnt) = (gf_GetClientRetainerPaid(fs_ClientID(intTempCnt)) - gf_GetClientRetainerApplied(fs_ClientID(intTempCnt))).ToString()

                ' Parent Project Retainer Available: This should equal to the total parent project deposits less parent project retainer applied
                strParentID = gf_GetGrandParentOfProject(fs_ProjID(intTempCnt))
                ' When the root project is the project itself, no parent retainer is offered and
                ' the value is "0".
                If strParentID <> fs_ProjID(intTempCnt) Then

                    ' Parent retainer available is the root project's retainer paid minus
                    ' parent-level and project-level retainer applied on it. For example, 2,000 -
                    ' 500 - 300 = 1,200.
                    fs_ParentProjectRetAvail(intTempCnt) = gf_GetProjectRetainerPaid(strParentID) - gf_GetPPRetainerApplied(strParentID) - gf_GetProjectRetainerApplied(strParentID)
                Else
                    fs_ParentProjectRetAvail(intTempCnt) = "0"
                End If


                ' The summed parent retainer read from the totals query is not carried forward.
                ' This billing's parent-retainer use starts at 0 and is set only by the
                ' billing-schedule allocation below.
                fs_PPRetApplied(intTempCnt) = 0

                'days table
                'fixed problem #200
                strSqlString = "SELECT Max(TransactionTable.InvoiceDate) AS TDate, TransactionTable.ProjectID"
                strSqlString &= " From TransactionTable Where ((((TransactionTable.TransactionInvBillAmt) > 0))"
                strSqlString &= " OR (TransactionTable.InvRetainerAmtApplied > 0))"
                strSqlString = strSqlString + " AND (TransactionTable.IsLateFeeInvoice IS NULL OR TransactionTable.IsLateFeeInvoice = 0) "
                strSqlString = strSqlString + " GROUP BY TransactionTable.ProjectID HAVING (((TransactionTable.ProjectID)='" & Replace(strProjID, "'", "''") & "'));"
                ' Clearing "Recurring" before each Fill keeps the previous project's row from
                ' being appended to this project's result.
                If Not dsTemp.Tables("Recurring") Is Nothing Then dsTemp.Tables("Recurring").Clear()
                ' Fill re-runs the existing adapter with the new command text on the same
                ' connection.
                With daTemp
                    .SelectCommand.CommandText = strSqlString


                    .Fill(dsTemp, "Recurring")
                End With

                ' Projects with AlwaysInBR set bypass the frequency check. When a project has
                ' never been invoiced, the query returns no row and the loop does not run. The
                ' project then goes on with a single period's amount.
                If dsTemp.Tables("Temp").Rows(intProjectCount)("AlwaysInBR") = "0" Then
                    For intRecurringCount = 0 To dsTemp.Tables("Recurring").Rows.Count - 1
                        drTemp = dsTemp.Tables("Recurring").Rows(intRecurringCount)

                        If Not IsDBNull(drTemp.Item("TDate")) Then

                            ' DateDiff counts calendar boundaries crossed. An invoice on the 31st
                            ' checked on the 1st of the next month gives intMonthDiff 1 but
                            ' intDayDiff 1.
                            intDayDiff = DateDiff(DateInterval.Day, CDate(drTemp.Item("TDate")), Now)
                            intMonthDiff = DateDiff(DateInterval.Month, CDate(drTemp.Item("TDate")), Now)
                            intYearDiff = DateDiff(DateInterval.Year, CDate(drTemp.Item("TDate")), Now)
                        End If

                        ' If less than one period has passed, the project is not due and jumps to
                        ' checkAlreadySelected. Day-based frequencies multiply the one-period
                        ' amount by whole periods elapsed once more than two periods have passed.
                        ' Month-based frequencies multiply once at least two periods have passed.
                        ' Between those points the amount stays at one period.
                        Select Case strBillSched
                            Case "Weekly"
                                ' Weekly example: 20 days is over 14, so Int(20 / 7) = 2 and the
                                ' amount doubles. At 10 days it stays one period, and at 5 days
                                ' the project is not due.
                                If intDayDiff < 7 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intDayDiff > 7 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intDayDiff / 7)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            Case "Biweekly"
                                If intDayDiff < 14 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intDayDiff > 14 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intDayDiff / 14)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If

                            Case "Semimonthly"
                                ' Semimonthly is due after 15 days, but it is multiplied only once
                                ' a month boundary has passed, by two per month. An intMonthDiff
                                ' of 2 gives 4 periods.
                                If intDayDiff < 15 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 1 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff * 2)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            ' Monthly example: an intMonthDiff of 3 multiplies the amount by 3. An
                            ' intMonthDiff of 1 leaves one period, and 0 is not due.
                            Case "Monthly"
                                If intMonthDiff < 1 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 1 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            Case "Bimonthly"
                                If intMonthDiff < 2 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 2 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff / 2)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            ' Quarterly example: 7 months gives Int(7 / 3) = 2 periods.
                            Case "Quarterly"
                                If intMonthDiff < 3 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 3 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff / 3)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            Case "Semi-Annually"
                                If intMonthDiff < 6 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 6 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff / 6)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            Case "Annually"
                                If intMonthDiff < 12 Then
                                    blnContinue = True
                                    GoTo checkAlreadySelected
                                Else
                                    If intMonthDiff >= 12 * 2 Then
                                        fs_AmtNextDue(intTempCnt) = (Int(intMonthDiff / 12)) * CDec(fs_AmtNextDue(intTempCnt))
                                    End If
                                End If
                            ' A frequency outside the listed values is not billed by schedule; the
                            ' project is added only if it was already selected.
                            Case Else ' Frequency Not Identified, don't add the project
                                blnContinue = True
                                GoTo checkAlreadySelected
                        End Select
                    Next
                End If

                ' Removes retainer already claimed by earlier slots in this pass. Client amounts
                ' come off client availability, root-project amounts off parent availability, and
                ' this project's own amount off its retainer availability.
                If sumAmt.Count > 0 Then
                    If sumAmt.ContainsKey(fs_ClientID(intTempCnt)) Then
                        fs_ClientRetAvail(intTempCnt) = CDbl(fs_ClientRetAvail(intTempCnt)) - CDbl(sumAmt.Item(fs_ClientID(intTempCnt)))
                    End If
                End If
                If alreadyRetApplied.Count > 0 Then
                    If alreadyRetApplied.ContainsKey(fs_RootProject(intTempCnt)) Then
                        fs_ParentProjectRetAvail(intTempCnt) = CDbl(fs_ParentProjectRetAvail(intTempCnt)) - CDbl(alreadyRetApplied.Item(fs_RootProject(intTempCnt)))
                    End If
                End If
                If retRem.Count > 0 Then
                    If retRem.ContainsKey(fs_RootProject(intTempCnt)) Then
                        fs_ParentProjectRetAvail(intTempCnt) = CDbl(fs_ParentProjectRetAvail(intTempCnt)) - CDbl(retRem.Item(fs_RootProject(intTempCnt)))
                    End If
                End If
                If alreadyRetApplied.Count > 0 Then
                    If alreadyRetApplied.ContainsKey(fs_ProjID(intTempCnt)) Then
                        fs_RetAvail(intTempCnt) = CDbl(fs_RetAvail(intTempCnt)) - CDbl(alreadyRetApplied.Item(fs_ProjID(intTempCnt)))
                    End If
                End If

                'Check the billing schedule details before send recurring
                Try
                    ' Billing-schedule lines are read only for projects whose contract type is not
                    ' a recurring type. These are the projects included through SelectionFlag or
                    ' AlwaysInBR.
                    If fs_ConType(intTempCnt) <> "Recurring" And _
                        fs_ConType(intTempCnt) <> "Recurring With Cap" And _
                        fs_ConType(intTempCnt) <> "Recurring + Expense" And _
                        fs_ConType(intTempCnt) <> "Recurring + Hourly" Then

                        ' Only unbilled schedule lines (TransactionID null) are read. ORDER BY
                        ' BSDBillNum makes row 0 the next line to bill.
                        strSqlString = "SELECT BSDCounter, BSDAmount, BSDInclExp, BSDRetainerAppliedAmt,BSShowNotesonInv, BSDNotes, calc_BSDNetBill "
                        strSqlString &= "FROM BillingScheduleDetail "
                        strSqlString &= "WHERE (ProjectID = '" & Replace(fs_ProjID(intTempCnt), "'", "''") & "') "
                        strSqlString &= "AND (TransactionID IS NULL) "
                        strSqlString &= "ORDER BY BSDBillNum;"
                        Dim dtBSD As New DataTable
                        dtBSD = gf_GetDataTable(Session("cnGlobal"), strSqlString, 1, 10, Session("MaximumRecords"), True)

                        If dtBSD IsNot Nothing AndAlso dtBSD.Rows.Count > 0 Then
                            fs_HasRules(intTempCnt) = "-1"
                            fs_BillSched(intTempCnt) = True

                            ' Empty retainer and net-bill values on the schedule line are treated
                            ' as 0 before conversion.
                            Dim decBSDRetainerAppliedAmt As Decimal = Convert.ToDecimal(IIf(dtBSD.Rows(0).Item("BSDRetainerAppliedAmt") & "" = "", "0", dtBSD.Rows(0).Item("BSDRetainerAppliedAmt") & ""))
                            Dim decNetBill As Decimal = Convert.ToDecimal(IIf(dtBSD.Rows(0).Item("calc_BSDNetBill") & "" = "", "0", dtBSD.Rows(0).Item("calc_BSDNetBill") & ""))
                            ' When the schedule asks for more retainer than project, parent and
                            ' client retainer hold together, all three are used in full and the
                            ' shortfall is added to the amount due. Example: requested 500 with
                            ' 100 + 150 + 50 = 300 available gives Retainer 100, parent 150,
                            ' client 50, and next due of net bill + 200.
                            If decBSDRetainerAppliedAmt > Convert.ToDecimal(fs_RetAvail(intTempCnt)) + Convert.ToDecimal(fs_ClientRetAvail(intTempCnt)) + Convert.ToDecimal(fs_ParentProjectRetAvail(intTempCnt)) Then
                                fs_Retainer(intTempCnt) = fs_RetAvail(intTempCnt).ToString()
                                fs_RetAvail(intTempCnt) = 0
                                fs_ClientRetApplied(intTempCnt) = fs_ClientRetAvail(intTempCnt)
                                fs_PPRetApplied(intTempCnt) = fs_ParentProjectRetAvail(intTempCnt)
                                fs_AmtNextDue(intTempCnt) = (decNetBill + (decBSDRetainerAppliedAmt - (Convert.ToDecimal(fs_Retainer(intTempCnt)) + Convert.ToDecimal(fs_ClientRetApplied(intTempCnt)) + Convert.ToDecimal(fs_PPRetApplied(intTempCnt))))).ToString()
                            Else
                                ' Otherwise the request is drawn first from project retainer, then
                                ' parent retainer, then client retainer. Example: a request of 300
                                ' with project 100, parent 150 and client 200 gives Retainer 100,
                                ' parent 150, client 50. Next due equals the schedule's net bill.
                                fs_Retainer(intTempCnt) = decBSDRetainerAppliedAmt.ToString()
                                dblTempRetainerApplied = fs_Retainer(intTempCnt)
                                If dblTempRetainerApplied <= CDbl(fs_RetAvail(intTempCnt)) Then
                                    fs_Retainer(intTempCnt) = dblTempRetainerApplied
                                    fs_ClientRetApplied(intTempCnt) = 0
                                    fs_PPRetApplied(intTempCnt) = 0
                                    fs_RetAvail(intTempCnt) = CDbl(fs_RetAvail(intTempCnt)) - dblTempRetainerApplied
                                    dblTempRetainerApplied = 0
                                Else
                                    fs_Retainer(intTempCnt) = CDbl(fs_RetAvail(intTempCnt))
                                    dblTempRetainerApplied -= CDbl(fs_RetAvail(intTempCnt))
                                    fs_RetAvail(intTempCnt) = 0
                                End If

                                ' The parent covers whatever project retainer left over. When
                                ' nothing is left, parent and client use are both set to 0.
                                If dblTempRetainerApplied <= CDbl(fs_ParentProjectRetAvail(intTempCnt)) Then
                                    fs_PPRetApplied(intTempCnt) = dblTempRetainerApplied
                                    fs_ClientRetApplied(intTempCnt) = 0
                                    dblTempRetainerApplied = 0
                                Else
                                    fs_PPRetApplied(intTempCnt) = CDbl(fs_ParentProjectRetAvail(intTempCnt))
                                    dblTempRetainerApplied -= CDbl(fs_ParentProjectRetAvail(intTempCnt))
                                End If

                                ' Client retainer takes the remainder. The total-availability
                                ' check above means the remainder fits within client availability
                                ' here.
                                If dblTempRetainerApplied <= CDbl(fs_ClientRetAvail(intTempCnt)) Then
                                    fs_ClientRetApplied(intTempCnt) = dblTempRetainerApplied
                                Else
                                    fs_ClientRetApplied(intTempCnt) = CDbl(fs_ClientRetAvail(intTempCnt))
                                    dblTempRetainerApplied -= CDbl(fs_ClientRetAvail(intTempCnt))
                                End If
                                fs_AmtNextDue(intTempCnt) = decNetBill.ToString()
                            End If

                            ' fp_RecalRetainerBS receives the slot and the three running
                            ' dictionaries. It is the only call shown that can add to them, and
                            ' the subtractions earlier in the loop rely on what it records.
                            fp_RecalRetainerBS(intTempCnt, sumAmt, alreadyRetApplied, retRem)

                            ' The schedule line's counter is kept with the slot. Notes go on the
                            ' memo only when BSShowNotesonInv is -1.
                            fs_BSDCounter(intTempCnt) = dtBSD.Rows(0).Item("BSDCounter")
                            If Not IsDBNull(dtBSD.Rows(0).Item("BSShowNotesonInv")) AndAlso dtBSD.Rows(0).Item("BSShowNotesonInv") = -1 Then
                                fs_Memo(intTempCnt) = dtBSD.Rows(0).Item("BSDNotes") & ""
                            End If
                        End If
                    End If
                Catch ex As Exception

                    ' An error in the schedule step is swallowed, and the project continues to
                    ' nextRow with the values set so far.
                    Exit Try
                End Try
' nextRow is also the target of the jump from checkAlreadySelected. A selected project that was
' not due resumes here, skipping the frequency, retainer-deduction and schedule steps.
nextRow:
                blnContinue = False
                ' Billed plus next due may not exceed the contract amount. Example: contract
                ' 10,000, billed 9,500 and next 1,000 gives next due 500. If billed is already
                ' 10,000, next due is 0 and the project is not added, because blnContinue was just
                ' reset.
                If fs_ConType(intTempCnt) = "Recurring With Cap" AndAlso fs_ConAmt(intTempCnt) <> "" Then
                    If CDec(fs_AmtNextDue(intTempCnt)) + CDec(fs_AmtBilled(intTempCnt)) > CDec(fs_ConAmt(intTempCnt)) Then
                        If CDec(fs_AmtBilled(intTempCnt)) >= CDec(fs_ConAmt(intTempCnt)) Then
                            fs_AmtNextDue(intTempCnt) = 0
                            GoTo checkAlreadySelected
                        Else
                            fs_AmtNextDue(intTempCnt) = CDec(fs_ConAmt(intTempCnt)) - CDec(fs_AmtBilled(intTempCnt))
                        End If
                    End If
                End If

                '' for Recurring+Hourly, fix FP Jira problem - 608
                '' when updating an invoice with recurring + hourly the service amt  should be equal 
                '' to the Next Project Billing Recurring Amt field on the project
                If fs_ConType(intTempCnt) = "Recurring + Hourly" Then
                    ' For Recurring + Hourly the period amount is also recorded as the fixed fee.
                    fs_fixedFee(intTempCnt) = fs_AmtNextDue(intTempCnt)
                End If

                ' Session copies under keys suffixed with the slot index let this row's retainer
                ' figures be read back later.
                Session("fs_Retainer" & intTempCnt) = fs_Retainer(intTempCnt)
                Session("fs_RetAvail" & intTempCnt) = fs_RetAvail(intTempCnt)
                Session("fs_ClientRetAvail" & intTempCnt) = fs_ClientRetAvail(intTempCnt)

                ' Service tax is rate / 100 of the service amount plus service tax amount. With
                ' the tax amounts still "0" here, 1,000 at MainServiceTax 8 gives 80. Expense tax
                ' follows the same rule on the expense fields.
                fs_ServiceAmt(intTempCnt) = fs_AmtNextDue(intTempCnt)
                ' need to add expense amounts
                Dim decNetAmount As Decimal = CDec(fs_ServiceAmt(intTempCnt)) + CDec(fs_ServiceTaxAmt(intTempCnt))
                Dim decExpense As Decimal = CDec(fs_ExpAmt(intTempCnt)) + CDec(fs_ExpTaxAmt(intTempCnt))

                Dim strServiceTaxAmt As String = CDec((fs_MainServiceTax(intTempCnt) / 100) * decNetAmount)
                Dim strExpenseTaxAmt As String = CDec((fs_MainExpenseTax(intTempCnt) / 100) * decExpense)

                ' Taxes under one cent in magnitude become 0.
                If Math.Abs(CDbl(strServiceTaxAmt)) < 0.01 Then
                    strServiceTaxAmt = "0"
                End If

                If Math.Abs(CDbl(strExpenseTaxAmt)) < 0.01 Then
                    strExpenseTaxAmt = "0"
                End If

                ' FormatCurrency rounds to the session's DecimalPlacesForAmounts, and Double.Parse
                ' with NumberStyles.Currency reads the value back. Taxes are therefore rounded
                ' before being added. Both calls use the current culture, so the format and the
                ' parse agree.
                strServiceTaxAmt = Double.Parse(FormatCurrency(strServiceTaxAmt, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), NumberStyles.Currency)
                strExpenseTaxAmt = Double.Parse(FormatCurrency(strExpenseTaxAmt, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), NumberStyles.Currency)

                ' Next due now includes the rounded taxes; for example, 1,000 + 80 = 1,080.
                fs_AmtNextDue(intTempCnt) = CDec(fs_AmtNextDue(intTempCnt)) + CDec(strServiceTaxAmt) + CDec(strExpenseTaxAmt)

                fs_MainServiceTaxAmt(intTempCnt) = Double.Parse(FormatCurrency(strServiceTaxAmt, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), NumberStyles.Currency)
                fs_MainExpenseTaxAmt(intTempCnt) = Double.Parse(FormatCurrency(strExpenseTaxAmt, CInt(Web.HttpContext.Current.Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), NumberStyles.Currency)
                ' get max retainaget amount
                strSqlString = "SELECT MaxRetainageAmt FROM Project WHERE ProjectID = '" & Replace(fs_ProjID(intTempCnt), "'", "''") & "'"
                ' The maximum retainage is read from the project before fp_calculateRetainage
                ' works on this slot.
                fs_MaxRetainageAmt(intTempCnt) = gf_ExecuteQueryScalar(strSqlString, Session("cnGlobal"))
                'calculateRetainage
                fp_calculateRetainage(intTempCnt)

                ' subApplyTaxCeiling receives the tax amounts and total due, then fp_AddData adds
                ' the finished slot to the review data. Both run only when the project reaches
                ' this point without a skip.
                subApplyTaxCeiling(fs_MainServiceTaxAmt(intTempCnt), fs_MainExpenseTaxAmt(intTempCnt), fs_AmtNextDue(intTempCnt))
                fp_AddData(intTempCnt, True)

' Every skip path lands here. A project that is not due (blnContinue True) but has SelectionFlag
' -1 returns to nextRow to be added anyway. blnContinue is reset first so the second pass cannot
' loop.
checkAlreadySelected:
                '#138
                If intAlreadySelected = -1 And blnContinue Then
                    blnContinue = False
                    GoTo nextRow
                End If

            Next

            ' Group numbers start at 1 and rise by one for each new joint-invoice group.
            Dim intTempCod As Short = 1

            ' The setting FRMBILLREV_ADDJOINTINV_TOPARENTPROJ, default "0", decides whether joint
            ' grouping also requires the same root project in addition to the same client.
            fb_AddjointInvToParentProj = gf_GetSettings(Session("cnGlobal"), "FRMBILLREV_ADDJOINTINV_TOPARENTPROJ", "0", False, "", False)

            Dim boolSameParent As Boolean = False
            ' Grouping runs only when there are at least two rows, so a lone joint row gets no
            ' group number.
            If fi_Rows > 1 Then

                Dim intRow As Short


                ' It is assume that if 2 projects have the same clients then they are in the same group.
                ' Also, if 2 projects have the same root project, they are also in the same group
                For intRow = 0 To fi_Rows - 1
                    ' If the project is not a joint invoice, skip it
                    If fs_ProjJointFlag(intRow) = False Then Continue For

                    ' If the project has a group, skip it.
                    If fs_Grp(intRow) = "" Then
                        ' Create a new group and assign it to the project
                        fs_Grp(intRow) = intTempCod

                        ' find matched joint project
                        Dim iNext As Short
                        ' Scans later rows only. Any later row with the same client, and with the
                        ' setting on the same root project, gets this group number. Example: joint
                        ' rows with clients A, B, A get groups 1, 2, 1.
                        For iNext = intRow + 1 To fi_Rows - 1
                            ' The root project is looked up for both rows of every pair, but the
                            ' result matters only when the setting is on.
                            If gf_GetGrandParentOfProject(fs_ProjID(iNext)) = gf_GetGrandParentOfProject(fs_ProjID(intRow)) Then
                                boolSameParent = True
                            Else
                                boolSameParent = False
                            End If

                            If fb_AddjointInvToParentProj = False Then
                                ' There are matched joint project, assign them the same group
                                If fs_ClientID(iNext) = fs_ClientID(intRow) Then fs_Grp(iNext) = intTempCod
                            Else
                                If fs_ClientID(iNext) = fs_ClientID(intRow) Then

                                    If boolSameParent = True Then
                                        fs_Grp(iNext) = intTempCod
                                    End If


                                End If
                            End If

                        Next
                        intTempCod = intTempCod + 1
                    End If
                Next

                ' Non-joint rows have their group cleared, including numbers the scan above gave
                ' them. When the review table has a "G" column, each joint row writes its group to
                ' the table row at the same index.
                For intRow = 0 To fi_Rows - 1
                    If fs_ProjJointFlag(intRow) = False Then
                        fs_Grp(intRow) = ""
                    Else
                        'for resolving "FPBIL-217"
                        'need to update the grp column in datatable and intix
                        If f_dtBillingReview.Columns.Contains("G") Then
                            ' BeginEdit and EndEdit wrap the group change as a single row edit.
                            f_dtBillingReview.Rows(intRow).BeginEdit()
                            f_dtBillingReview.Rows(intRow)("G") = fs_Grp(intRow)
                            f_dtBillingReview.Rows(intRow).EndEdit()
                        End If
                    End If

                Next


            End If
        Catch ex As Exception
            ' Errors are logged, not rethrown, and slots already added stay in place.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' The dataset and the reused adapter are disposed however the body ended.
            dsTemp.Dispose()
            If daTemp IsNot Nothing Then daTemp.Dispose()
            blnContinue = False
        End Try
    End Sub
#End Region
End Class
