Imports System.Data.OleDb
Imports WebSuite.DataSets.dsAPTableAdapters
Imports System.Web.HttpContext
Imports System.Web.SessionState
Imports WebSuite.DataSets
Imports BQTimeLock2017Netx64
Imports WebSuite.BQExpenseLog
Imports WebSuite.mdlGDataAccess
Imports WebSuite.mdlGProc

Partial Public Module mdlAP

#Region "APWriteChecks Class"

    'To make Write Checks '=======================
    Partial Public Class APWriteChecks


        ''' <summary>
        ''' Doubles each single quote so the value can sit inside a quoted SQL literal, so "O'Neil"
        ''' becomes "O''Neil". The result is not quoted here; callers add the surrounding quotes
        ''' themselves.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            ' Nothing is returned as it is rather than calling Replace on it, which would throw.
            ' Concatenating Nothing later yields an empty string inside the quotes.
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function


        ''' <summary>
        ''' All fields keep their defaults, so a caller must assign every value the insert or update
        ''' queries read before building them.
        ''' </summary>
        Sub New()
            'constructor
        End Sub
        ''' <summary>
        ''' Only CheckID is set. UpdateCheckDetails overwrites CheckID from its own argument anyway.
        ''' </summary>
        Sub New(ByVal pcheckID As String)

            CheckID = pcheckID
        End Sub

        ''' <summary>
        ''' Values are stored ready to inline: text is escaped, and dates are wrapped in provider
        ''' delimiters. GetInsertCheckDetails and GetUpdateCheckDetailsQuery can then concatenate
        ''' them without further quoting. Escaping them again there would double the quotes.
        ''' </summary>
        Sub New(ByVal chequeNo As String, ByVal chequeDate As String, ByVal amnt As String, ByVal payeeFuName As String, Optional ByVal payeeComp As String = "", Optional ByVal payeeStrt1 As String = "", Optional ByVal payeeStrt2 As String = "", Optional ByVal payeeCty As String = "", Optional ByVal payeeSte As String = "", Optional ByVal payeeZp As String = "", Optional ByVal payeeCntry As String = "", Optional ByVal prntStatus As Short = 0)

            ' chequeNo.Replace is called on the instance, so chequeNo must not be Nothing. The
            ' other text arguments go through SqlText, which tolerates Nothing.
            CheckNumber = chequeNo.Replace("'", "''")
            ' Jet takes #...# date literals and other providers take a quoted string. CDate throws
            ' if chequeDate cannot be read as a date, and the object is then not constructed.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                CheckDate = "#" & MakeUSDATE(CDate(chequeDate), False) & "#"
            Else
                CheckDate = "'" & MakeUSDATE(CDate(chequeDate), False) & "'"
            End If

            ' Each payee field is escaped once here. The query builders add quotes around it but
            ' never escape it again.
            PayeeCompany = SqlText(payeeComp)
            PayeeFullName = SqlText(payeeFuName)
            PayeeStreet1 = SqlText(payeeStrt1)
            PayeeStreet2 = SqlText(payeeStrt2)
            PayeeCity = SqlText(payeeCty)
            PayeeState = SqlText(payeeSte)
            PayeeZip = SqlText(payeeZp)
            PayeeCountry = SqlText(payeeCntry)
            ' TransactionDate is the current UTC time, built with True as every timestamp in this
            ' code is, whereas CheckDate passes False.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                TransactionDate = "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else
                TransactionDate = "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            ' Amount is kept exactly as passed and inlined later with no quotes. It must therefore
            ' already be text the provider reads as a number.
            Amount = amnt

            ' The session user ID is stored unescaped and inlined between quotes by both query
            ' builders.
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            PrintStatus = prntStatus

        End Sub

        ''' <summary>
        ''' The APTransaction header is inserted first, then the CHECKDETAILS row that refers to it
        ''' by APTransactionID. APTransactionFieldsForWriteCheck must have run first so that
        ''' clsAPTransaction and both IDs exist. On an exception the error is logged, and the
        ''' function falls through and returns Nothing instead of the ID.
        ''' </summary>
        Function InsertCheckDetails()
            Try
                ' If the header insert throws, the check row is never built or executed.
                clsAPTransaction.InsertAPTransaction()
                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), GetInsertCheckDetails())
                Return APTransactionID
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Function

        ''' <summary>
        ''' The VALUES are appended in the same order as the 19 listed columns, so adding a column
        ''' means adding its value at the matching position.
        ''' </summary>
        Function GetInsertCheckDetails() As String

            Dim gs_Query As String = "INSERT INTO CHECKDETAILS (CheckID,APTransactionID,CheckNumber,CheckDate,PayeeFullName,PayeeCompany,PayeeStreet1,PayeeStreet2,PayeeCity,PayeeState,PayeeZip,PayeeCountry,TransactionDate,Amount,PrintStatus,TaxIncluded,TaxAmountTotal,LastUpdated,LastUpdatedBy) Values ("

            ' Jet needs the {guid {...}} form for a GUID literal, and other providers take the
            ' braced GUID as a quoted string. IDs from Guid.ToString carry no braces, so the
            ' braces are added here.
            If UCase(System.Web.HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                gs_Query += " {guid {" & CheckID & "}},"
            Else
                gs_Query += " '{" & CheckID & "}',"
            End If

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                gs_Query += " {guid {" & APTransactionID & "}},"
            Else
                gs_Query += " '{" & APTransactionID & "}',"
            End If

            ' CheckNumber was already escaped in the constructor, so it is only wrapped in quotes
            ' here.
            gs_Query += "'" & CheckNumber & "',"

            ' CheckDate, TransactionDate and LastUpdated already carry their own delimiters, so no
            ' quotes are added around them.
            gs_Query += "" & CheckDate & ","
            gs_Query += "'" & PayeeFullName & "',"
            gs_Query += "'" & PayeeCompany & "',"
            gs_Query += "'" & PayeeStreet1 & "',"
            gs_Query += "'" & PayeeStreet2 & "',"
            gs_Query += "'" & PayeeCity & "',"
            gs_Query += "'" & PayeeState & "',"
            gs_Query += "'" & PayeeZip & "',"
            gs_Query += "'" & PayeeCountry & "',"
            gs_Query += "" & TransactionDate & ","
            gs_Query += "" & Amount & ","
            gs_Query += "" & PrintStatus & ","
            ' TaxIncluded and TaxAmountTotal are always written as 0 by this insert.
            gs_Query += "0,"
            gs_Query += "0,"
            gs_Query += "" & LastUpdated & ","
            gs_Query += "'" & LastUpdatedBy & "'"
            gs_Query += ")"
            gs_Query += ";"

            Return gs_Query
        End Function

        ''' <summary>
        ''' The header is updated before the check row. Unlike InsertCheckDetails, this method
        ''' rethrows after logging, so the caller sees the failure.
        ''' </summary>
        Sub UpdateCheckDetails(ByVal check_ID As String)
            Try
                clsAPTransaction.UpdateAPTransaction()
                ' CheckID must be assigned before the query is built, because the WHERE clause
                ' reads it.
                CheckID = check_ID
                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), CStr(GetUpdateCheckDetailsQuery()))
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Every payee, number, date, amount and status column of one CHECKDETAILS row is rewritten
        ''' from the fields. TransactionDate is not in the SET list, so the stored value stays.
        ''' PrintStatus is quoted here, while the insert writes it bare.
        ''' </summary>
        Function GetUpdateCheckDetailsQuery()
            Dim gs_Query As String = "UPDATE CHECKDETAILS SET "

            gs_Query += "CheckNumber='" & CheckNumber & "',"
            gs_Query += "CheckDate=" & CheckDate & ","
            gs_Query += "PayeeFullName='" & PayeeFullName & "',"
            gs_Query += "PayeeCompany='" & PayeeCompany & "',"
            gs_Query += "PayeeStreet1='" & PayeeStreet1 & "',"
            gs_Query += "PayeeStreet2='" & PayeeStreet2 & "',"
            gs_Query += "PayeeCity='" & PayeeCity & "',"
            gs_Query += "PayeeState='" & PayeeState & "',"
            gs_Query += "PayeeZip='" & PayeeZip & "',"
            gs_Query += "PayeeCountry='" & PayeeCountry & "',"
            gs_Query += "Amount=" & Amount & ","
            gs_Query += "PrintStatus='" & PrintStatus & "',"
            gs_Query += "LastUpdated=" & LastUpdated & ","
            gs_Query += "LastUpdatedBy='" & LastUpdatedBy & "'"
            gs_Query += " WHERE CheckID = "

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                gs_Query += " {guid {" & CheckID & "}};"

            Else
                gs_Query += " '{" & CheckID & "}';"
            End If
            Return gs_Query
        End Function

        ''' <summary>
        ''' The check number is stored as text in LastJournalEntryNumber of the bank account row,
        ''' with a UTC LastUpdated stamp. There is no Try block, so a failure propagates to the
        ''' caller.
        ''' </summary>
        Sub UpdateBankJournalNo(ByVal bankAccount As String, ByVal checkNumber As String)
            Dim sSQL As String = String.Empty

            sSQL = "UPDATE ACCOUNTLIST SET LastJournalEntryNumber="
            sSQL = sSQL & "'" & SqlText(checkNumber) & "',"

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then

                sSQL = sSQL & " LastUpdated =#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else

                sSQL = sSQL & " LastUpdated ='" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If

            sSQL = sSQL & " Where AccountID ="
            sSQL = sSQL & "'" & SqlText(bankAccount) & "'"

            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), sSQL)


        End Sub

        ''' <summary>
        ''' ls_CheckNo is ByRef so the shared routine can fill it. By default this reads a number
        ''' and does not save one.
        ''' </summary>
        Sub GetCheckNumber(ByRef ls_CheckNo As String, Optional ByVal lb_Get As Boolean = True, Optional ByVal lb_Save As Boolean = False, Optional ByVal ls_AccountID As String = "")
            gp_GetSaveCheckNumber(ls_CheckNo, lb_Get, lb_Save, ls_AccountID)
        End Sub

        ''' <summary>
        ''' Fresh GUIDs are made for the check and the transaction, and the header object is built
        ''' from CheckNumber, CheckDate and Amount. Those fields must be set before this call, and
        ''' this call must come before any insert that uses APTransactionID or clsAPTransaction.
        ''' </summary>
        Sub APTransactionFieldsForWriteCheck(ByVal trnsactionType As TransactionType, ByVal bankAccountID As String, ByVal isVoid As Boolean, ByVal payeeId As String, ByVal payeeType As String, ByVal mainMemo As String)

            'Assigning ID to CheckID and APTransactionID

            CheckID = System.Guid.NewGuid.ToString
            ' CShort(isVoid) below turns True into -1 and False into 0.
            APTransactionID = System.Guid.NewGuid.ToString
            clsAPTransaction = New APTransaction(APTransactionID, trnsactionType, CheckNumber, payeeId, payeeType, CheckID, CheckDate, mainMemo, Amount, bankAccountID, CShort(isVoid))

        End Sub


        'Inserting into APTransactionDetails
        Sub InsertCheckDetailsIntoAPTransactionDetails(ByVal trnsactionType As TransactionType, ByVal payeeType As String, ByVal payeeId As String, ByVal isCleared As Short, ByVal debitAccountID As String, ByVal creditAccountID As String, ByVal transMemo As String, ByVal creditdebitAmount As String, ByVal classID As String, HasTe As Short, Optional ByVal IsCredit As Boolean = False, Optional ByVal IsFromAccounts As Boolean = False, Optional ByVal AddVendorBill As Boolean = False, Optional ByVal VendorBillID As String = "", Optional ByVal AccountLineID As String = "", Optional ByVal AccountLineIDType As String = "")
            ' The method looks for an existing line of this transaction with the same debit
            ' account, class and HasTE = -1, narrowed to the vendor bill when one is given. A
            ' match is merged by adding the new amount to its debit; otherwise a new line is
            ' inserted.
            Dim sSQL = String.Empty
            Dim dtApDetails As DataTable

            If VendorBillID = "" Then
                ' With an empty classID the clause reads "ClassID  is null". Otherwise it reads
                ' "ClassID ='value'" with the escaped value. Both provider branches produce the
                ' same text.
                sSQL = "Select * FROM APTransactionDetails WHERE ApTransactionID='" & SqlText(APTransactionID) & "' AND DebitAccountID ='" & SqlText(debitAccountID) & "' AND "

                sSQL &= "ClassID " & If(classID.ToString <> "", "='", "")
                sSQL &= If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", If(classID.ToString <> "", SqlText(classID.ToString), " is null"), If(classID.ToString <> "", SqlText(classID.ToString), " is null"))
                sSQL &= If(classID.ToString <> "", "'", "") & " AND HasTE=-1"
            Else
                ' This is the same lookup with an added VendorBillID filter.
                sSQL = "Select * FROM APTransactionDetails WHERE ApTransactionID='" & SqlText(APTransactionID) & "' AND VendorBillID='" & SqlText(VendorBillID) & "'AND DebitAccountID ='" & SqlText(debitAccountID) & "' AND "
                sSQL &= "ClassID " & If(classID.ToString <> "", "='", "")

                sSQL &= If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", If(classID.ToString <> "", SqlText(classID.ToString), " is null"), If(classID.ToString <> "", SqlText(classID.ToString), " is null"))
                sSQL &= If(classID.ToString <> "", "'", "") & " AND HasTE=-1"
            End If

            dtApDetails = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), sSQL, True)
            ' Merging is skipped when IsFromAccounts is set, so that path always inserts a new
            ' line even if a match exists.
            If dtApDetails.Rows.Count > 0 And Not IsFromAccounts Then
                Dim Amount As Double
                ' Only the first matching row is used. For example, an existing DebitAmount of 100
                ' and creditdebitAmount "25.50" give 125.5, which is converted back to US decimal
                ' text before being passed on.
                Amount = gf_ConvertUSNumToGlobalDecimal(creditdebitAmount)
                Amount = Amount + dtApDetails.Rows(0).Item("DebitAmount")
                Dim ID As String = String.Empty
                ID = dtApDetails.Rows(0).Item("ApTransactionID").ToString
                Dim DbtAmt = gf_ConvertNumToUSDecimal(Amount.ToString)
                clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, trnsactionType, CheckNumber, payeeType, payeeId, isCleared, debitAccountID, creditAccountID, transMemo, DbtAmt, classID, HasTe)
                ' The combined amount goes to UpdateAPTransactionDetails instead of adding a
                ' second line.
                clsAPTransactionDetail.UpdateAPTransactionDetails(False, VendorBillID)
            Else
                ' The caller's amount and the insert options (credit side, vendor bill, account
                ' line) are passed straight through.
                clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, trnsactionType, CheckNumber, payeeType, payeeId, isCleared, debitAccountID, creditAccountID, transMemo, creditdebitAmount, classID, HasTe)
                clsAPTransactionDetail.InsertApTransactionDetails(IsCredit, AddVendorBill, VendorBillID, AccountLineID, AccountLineIDType)

            End If


        End Sub

        ''' <summary>
        ''' An ExpenseEntry is built from the Employee, Expense and Project rows and two settings,
        ''' its charge amount is computed, and it is handed to clsAPTransactionDetail. That object
        ''' must already exist, for instance from InsertCheckDetailsIntoAPTransactionDetails. Errors
        ''' are logged and rethrown.
        ''' </summary>
        Sub InsertExpenseEntryForItem(ByVal EmployeeID As String, ByVal ProjectID As String, ByVal ExpID As String, ByVal ELDescription As String, ByVal ELCost As String, ByVal ELBillable As Int16, ByVal ELDate As String, ByVal ELUnits As String, ByVal isSub As Short, ByVal DatePaid As String, ByVal ExpenseAccountID As String, ByVal ClassID As String, Optional ByVal CalledFromCC As Boolean = False)
            Try

                Dim nELCost As Decimal
                Dim pTax1Rate As Double
                Dim pTax2Rate As Double
                Dim pTax3Rate As Double
                ' Jet maps to the MSAccess database type, and every other provider maps to SQL.
                Dim expenseLogDataBaseType As DataBaseType = If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", DataBaseType.MSAccess, DataBaseType.SQL)
                Dim ExpenseEntryData As New ExpenseEntry(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), expenseLogDataBaseType)
                Dim ll_AutoPostEmpApp As Boolean
                Dim ll_AutoPostEmpEL As Boolean

                ExpenseEntryData.EmployeeID = EmployeeID
                ExpenseEntryData.EmployeeTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "Select * FROM Employee WHERE EmployeeID='" & SqlText(EmployeeID) & "'", True)
                ExpenseEntryData.ProjectID = ProjectID
                ExpenseEntryData.ExpenseID = ExpID
                ExpenseEntryData.Description = ELDescription
                ExpenseEntryData.ELCost = ELCost
                ExpenseEntryData.ExpenseTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "Select * FROM Expense WHERE ExpID='" & SqlText(ExpID) & "'", True)
                ' Rows(0) requires a matching Expense row. An unknown ExpID throws here, and the
                ' error is logged and rethrown.
                ExpenseEntryData.Markup = ExpenseEntryData.ExpenseTable.Rows(0)("ExpMarkup")
                ExpenseEntryData.Billable = ELBillable
                ExpenseEntryData.Tax1 = ExpenseEntryData.ExpenseTable.Rows(0)("Tax1_Rate")
                ExpenseEntryData.Tax2 = ExpenseEntryData.ExpenseTable.Rows(0)("Tax2_Rate")
                ExpenseEntryData.Tax3 = ExpenseEntryData.ExpenseTable.Rows(0)("Tax3_Rate")
                ExpenseEntryData.PurchaseTaxRate = ExpenseEntryData.ExpenseTable.Rows(0)("PurchaseTaxRate")
                Dim TaxableAmount As Decimal
                ' Cost times units is treated as tax-inclusive when a purchase tax rate exists.
                ' With cost 10, units 3 and rate 20, 30 / 1.2 = 25. The result is then rounded to
                ' gs_DecimalPlaces, away from zero.
                If ExpenseEntryData.PurchaseTaxRate > 0 Then
                    TaxableAmount = CType(CType(ELCost, Double) * CType(ELUnits, Double), Decimal) / (1 + ExpenseEntryData.PurchaseTaxRate / 100)
                Else
                    TaxableAmount = CType(ELCost, Double) * CType(ELUnits, Double)
                End If
                TaxableAmount = Math.Round(TaxableAmount, gs_DecimalPlaces, MidpointRounding.AwayFromZero)

                ' Markup is applied after that rounding, so a markup of 10 turns 25 into 27.5.
                If ExpenseEntryData.Markup > 0 Then
                    TaxableAmount = CType(TaxableAmount, Double) * (1 + ExpenseEntryData.Markup / 100)
                End If
                ' Zero rates leave the Double at 0, so absent taxes add nothing. The three rates
                ' are summed, not compounded.
                If ExpenseEntryData.Tax1 <> 0 Then pTax1Rate = ExpenseEntryData.Tax1 / 100
                If ExpenseEntryData.Tax2 <> 0 Then pTax2Rate = ExpenseEntryData.Tax2 / 100
                If ExpenseEntryData.Tax3 <> 0 Then pTax3Rate = ExpenseEntryData.Tax3 / 100

                ' Continuing the example with taxes of 5 and 5, 27.5 × 1.1 gives 30.25 when
                ' gs_DecimalPlaces is 2, rounded away from zero.
                nELCost = Math.Round(CType(TaxableAmount, Double) * (1 + (pTax1Rate + pTax2Rate + pTax3Rate)), gs_DecimalPlaces, MidpointRounding.AwayFromZero)
                ExpenseEntryData.ELChargrAmt = CType(nELCost, Double)
                ExpenseEntryData.ELBilled = "N"
                ExpenseEntryData.ELDate = ELDate
                ExpenseEntryData.Units = ELUnits
                ExpenseEntryData.Memo = ""
                ExpenseEntryData.ExpenseLogTaxFlag = -1
                ' When CalledFromCC is set, Reimbursable and ELPaid are both 0; otherwise both are
                ' -1.
                If Not CalledFromCC Then
                    ExpenseEntryData.Reimbursable = -1
                    ExpenseEntryData.ELPaid = -1
                Else
                    ExpenseEntryData.Reimbursable = 0
                    ExpenseEntryData.ELPaid = 0
                End If
                ExpenseEntryData.IsSub = isSub

                ' If either setting is true, the entry is stored with approval status 2 and posted
                ' -1. Both settings are read with a default of "0".
                ll_AutoPostEmpApp = CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMEMP_AUTO_APPROVE_EL_EMP", "0", False, "", False))
                ll_AutoPostEmpEL = CBool(gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "FRMEXPLOG_AUTOPOST", "0", False, "", False))
                If ll_AutoPostEmpApp = True Or ll_AutoPostEmpEL = True Then
                    ExpenseEntryData.ApprovalStatus = 2
                    ExpenseEntryData.ELPosted = -1
                Else
                    ExpenseEntryData.ApprovalStatus = 0
                    ExpenseEntryData.ELPosted = 0
                End If
                ExpenseEntryData.DatePaid = DatePaid

                ExpenseEntryData.Other1 = ExpenseEntryData.ExpenseTable.Rows(0)("Other1").ToString
                ExpenseEntryData.Other2 = ExpenseEntryData.ExpenseTable.Rows(0)("Other2").ToString
                ExpenseEntryData.Other3 = ExpenseEntryData.ExpenseTable.Rows(0)("Other3").ToString
                ExpenseEntryData.Other4 = ExpenseEntryData.ExpenseTable.Rows(0)("Other4").ToString
                ExpenseEntryData.Other5 = ExpenseEntryData.ExpenseTable.Rows(0)("Other5").ToString
                ExpenseEntryData.Other6 = ExpenseEntryData.ExpenseTable.Rows(0)("Other6").ToString
                ExpenseEntryData.CreatedOn = System.TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                ExpenseEntryData.ProjectTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), "Select * FROM Project WHERE ProjectID='" & SqlText(ProjectID) & "'", True)
                ' ExpPartofContract other than "0" gives ELXtra 0, and "0" gives -1. Rows(0)
                ' requires the Project row to exist.
                If (ExpenseEntryData.ProjectTable.Rows(0)("ExpPartofContract") & "") <> "0" Then
                    ExpenseEntryData.ELXtra = 0
                Else
                    ExpenseEntryData.ELXtra = -1
                End If
                ExpenseEntryData.ELExpenseAccountID = ExpenseAccountID
                ExpenseEntryData.ClassID = ClassID
                ' This ties the expense entry to the transaction created for this check.
                ExpenseEntryData.APTransactionID = APTransactionID

                clsAPTransactionDetail.InsertAPItemIntoExpenseLog(ExpenseEntryData)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try

        End Sub

    End Class

#End Region

End Module
