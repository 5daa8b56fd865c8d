Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WebSuite.BQENUMS

Partial Public Module mdlAP

    Partial Public Class APWriteChecks

        ''' <summary>
        ''' Builds a TimeEntry for an AP item from the given values plus the Employee, Project and
        ''' Activity rows, then hands it to clsAPTransactionDetail.UpdateAPItemIntoTimeEntry. The
        ''' taxes and the six Other fields come from the activity row, and the transaction link
        ''' comes from this instance's APTransactionID. Errors are logged and rethrown, so the
        ''' caller must handle them.
        ''' </summary>
        Public Sub UpdateTimeEntryForItem(ByVal TEID As String, _
                                          ByVal EmployeeID As String, _
                                          ByVal ProjectID As String, _
                                          ByVal ActivityID As String, _
                                          ByVal TEHours As String, _
                                          ByVal TEDescription As String, _
                                          ByVal TEDate As String, _
                                          ByVal TEBill As Int16, _
                                          ByVal TEBillRate As String, _
                                          ByVal isSub As Int16, _
                                          ByVal ExpenseAccountID As String, _
                                          ByVal ClassID As String)

            Try
                ' Maps the session's provider text to the enum the time-entry class takes: JET
                ' gives MSAccess and anything else gives SQL.
                Dim DataProvider As DataBaseType = If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", DataBaseType.MSAccess, DataBaseType.SQL)
                Dim clsTimeEntry As New BQWS_TimeEntry.TimeEntry(HttpContext.Current.Session("cnGlobal"), DataProvider)
                clsTimeEntry.EmployeeID = EmployeeID
                ' The session connection is cast to OleDbConnection for each lookup, so a
                ' connection of any other type raises InvalidCastException here. Each lookup
                ' quotes its ID with doubled single quotes.
                clsTimeEntry.EmployeeTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Employee WHERE EmployeeID='" & Replace(EmployeeID, "'", "''") & "'", True)
                clsTimeEntry.ProjectID = ProjectID
                clsTimeEntry.ActivityID = ActivityID
                clsTimeEntry.TEHours = TEHours
                clsTimeEntry.Description = TEDescription
                clsTimeEntry.TEID = TEID
                clsTimeEntry.TEDate = TEDate
                clsTimeEntry.Billable = TEBill
                clsTimeEntry.BillRate = TEBillRate
                clsTimeEntry.BillStatus = "N"
                ' The cost rate is set equal to the bill rate, and the bill status starts as N.
                clsTimeEntry.CostRate = clsTimeEntry.BillRate
                clsTimeEntry.ExtraWork = 0
                clsTimeEntry.ProjectTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Project WHERE ProjectID='" & Replace(ProjectID, "'", "''") & "'", True)
                clsTimeEntry.IsOverTime = False
                clsTimeEntry.Memo = ""
                clsTimeEntry.IsApproved = 0
                clsTimeEntry.ActivityTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Activity WHERE ActivityID='" & Replace(ActivityID, "'", "''") & "'", True)
                ' Rows(0) requires the activity to exist. An unknown ActivityID returns an empty
                ' table and an exception here, which is logged and rethrown.
                clsTimeEntry.Tax1 = clsTimeEntry.ActivityTable.Rows(0)("Tax1_Rate")
                clsTimeEntry.Tax2 = clsTimeEntry.ActivityTable.Rows(0)("Tax2_Rate")
                clsTimeEntry.Tax3 = clsTimeEntry.ActivityTable.Rows(0)("Tax3_Rate")
                ' aHours copies TEHours, so the second hours figure starts equal to the entered
                ' hours.
                clsTimeEntry.aHours = clsTimeEntry.TEHours
                clsTimeEntry.IsSub = isSub
                clsTimeEntry.ApprovalStatus = 0
                clsTimeEntry.Other1 = clsTimeEntry.ActivityTable.Rows(0)("Other1").ToString
                clsTimeEntry.Other2 = clsTimeEntry.ActivityTable.Rows(0)("Other2").ToString
                clsTimeEntry.Other3 = clsTimeEntry.ActivityTable.Rows(0)("Other3").ToString
                clsTimeEntry.Other4 = clsTimeEntry.ActivityTable.Rows(0)("Other4").ToString
                clsTimeEntry.Other5 = clsTimeEntry.ActivityTable.Rows(0)("Other5").ToString
                clsTimeEntry.Other6 = clsTimeEntry.ActivityTable.Rows(0)("Other6").ToString
                clsTimeEntry.TEExpenseAccountID = ExpenseAccountID
                clsTimeEntry.ClassID = ClassID
                clsTimeEntry.ApprovedBy = ""

                ' CreatedOn is stored in UTC, converted from the server's local current time.
                clsTimeEntry.CreatedOn = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                ' APTransactionID is the instance field, not a parameter, so it must be set before
                ' this method is called.
                clsTimeEntry.APTransactionID = APTransactionID

                clsTimeEntry.RedoHours = False
                clsTimeEntry.EvaluateApplyToBHoursOnly = True
                clsAPTransactionDetail.UpdateAPItemIntoTimeEntry(clsTimeEntry)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Follows the same pattern for expense entries. It loads the Expense, ExpenseLog and
        ''' Project rows, derives the charge amount from cost, units, purchase tax, markup and sales
        ''' taxes, and passes the entry to clsAPTransactionDetail.UpdateAPItemIntoExpenseLog.
        ''' CalledFromCC decides whether the entry is marked reimbursable and paid. Errors are
        ''' logged and rethrown.
        ''' </summary>
        Public Sub UpdateExpenseEntryForItem(ByVal ELID As String, _
                                              ByVal EmployeeID As String, _
                                              ByVal ProjectID As String, _
                                              ByVal ExpID As String, _
                                              ByVal ELDescription As String, _
                                              ByVal ELCost As String, _
                                              ByVal ELBillable As Int16, _
                                              ByVal ELDate As String, _
                                              ByVal ELUnits As String, _
                                              ByVal isSub As Int16, _
                                              ByVal DatePaid As String, _
                                              ByVal ExpenseAccountID As String, _
                                              ByVal ClassID As String, _
                                              Optional ByVal CalledFromCC As Boolean = False)

            Try

                Dim DataProvider As DataBaseType = If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", DataBaseType.MSAccess, DataBaseType.SQL)
                Dim clsExpenseEntry As New BQExpenseLog.ExpenseEntry(HttpContext.Current.Session("cnGlobal"), DataProvider)

                clsExpenseEntry.EmployeeID = EmployeeID
                clsExpenseEntry.EmployeeTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Employee WHERE EmployeeID='" & Replace(EmployeeID, "'", "''") & "'", True)
                clsExpenseEntry.ProjectID = ProjectID
                clsExpenseEntry.ExpenseID = ExpID
                clsExpenseEntry.Description = ELDescription
                clsExpenseEntry.ELCost = ELCost
                clsExpenseEntry.ExpenseTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Expense WHERE ExpID='" & Replace(ExpID, "'", "''") & "'", True)
                ' The markup and the three tax rates come from the expense item's row; an ExpID
                ' with no row throws here.
                clsExpenseEntry.Markup = clsExpenseEntry.ExpenseTable.Rows(0)("ExpMarkup")

                clsExpenseEntry.Billable = ELBillable
                clsExpenseEntry.ELID = ELID

                clsExpenseEntry.Tax1 = clsExpenseEntry.ExpenseTable.Rows(0)("Tax1_Rate")
                clsExpenseEntry.Tax2 = clsExpenseEntry.ExpenseTable.Rows(0)("Tax2_Rate")
                clsExpenseEntry.Tax3 = clsExpenseEntry.ExpenseTable.Rows(0)("Tax3_Rate")

                clsExpenseEntry.PurchaseTaxRate = clsExpenseEntry.ExpenseTable.Rows(0)("PurchaseTaxRate")

                ' The purchase tax rate read from the existing ExpenseLog row replaces the one
                ' just taken from Expense. IIf evaluates both branches, so Guid.Parse(ELID) runs
                ' under either provider and ELID must always be valid GUID text. An ELID with no
                ' log row throws.
                clsExpenseEntry.PurchaseTaxRate = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM ExpenseLog WHERE ELID=" & IIf(HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET", "{guid {" & Guid.Parse(ELID).ToString("D") & "}}", "'" & Replace(ELID, "'", "''") & "'"), True).Rows(0)("PurchaseTaxRate")
                ' The flag is only raised here; a zero or negative rate leaves whatever value it
                ' already had.
                If clsExpenseEntry.PurchaseTaxRate > 0 Then
                    clsExpenseEntry.PurchaseTaxFlag = True
                End If

                Dim dblPurchaseCost As Decimal
                If clsExpenseEntry.PurchaseTaxRate > 0 Then
                    ' A positive purchase tax rate is backed out of the gross cost. With ELCost
                    ' 110, units 2 and rate 10, 220 / 1.1 gives 200; otherwise the cost is simply
                    ' cost times units. ELCost and ELUnits must convert to Double.
                    dblPurchaseCost = CDec(CDec(CType(ELCost, Double) * CType(ELUnits, Double)) / (1 + (clsExpenseEntry.PurchaseTaxRate / 100)))
                Else
                    dblPurchaseCost = CType(ELCost, Double) * CType(ELUnits, Double)
                End If
                ' The cost is rounded to gs_DecimalPlaces, with halves rounded away from zero,
                ' before markup is applied. The marked-up value is not rounded again until the
                ' charge amount below.
                dblPurchaseCost = Math.Round(dblPurchaseCost, gs_DecimalPlaces, MidpointRounding.AwayFromZero)

                If clsExpenseEntry.Markup > 0 Then
                    ' Markup is a percentage added on top: 200 with markup 5 becomes 210.
                    dblPurchaseCost = CDec(dblPurchaseCost * (1 + (clsExpenseEntry.Markup / 100)))
                End If

                Dim dblTax1Rate As Double
                Dim dblTax2Rate As Double
                Dim dblTax3Rate As Double

                ' Zero rates stay at the Double default of 0, and the three rates are added
                ' together rather than compounded.
                If (clsExpenseEntry.Tax1 <> 0) Then : dblTax1Rate = clsExpenseEntry.Tax1 / 100 : End If
                If (clsExpenseEntry.Tax2 <> 0) Then : dblTax2Rate = clsExpenseEntry.Tax2 / 100 : End If
                If (clsExpenseEntry.Tax3 <> 0) Then : dblTax3Rate = clsExpenseEntry.Tax3 / 100 : End If


                Dim strChargeAmount As Decimal
                ' Charge equals marked-up cost times (1 + sum of tax rates), rounded the same way.
                ' For example, 210 with Tax1 at 5 and the other two at 0 gives 220.5.
                strChargeAmount = Math.Round(CType((dblPurchaseCost * (1 + (dblTax1Rate + dblTax2Rate + dblTax3Rate))), Double), gs_DecimalPlaces, MidpointRounding.AwayFromZero)

                clsExpenseEntry.ELChargrAmt = strChargeAmount
                clsExpenseEntry.ELBilled = "N"

                clsExpenseEntry.ELDate = ELDate
                clsExpenseEntry.Units = ELUnits
                clsExpenseEntry.Memo = ""
                clsExpenseEntry.ELPosted = 0
                clsExpenseEntry.ExpenseLogTaxFlag = True
                ' Without CalledFromCC the entry is marked reimbursable and paid; with it, both
                ' are set to 0.
                If Not CalledFromCC Then
                    clsExpenseEntry.Reimbursable = True
                    clsExpenseEntry.ELPaid = True
                Else
                    clsExpenseEntry.Reimbursable = 0
                    clsExpenseEntry.ELPaid = 0
                End If
                clsExpenseEntry.IsSub = isSub
                clsExpenseEntry.ApprovalStatus = 0
                clsExpenseEntry.DatePaid = DatePaid

                clsExpenseEntry.Other1 = clsExpenseEntry.ExpenseTable.Rows(0)("Other1").ToString
                clsExpenseEntry.Other2 = clsExpenseEntry.ExpenseTable.Rows(0)("Other2").ToString
                clsExpenseEntry.Other3 = clsExpenseEntry.ExpenseTable.Rows(0)("Other3").ToString
                clsExpenseEntry.Other4 = clsExpenseEntry.ExpenseTable.Rows(0)("Other4").ToString
                clsExpenseEntry.Other5 = clsExpenseEntry.ExpenseTable.Rows(0)("Other5").ToString
                clsExpenseEntry.Other6 = clsExpenseEntry.ExpenseTable.Rows(0)("Other6").ToString

                clsExpenseEntry.CreatedOn = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                clsExpenseEntry.ProjectTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "Select * FROM Project WHERE ProjectID='" & Replace(ProjectID, "'", "''") & "'", True)
                ' ExpPartofContract is compared as text after appending "". A null column
                ' therefore reads as "" and, like any value other than "0", sets ELXtra False;
                ' only "0" sets it True.
                If clsExpenseEntry.ProjectTable.Rows(0)("ExpPartofContract") & "" <> "0" Then
                    clsExpenseEntry.ELXtra = False
                Else
                    clsExpenseEntry.ELXtra = True
                End If

                clsExpenseEntry.ELExpenseAccountID = ExpenseAccountID
                clsExpenseEntry.ClassID = ClassID

                ' As with time entries, the link uses this instance's APTransactionID.
                clsExpenseEntry.APTransactionID = APTransactionID
                clsAPTransactionDetail.UpdateAPItemIntoExpenseLog(clsExpenseEntry)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Inserts one detail row straight from its parameters, independent of the instance's
        ''' fields. Empty optional values become SQL NULL, and GUIDs and dates take the provider's
        ''' literal form. There is no Try, so any failure, including a bad GUID or a Nothing pRef or
        ''' pPayeeType, propagates to the caller.
        ''' </summary>
        Public Sub InsertIntoAPTransactionDetailGeneral(ByVal pAPTransDetailID As String, _
                                                   ByVal pAPTransactionID As String, _
                                                   ByVal pTransactionDate As String, _
                                                   ByVal pTransactionType As Integer, _
                                                   ByVal pRef As String, _
                                                   ByVal pPayeeType As String, _
                                                   ByVal pPayeeID As String, _
                                                   ByVal pIsCleared As Integer, _
                                                   ByVal pDebitAccountID As String, _
                                                   ByVal pCreditAccountID As String, _
                                                   ByVal pTransactionMemo As String, _
                                                   ByVal pDueDate As Date?, _
                                                   ByVal pDebitAmount As Decimal?, _
                                                   ByVal pCreditAmount As Decimal?, _
                                                   ByVal pLastUpdated As Date, _
                                                   ByVal pLastUpdatedBy As String, _
                                                   ByVal HasTe As Int16, _
                                                   ByVal pClassID As String)

            Dim strSQL As String = ""

            strSQL = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
            strSQL += "Ref,PayeeType,PayeeID,isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,"
            strSQL += "LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID,HasTe,ClassID) VALUES ("

            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' Under JET the IDs are parsed and re-emitted in hyphenated form inside {guid
                ' {...}}, so they must be valid GUID text. Otherwise they are quoted as given and
                ' wrapped in braces, so an ID that already carries braces would gain a second
                ' pair.
                strSQL += " {guid {" & Guid.Parse(pAPTransDetailID).ToString("D") & "}},"
            Else
                strSQL += " '{" & Replace(pAPTransDetailID, "'", "''") & "}',"
            End If

            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strSQL += " {guid {" & Guid.Parse(pAPTransactionID).ToString("D") & "}},"
            Else
                strSQL += " '{" & Replace(pAPTransactionID, "'", "''") & "}',"
            End If

            ' The transaction date is appended as-is under either provider, so the caller must
            ' pass text that is already a valid date literal.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strSQL += "" & pTransactionDate & ","
            Else
                strSQL += "" & pTransactionDate & ","
            End If

            strSQL += pTransactionType & ","
            ' Ref and PayeeType are trimmed before use and become NULL when blank. Because .Trim
            ' is called on them, Nothing is not accepted here, unlike the other strings, which are
            ' tested with IsNullOrEmpty alone.
            If Not String.IsNullOrEmpty(pRef.Trim) Then
                strSQL += "'" & Replace(pRef.Trim, "'", "''") & "',"
            Else
                strSQL += " NULL ,"
            End If
            If Not String.IsNullOrEmpty(pPayeeType.Trim) Then
                strSQL += "'" & Replace(pPayeeType.Trim, "'", "''") & "',"
            Else
                strSQL += " NULL ,"
            End If
            If Not String.IsNullOrEmpty(pPayeeID) Then
                strSQL += "'" & Replace(pPayeeID, "'", "''") & "',"
            Else
                strSQL += "NULL,"
            End If
            ' isCleared, and later HasTe, go in as bare integers.
            strSQL += pIsCleared.ToString & ","
            If Not String.IsNullOrEmpty(pDebitAccountID) Then
                strSQL += "'" & Replace(pDebitAccountID, "'", "''") & "',"
            Else
                strSQL += " NULL ,"
            End If
            If Not String.IsNullOrEmpty(pCreditAccountID) Then
                strSQL += "'" & Replace(pCreditAccountID, "'", "''") & "',"
            Else
                strSQL += " NULL ,"
            End If
            If Not String.IsNullOrEmpty(pTransactionMemo) Then
                strSQL += "'" & Replace(pTransactionMemo, "'", "''") & "',"
            Else
                strSQL += " NULL ,"
            End If
            ' A due date goes in as a quoted ISO string for SQL and as an unquoted value from
            ' gf_GetDecimalDate otherwise; Nothing gives NULL.
            If pDueDate Is Nothing Then
                strSQL += "NULL ,"
            Else
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                    strSQL += "'" & gf_ConvertDateToISOFormat(pDueDate.Value.ToString) & "',"
                Else
                    strSQL += "" & gf_GetDecimalDate(pDueDate.Value.ToString) & ","
                End If
            End If
            ' Amounts pass through gf_CleanNumber, and a missing amount becomes NULL.
            If Not pDebitAmount Is Nothing Then
                strSQL += "" & gf_CleanNumber(pDebitAmount.Value) & ","
            Else
                strSQL += "NULL,"
            End If
            If Not pCreditAmount Is Nothing Then
                strSQL += "" & gf_CleanNumber(pCreditAmount.Value) & ","
            Else
                strSQL += " NULL,"
            End If

            ' pLastUpdated is converted to UTC and also supplies CreatedOn below, so both columns
            ' receive the same instant.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strSQL += "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & "',"
            Else
                strSQL += "" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & ","
            End If
            strSQL += "'" & Replace(pLastUpdatedBy, "'", "''") & "'"

            ' CreatedOn, then ThisAccountID taken from the debit account, or the credit account when there is none
            strSQL += ","
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                strSQL += "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & "'"
            Else
                strSQL += "" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & ""
            End If
            strSQL += ","
            ' IIf evaluates both branches before choosing. Since Nothing equals "" in Visual Basic
            ' string comparison, a Nothing debit account also falls back to the credit account.
            strSQL += "" & IIf(pDebitAccountID = "", "'" & Replace(pCreditAccountID, "'", "''") & "'", "'" & Replace(pDebitAccountID, "'", "''") & "'")

            strSQL += ","
            strSQL += HasTe.ToString
            strSQL += ","
            ' ClassID is quoted as given; a blank or Nothing value gives NULL.
            If Not String.IsNullOrEmpty(pClassID) Then
                strSQL += "'" & Replace(pClassID, "'", "''") & "'"
            Else
                strSQL += " NULL "
            End If
            strSQL += ")"
            strSQL += ";"

            ' Runs on the session's cnGlobal connection; with no Catch here, errors surface to the
            ' caller.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL)

        End Sub

    End Class

End Module
