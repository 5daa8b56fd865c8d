' Builds the data table behind the vendor bill payment grid: one row per bill that still has an
' unpaid balance, plus the columns the grid edits. A single grouped SQL query picks the candidate
' bills, with syntax chosen by the Session provider setting (SQL Server or Jet). A per-row loop
' then runs scalar queries for payments, applied credits, excluded expense log amounts and the
' vendor's available credit, and reduces each Amount Due by them. The function shares state
' through Session keys, the one-shot ViewState("FromPayment") flag and the fields fs_ELID and
' fPaidVBString. fp_PrepareExcludedELs must fill fs_ELID before the loop reads it.
Imports System.Drawing
Imports System.Data.OleDb
Imports System.Linq
Partial Public Class PayVendorBills
    Inherits BasePage


#Region "Variables Declaration"

#End Region


#Region "Functions"

    ''' <summary>
    ''' Returns a DataTable, or Nothing when any step throws, so callers must check for Nothing.
    ''' With lb_schemaonly the result has every column but no rows. unPaidVBIDs is used only when
    ''' ViewState("FromPayment") is True.
    ''' </summary>
    Private Function GetPayBillsTable(Optional ByVal lb_schemaonly As Boolean = False, Optional ByVal unPaidVBIDs As String = "") As Object

        Dim lo_DataTable As DataTable
        Dim ls_SQLstring As String
        Dim lnCounter As Integer

        ' Every call, even a schema-only one, first deletes this user's APCreditUsed rows that have
        ' no PayBillTransactionID. Their credits applied but not yet tied to a payment are therefore
        ' dropped before the paid, used and available credit sums below read that table.
        Try

            'Bug 6001 Fix
            fp_DeleteOrphanCredits()
            ''*****End of modification

            'Excluding Items from the Grid
            fp_ExcludeRemExpense()
            'UNPAID VENDOR BILLS TO LOAD
            '*******************Unpaid Invoices IDs calculation AS of now******************
            ls_SQLstring = "Select Q.* From ("
            ' Grouping is by bill number, bill ID and AP account, so the other bill columns are
            ' wrapped in MAX just to pick the group's value, and Pay is a constant 0 placeholder.
            ls_SQLstring &= "SELECT 0 AS Pay,MAX(VendorBill.IsSystem) AS IsSystem,MAX(BillNumber) AS [Bill Number],"

            ' A provider of "SQL" gets SQL Server syntax and anything else gets Jet syntax. A
            ' missing due date becomes the current date, so such bills pass the due-on-or-before
            ' filter below.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SQLstring &= " ISNull(MAX(BillDueDate),Getdate()) AS [Due Date]"
            Else
                ls_SQLstring &= " IIF(ISnull(MAX(BillDueDate)),Now,MAX(BillDueDate))  AS [Due Date]"
            End If

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' Negative ages are clamped to zero. A bill dated 3 days ahead gives -3, shown as
                ' 0, and a bill dated 10 days ago gives 10.
                ls_SQLstring &= " ,CASE WHEN DATEDIFF(DAY,MAX(BillDate),GETDATE()) <= 0  THEN 0 ELSE DATEDIFF(DAY,MAX(BillDate),GETDATE())  END AS [Aged Days]," _
                 & "MAX(vendorbill.HasLinkedFiles) AS [HasLinkedFiles],MAX(vendorbill.ApprovalStatus) as [ApprovalStatus] "
            Else
                ls_SQLstring &= " ,IIF(DateDiff(" & Chr(34) & "d" & Chr(34) & ", MAX(BillDate), Now ) <= 0 , 0 , DateDiff(" & Chr(34) & "d" & Chr(34) & ", MAX(BillDate), Now)) AS [Aged Days]," _
                & "MAX(vendorbill.HasLinkedFiles) AS [HasLinkedFiles],MAX(vendorbill.ApprovalStatus) as [ApprovalStatus] "
            End If

            'BUG 2352
            ls_SQLstring &= ",MAX(VendorID) AS [Vendor ID],MAX(BillRef) AS [Ref],'' AS [Memo], "
            ' Commas in the session number format are turned into periods before it is embedded as
            ' the Jet FORMAT pattern for amounts.
            Dim as_NumberFormat As String = Session("NumberFormat")
            as_NumberFormat = as_NumberFormat.Replace(",", ".")
            '************************************************************************************


            'If the BillAmtDue<> AmtDue Coming From AP Detial Line Items Then
            'Amount Due based on lines details table 
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' VBDetail already holds one row per bill, so this SUM sees a single value per
                ' group. On SQL Server it is rounded to the session's DecimalPlacesForAmounts.
                ls_SQLstring += "SUM(ROUND(VBDetail.CreditAmount," & HttpContext.Current.Session("DecimalPlacesForAmounts") & "))  AS [Amount Due] ,"
            Else
                ls_SQLstring += "SUM(FORMAT( VBDetail.CreditAmount,'" & as_NumberFormat & "')) AS [Amount Due],"
            End If
            ' VendorBillID and APAccountID are grouping columns and need no aggregate. APAccountID
            ' is read later to limit the available-credit query.
            ls_SQLstring &= "VendorBill.VendorBillID AS VendorBillID"
            ls_SQLstring &= ",VendorBill.APAccountID "
            ls_SQLstring += " FROM VendorBill INNER JOIN "

            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ' The ID is converted to text so MAX can apply on both engines, and the result
                ' joins back to VendorBill.VendorBillID.
                ls_SQLstring += " ( SELECT Max( Convert(NVARCHAR(Max),APTD.VendorBillID)) as VendorBillID  "
            Else
                ls_SQLstring += " ( SELECT Max( CSTR(IIF( ISNULL(APTD.VendorBillID),'',APTD.VendorBillID  ))) as VendorBillID  "
            End If
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SQLstring += " ,SUM(ROUND( ISNULL(APTD.CreditAmount,0)," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ")) as CreditAmount "
            Else
                ls_SQLstring += " ,SUM(FORMAT(IIF(ISNULL(APTD.CreditAmount),0,APTD.CreditAmount),'" & as_NumberFormat & "')) AS CreditAmount "

            End If
            ls_SQLstring += " FROM APTransactionTable AP INNER JOIN APTransactionDetails APTD On" & vbTab & "AP.APTransactionID = APTD.ApTransactionID "
            ' Because of the INNER JOIN, a bill with no type-20 detail line under a type-6
            ' transaction never appears in the grid.
            ls_SQLstring += " WHERE AP.TransactionType = 6 AND APTD.TransactionType = 20 GROUP BY APTD.VendorBillID ) VBDetail On VendorBill.VendorBillID = VBDetail.VendorBillID "
            '*************************************************************************

            ls_SQLstring &= " GROUP BY VendorBill.BillNumber,VendorBill.VendorBillID,VendorBill.APAccountID  ) Q LEFT JOIN "
            ' Paid amount is the detail debits of every type except the bill's own lines (6, 35
            ' and 20), plus applied credits. UNION ALL keeps both sources, and the outer GROUP BY
            ' adds them per bill.
            ls_SQLstring &= "(SELECT VendorBillID,SUM(PVBG.PaidAmount) AS PaidAmount FROM (SELECT VendorBillID,SUM(DebitAmount) as PaidAmount " _
               & " FROM APTransactionDetails WHERE TransactionType<>" & TransactionType.Bill & "   AND TransactionType<>" & TransactionType.PurchaseTax & "  AND   TransactionType<>" & TransactionType.JRNL_PARENT_ENTRY _
               & "   Group BY VendorBillID"
            ls_SQLstring += " UNION ALL"
            ls_SQLstring += " SELECT VendorBillID,SUM(Amount) AS PaidAmount  FROM APCreditUsed  GROUP BY VendorBillID) PVBG GROUP BY VendorBillID " _
                                   & ") PVB   ON Q.VendorBillID=PVB.VendorBillID"

            If Not lb_schemaonly Then
                ' A bill is kept when it has no payments at all or is paid less than its due. With
                ' Amount Due 1000, a paid total of 400 keeps it and a paid total of 1000 drops it.
                ls_SQLstring += " WHERE (PVB.PaidAmount IS NULL OR PVB.PaidAmount<Q.[Amount Due])"
                ' The flag is cleared at once, so only this build is limited to unPaidVBIDs. Later
                ' rebuilds fall back to the vendor, due-date and bill-number filters.
                If Me.ViewState("FromPayment") = True Then
                    Me.ViewState("FromPayment") = False
                    If Session("gs_DataProvider").ToUpper = "SQL" Then
                        ls_SQLstring += " AND (" & fp_UnPaidVBInClause(unPaidVBIDs)
                    Else
                        ls_SQLstring += " AND (" & fp_UnPaidVBInClause(unPaidVBIDs)
                    End If

                Else


                    'FILTER BY VENDOR ID RANGE
                    If Me.txtFromPayeeID.Text <> "" Then
                        ' BETWEEN is inclusive and compares vendor IDs as strings. Single quotes
                        ' are doubled before the text is embedded.
                        ls_SQLstring &= " AND Q.[Vendor ID] BETWEEN '" & txtFromPayeeID.Text.Replace("'", "''") & "' AND '" & txtToPayeeID.Text.Replace("'", "''") & "' "
                    End If
                    'FILTER BY DUE DATE

                    If Me.rdDueOnBefore.Checked = True AndAlso Me.txtDueOnBefore.Text <> "" Then
                        ' SQL Server gets a quoted date string and Jet a #date# literal, both
                        ' formatted by MakeUSDATE from the text box value.
                        If Session("gs_DataProvider") = "SQL" Then
                            ls_SQLstring += " AND Q.[Due Date] <= '" & MakeUSDATE(CDate(Me.txtDueOnBefore.Text), False) & "' "

                        Else
                            ls_SQLstring += " AND Q.[Due Date] <= #" & MakeUSDATE(CDate(Me.txtDueOnBefore.Text), False) & "# "

                        End If
                    ElseIf Me.rdBillNo.Checked = True AndAlso Me.txtBillNo.Text.Trim() <> "" Then
                        ' The bill ID is looked up only when the hidden field is empty, so a value
                        ' kept from an earlier postback is reused without querying again.
                        If Me.hdnSelBillNoVBID.Value = String.Empty Then
                            Me.hdnSelBillNoVBID.Value = gf_ExecuteQueryScalar("Select VendorBillID from VendorBill Where BillNumber='" & Me.txtBillNo.Text.Replace("'", "''") & "'", Session("cnGlobal"))
                        End If

                        ' When no bill has that number, the always-false condition returns an
                        ' empty grid instead of leaving the query unfiltered.
                        If Me.hdnSelBillNoVBID.Value = String.Empty Then
                            ls_SQLstring += " AND 1=2 "
                        ElseIf Session("gs_DataProvider").ToUpper = "SQL" Then
                            ls_SQLstring += " AND Q.VendorBillID = '{" & Me.hdnSelBillNoVBID.Value.Replace("'", "''") & "}' "
                        Else
                            ls_SQLstring += " AND Q.VendorBillID = {guid {" & Me.hdnSelBillNoVBID.Value.Replace("'", "''") & "}} "
                        End If
                    End If
                End If

            Else
                ' The always-false condition yields the column layout with no rows for a
                ' schema-only call.
                ls_SQLstring += " WHERE 1=2 "
            End If


            lo_DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLstring, True)

            Dim lo_PayAmountColumn As DataColumn
            Dim lo_DiscountColumn As DataColumn
            Dim lo_CreditUsedColumn As DataColumn
            Dim lo_CreditAvailableColumn As DataColumn

            ' Pay Amount has no default value; the loop below sets it on every row.
            lo_PayAmountColumn = New DataColumn("Pay Amount", Type.GetType("System.Double"))
            lo_DataTable.Columns.Add(lo_PayAmountColumn)

            lo_DiscountColumn = New DataColumn("Discount", Type.GetType("System.Double"))
            lo_DiscountColumn.DefaultValue = 0
            lo_DataTable.Columns.Add(lo_DiscountColumn)

            lo_CreditUsedColumn = New DataColumn("Credits", Type.GetType("System.Double"))
            lo_CreditUsedColumn.DefaultValue = 0
            lo_DataTable.Columns.Add(lo_CreditUsedColumn)

            lo_CreditAvailableColumn = New DataColumn("CreditAvailable", Type.GetType("System.Double"))
            lo_CreditUsedColumn.DefaultValue = 0
            lo_DataTable.Columns.Add(lo_CreditAvailableColumn)

            Dim ls_credAmount As String = ""
            Dim ls_invoiceAmount = ""

            ' Each row runs four scalar queries, or five when excluded expense logs exist, so cost
            ' grows with the number of bills returned.
            For lnCounter = 0 To lo_DataTable.Rows.Count - 1
                ls_SQLstring = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE VendorBillID="

                ' Here the test is for "JET", so any other provider value gets the quoted '{guid}'
                ' form used by SQL Server.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_SQLstring &= "{guid {" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "}}"
                Else
                    ls_SQLstring &= "'{" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "}'"

                End If

                ' Payments for this check are debits of bill-pay, expense-pay, discount and
                ' credit-memo lines on this bill.
                ls_SQLstring &= " AND (TransactionType =" & TransactionType.BillPay & " OR TransactionType=" & TransactionType.PayExpense & " OR TransactionType=" & TransactionType.Discount & "  OR TransactionType=" & TransactionType.CREDMEMO & ")"

                ls_invoiceAmount = gf_ExecuteQueryScalar(ls_SQLstring, Session("cnGlobal"))

                'Bug 7256 Fix Add credit applied to the query
                ls_SQLstring = "SELECT SUM(Amount) FROM APCreditUsed WHERE VendorBillID="

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_SQLstring &= "{guid {" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "}}"
                Else
                    ls_SQLstring &= "'{" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "}'"

                End If

                ' Appending "" turns a null result into an empty string, which Val reads as 0 when
                ' Amount Due is reduced.
                ls_credAmount = gf_ExecuteQueryScalar(ls_SQLstring, Session("cnGlobal")) & ""

                If ls_invoiceAmount = "" Then
                    ls_invoiceAmount = "0"
                End If

                ' When a session list of excluded expense logs exists, their cost times units on
                ' this bill is taken out of Amount Due.
                If Session("ExcludedELs") IsNot Nothing Then
                    'Preparing Excluded ELs
                    fp_PrepareExcludedELs()

                    ' The step is skipped when the ID list is empty or holds only one empty ID.
                    If fs_ELID <> "''" AndAlso fs_ELID <> "" Then
                        ls_SQLstring = "SELECT   "
                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            ls_SQLstring += " SUM(ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & "))  AS [Amount Due] "
                        Else
                            ls_SQLstring += " SUM(FORMAT( ELCost*ELUnits,'" & as_NumberFormat & "')) AS [Amount Due]"
                        End If
                        ls_SQLstring &= " FROM ExpenseLog WHERE ELID IN (" & fs_ELID
                        ls_SQLstring &= ")  AND VendorBillID="
                        ls_SQLstring += IIf(UCase(Session("gs_DataProvider")) = "SQL", "'" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "'", "{guid {" & lo_DataTable.Rows(lnCounter)("VendorBillID").ToString & "}}")
                        Dim ls_LessExpenseAmt = gf_ExecuteQueryScalar(ls_SQLstring, Session("cnGlobal")) & ""

                        If ls_LessExpenseAmt <> "" Then
                            ' The string result is subtracted through Visual Basic's late-bound
                            ' conversion to a number.
                            lo_DataTable.Rows(lnCounter)("Amount Due") -= ls_LessExpenseAmt
                        End If
                    End If
                End If
                'Available Credits
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' Vendor credit is its BillCredit transactions (limited to the bill's AP account
                    ' when one is set) plus positive type-0 detail debits, minus everything in
                    ' APCreditUsed for the vendor. For example, 500 + 200 - 150 = 550. The value
                    ' is per vendor, so it repeats on each of that vendor's bills.
                    ls_SQLstring = "SELECT ISNULL(SUM(CreditAval.Amount),0)-ISNULL(SUM(CreditAval.AmountUsed),0) AS CreditAvailable"
                Else
                    ls_SQLstring = "SELECT IIF(ISNULL(SUM(CreditAval.Amount)),0,SUM(CreditAval.Amount))" _
                        & " -  IIF(ISNULL(SUM(CreditAval.AmountUsed)),0,SUM(CreditAval.AmountUsed)) AS CreditAvailable"
                End If
                ls_SQLstring &= " from ( SELECT TransactionAmount AS Amount, 0 AS AmountUsed FROM APTransactionTable AP "
                ls_SQLstring &= " WHERE PayeeID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("Vendor ID")).Replace("'", "''") & "' And TransactionType = " & CStr(TransactionType.BillCredit) & " "


                ' With an AP account on the bill, only credit transactions posted under that
                ' account count. Otherwise every BillCredit transaction of the vendor counts.
                If Convert.ToString(lo_DataTable.Rows(lnCounter)("APAccountID")) <> "" Then
                    ls_SQLstring &= " AND ParentAccountID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("APAccountID")).Replace("'", "''") & "' UNION ALL "
                Else
                    ls_SQLstring &= " UNION ALL "
                End If
                ' BUG 53 - Don't count as available credits the credit memos UnAppliedAmt which are when they enter them.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_SQLstring &= " Select  ISNULL(DebitAmount, 0) AS Amount, "
                Else
                    ls_SQLstring &= " SELECT IIF(ISNULL(DebitAmount),0,DebitAmount) AS Amount, "
                End If

                ls_SQLstring &= " 0 AS AmountUsed FROM APTransactionDetails WHERE TransactionType = " & CStr(0) & " "
                If Convert.ToString(lo_DataTable.Rows(lnCounter)("APAccountID")) <> "" Then
                    ls_SQLstring &= " AND ThisAccountID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("APAccountID")).Replace("'", "''") & "' "

                End If

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_SQLstring &= "AND  ISNULL(DebitAmount, 0) > 0  "
                Else
                    ls_SQLstring &= "AND IIF(ISNULL(DebitAmount),0,DebitAmount) > 0  "
                End If
                'Bug 7837
                ls_SQLstring &= "  AND AccountLineID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("Vendor ID")).Replace("'", "''") & "' AND AccountLineIDType = " & CStr(AccountLineIDTypes.AcctLineIDVendor) & "" &
                "  AND PayeeID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("Vendor ID")).Replace("'", "''") & "'  AND PayeeType = 0 "

                ls_SQLstring = ls_SQLstring & "  UNION ALL  SELECT 0 AS Amount , Amount AS AmountUsed FROM APCreditUsed au WHERE au.VendorID = '" & Convert.ToString(lo_DataTable.Rows(lnCounter)("Vendor ID")).Replace("'", "''") & "' ) CreditAval; "



                Dim ls_creditAvailable = gf_ExecuteQueryScalar(ls_SQLstring, Session("cnGlobal")) & ""

                ' An empty result leaves CreditAvailable unset for the row.
                If ls_creditAvailable <> "" Then
                    lo_DataTable.Rows(lnCounter)("CreditAvailable") = ls_creditAvailable
                End If


                'Bug 7256 fix - include credits  
                lo_DataTable.Rows(lnCounter)("Amount Due") = CType(lo_DataTable.Rows(lnCounter)("Amount Due"), Double) - CType(ls_invoiceAmount, Double) - Val(ls_credAmount)

                ' Rounding again clears floating-point residue from the subtraction, so
                ' 599.9999999 becomes 600 at two decimal places.
                lo_DataTable.Rows(lnCounter)("Amount Due") = Math.Round(lo_DataTable.Rows(lnCounter)("Amount Due"), HttpContext.Current.Session("DecimalPlacesForAmounts"))

                ' The zero is built with the session's decimal separator, for example "0.0" or
                ' "0,0", and stored in the Double column, which converts the text.
                lo_DataTable.Rows(lnCounter)("Pay Amount") = "0" & Session("currencyDecimalSeparator") & "0"

            Next
            ' When fPaidVBString holds a value, the finished table is passed to
            ' fp_AdaptInvoicePayment_gridMode before it is returned.
            If fPaidVBString <> "" Then
                fp_AdaptInvoicePayment_gridMode(lo_DataTable)
            End If
            Return lo_DataTable

        Catch ex As Exception
            ' The exception is logged and Exit Try falls through to Return Nothing, so a failed
            ' query never returns a partly built table.
            gp_LogExceptionHandler(ex, False, "")
            Exit Try
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Resets the FromExcludeExpenseDetails session flag and rebuilds fs_ELID from the session list
    ''' as quoted, comma-separated IDs for an SQL IN clause. For example A and B'C become
    ''' 'A','B''C'.
    ''' </summary>
    Private Sub fp_PrepareExcludedELs()        'Preparing Excluded ELs
        Session("FromExcludeExpenseDetails") = False
        Dim arr As New ArrayList

        arr = Session("ExcludedELs")
        fs_ELID = ""
        Dim lsExELID As String
        For Each lsExELID In arr
            fs_ELID &= "'" & lsExELID.Replace("'", "''") & "'" & ","
        Next
        ' The trailing comma left by the loop is removed. An empty list leaves fs_ELID as "",
        ' which the caller skips.
        If fs_ELID <> "" AndAlso fs_ELID.Last = "," Then
            fs_ELID = fs_ELID.Substring(0, fs_ELID.Length - 1)
        End If
    End Sub

#End Region

End Class
