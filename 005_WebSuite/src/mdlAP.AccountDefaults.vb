' Builds the account lists used by drop-downs and grids, loads the session's default account
' numbers, and offers thin wrappers over the shared accounting library for AR and AP postings.
' Account queries read the current session's "cnGlobal" connection and embed parameters only after
' doubling any single quotes. Default loading works in two layers: gp_LoadAccountDefaults fills
' the "cc" session keys from the AccountMapping table or fixed fallbacks, then calls
' gp_SetDefaultAccounts. That method copies the "cc" keys into the "c" keys that screens read and
' overrides them with non-empty BQSTable parameters. The wrappers each create, call and dispose
' one accounting object.
Imports System.Data.OleDb
Imports System.Data.DataTable
Imports System.Web

Partial Public Module mdlAP
    ''' <summary>
    ''' Fills a drop-down with active accounts, leaving out type 10 and, when given, the account
    ''' pAccountID. pAccountTypeID limits the list to one type. If the query returns Nothing, the
    ''' method exits and leaves the control's current items as they are.
    ''' </summary>
    Public Sub gp_fillAccountsCombo(ByRef cmb As System.Web.UI.WebControls.DropDownList, _
                               Optional ByVal pAccountTypeID As Integer = -1, _
                               Optional ByRef pAccountID As String = "", _
                               Optional ByVal lb_ExpPriorty As Boolean = False, _
                               Optional ByVal lb_IncomePriority As Boolean = False)

        Dim dt As DataTable
        Dim ls_sql As String = "SELECT AccountName,AccountID,AccountID + ' . ' + AccountName AS Account,AccountTypeName As [Account Type] "
        ls_sql = ls_sql & "FROM AccountList "
        ls_sql = ls_sql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ls_sql = ls_sql & " WHERE IsInActive=0"
        ls_sql = ls_sql & " AND  AccountList.AccountTypeID<>10"
        If pAccountID <> "" Then
            ' Doubling the quote keeps an ID such as O'Neil from ending the SQL literal early.
            ls_sql = ls_sql & " AND AccountID <> '" & Replace(pAccountID, "'", "''") & "'"
        End If
        If pAccountTypeID <> -1 Then
            ls_sql = ls_sql & " AND AccountList.AccountTypeID = " & pAccountTypeID
            ' This exclusion applies only in this method; gf_GetAccountsTable has no such extra
            ' filter for type 12.
            If pAccountTypeID = 12 Then ls_sql = ls_sql & " AND AccountList.AccountID <> '12010'"
        End If
       
        'Insert order by clause
        ls_sql = ls_sql & " ORDER BY "
        ' The ORDER BY text comes from gf_SetAccountOrderBy. Only the expense flag is passed to
        ' it.
        ls_sql = ls_sql & gf_SetAccountOrderBy(lb_ExpPriorty)

        ls_sql = ls_sql & ";"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_sql, True)
        If dt Is Nothing Then Exit Sub
        Dim dr As DataRow
        For Each dr In dt.Rows
            ' Adds the type name to the visible text, so account "Cash" of type "Bank" is shown as
            ' "Cash | Bank". The separate Account column is not used for display.
            dr("AccountName") = dr("AccountName").ToString() + " | " + dr("Account Type").ToString()
        Next

        ' Puts an all-null row at index 0 so the list opens on a blank choice rather than the
        ' first real account.
        dt.Rows.InsertAt(dt.NewRow, 0)
        ' Clearing the source first means a control that was bound before is rebound from the new
        ' table.
        cmb.DataSource = Nothing
        cmb.DataSource = dt
        ' The item's value is the bare AccountID, while its text is the combined name and type
        ' built above.
        cmb.DataValueField = "AccountID"
        cmb.DataTextField = "AccountName"
        cmb.DataBind()
    End Sub

    ''' <summary>
    ''' Runs the same query as gp_fillAccountsCombo and returns the table instead of binding it. It
    ''' has the same name and type suffix and the same blank first row. It returns Nothing when the
    ''' query fails.
    ''' </summary>
    Public Function gf_GetAccountsTable(Optional ByVal pAccountTypeID As Integer = -1, _
                               Optional ByRef pAccountID As String = "", _
                               Optional ByVal lb_ExpPriorty As Boolean = False, _
                               Optional ByVal lb_IncomePriority As Boolean = False) As DataTable

        Dim dt As DataTable
        Dim ls_sql As String = "SELECT AccountName,AccountID,AccountID + ' . ' + AccountName AS Account,AccountTypeName As [Account Type] "
        ls_sql = ls_sql & "FROM AccountList "
        ls_sql = ls_sql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ls_sql = ls_sql & " WHERE IsInActive=0"
        ls_sql = ls_sql & " AND  AccountList.AccountTypeID<>10"
        If pAccountID <> "" Then
            ls_sql = ls_sql & " AND AccountID <> '" & Replace(pAccountID, "'", "''") & "'"
        End If
        If pAccountTypeID <> -1 Then
            ls_sql = ls_sql & " AND AccountList.AccountTypeID = " & pAccountTypeID
        End If

        'Insert order by clause
        ls_sql = ls_sql & " ORDER BY "
        ls_sql = ls_sql & gf_SetAccountOrderBy(lb_ExpPriorty)

        ls_sql = ls_sql & ";"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_sql, True)
        Dim dr As DataRow
        ' Rows are only changed when a table came back, so callers must check for Nothing.
        If Not dt Is Nothing Then
            For Each dr In dt.Rows
                dr("AccountName") = dr("AccountName").ToString() + " | " + dr("Account Type").ToString()
            Next

            dt.Rows.InsertAt(dt.NewRow, 0)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Must run before gp_SetDefaultAccounts can do anything useful, since that method reads the
    ''' "cc" session keys written here. It calls gp_SetDefaultAccounts itself at the end.
    ''' </summary>
    Public Sub gp_LoadAccountDefaults()
        '**********************************************************
        '   Purpose :   This Function load default values to 
        '               AP System COntrol from AccountMapping
        '               Table.
        '   Inputs  :   [None]
        '   Returns :   Nothing
        '**********************************************************

        Try
            ' Each call returns "" when no mapping row exists or the lookup fails. The blank
            ' checks below catch that case.
            ccAPAccount = gf_GetDefaultAccountMapping("ACCOUNTS_PAYABLE")
            ccARAccount = gf_GetDefaultAccountMapping("ACCOUNTS_RECEIVABLE")
            ccUnDepositedFundAccount = gf_GetDefaultAccountMapping("UNDEPOSITED_FUNDS")
            ccDefaultIncomeAccount = gf_GetDefaultAccountMapping("INCOME_ACCOUNT")
            ccDefaultExpenseAccount = gf_GetDefaultAccountMapping("EXPENSE_ACCOUNT")

            'Set All Default Accounts if Blank
            If ccAPAccount = "" Then
                ccAPAccount = "20000"
            End If
            If ccARAccount = "" Then
                ccARAccount = "11000"
            End If
            If ccUnDepositedFundAccount = "" Then
                ccUnDepositedFundAccount = "12000"
            End If
            If ccDefaultIncomeAccount = "" Then
                ccDefaultIncomeAccount = "40000"
            End If
            If ccDefaultExpenseAccount = "" Then
                ccDefaultExpenseAccount = "60001"
            End If

            ' This account is not read from AccountMapping. It only gets its fallback when the
            ' module field is still empty.
            If ccDefaultRetainerLiabilityAccount = "" Then
                ccDefaultRetainerLiabilityAccount = "2200"
            End If

            HttpContext.Current.Session("ccAPAccount") = ccAPAccount
            HttpContext.Current.Session("ccARAccount") = ccARAccount
            HttpContext.Current.Session("ccUnDepositedFundAccount") = ccUnDepositedFundAccount
            HttpContext.Current.Session("ccDefaultIncomeAccount") = ccDefaultIncomeAccount
            HttpContext.Current.Session("ccDefaultExpenseAccount") = ccDefaultExpenseAccount
            HttpContext.Current.Session("ccDefaultRetainerLiabilityAccount") = ccDefaultRetainerLiabilityAccount
            ' The four tax accounts are always set to fixed values here. They can only be changed
            ' later through the BQSTable parameters in gp_SetDefaultAccounts.
            HttpContext.Current.Session("ccMainServiceTaxAccount") = "25100"
            HttpContext.Current.Session("ccMainExpenseTaxAccount") = "25200"
            HttpContext.Current.Session("ccServiceTaxAccount") = "25300"
            HttpContext.Current.Session("ccExpenseTaxAccount") = "25400"
            gp_SetDefaultAccounts()
        Catch ex As Exception
            ' Errors are logged and swallowed. Keys written before the failure stay set, and
            ' gp_SetDefaultAccounts is skipped.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each "cc" default into the matching "c" working key, then overrides it with any
    ''' BQSTable parameter that has a value. For example, if "cAPAccount" starts as 20000 and
    ''' AP_SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE holds 21000, screens see 21000.
    ''' </summary>
    Public Sub gp_SetDefaultAccounts()
        '************************************************************
        '   Purpose     :   This Function Set Default Accounts For
        '                   Input - Output Screens
        '   Input       :   
        '   Ouptut      :   Nothing
        '************************************************************
        HttpContext.Current.Session("cAPAccount") = HttpContext.Current.Session("ccAPAccount")
        HttpContext.Current.Session("cARAccount") = HttpContext.Current.Session("ccARAccount")
        HttpContext.Current.Session("cUnDepositedFundAccount") = HttpContext.Current.Session("ccUnDepositedFundAccount")
        HttpContext.Current.Session("cDefaultIncomeAccount") = HttpContext.Current.Session("ccDefaultIncomeAccount")
        HttpContext.Current.Session("cDefaultExpenseAccount") = HttpContext.Current.Session("ccDefaultExpenseAccount")
        HttpContext.Current.Session("cDefaultRetainerLiabilityAccount") = HttpContext.Current.Session("ccDefaultRetainerLiabilityAccount")
        HttpContext.Current.Session("cMainServiceTaxAccount") = HttpContext.Current.Session("ccMainServiceTaxAccount")
        HttpContext.Current.Session("cMainExpenseTaxAccount") = HttpContext.Current.Session("ccMainExpenseTaxAccount")
        HttpContext.Current.Session("cServiceTaxAccount") = HttpContext.Current.Session("ccServiceTaxAccount")
        HttpContext.Current.Session("cExpenseTaxAccount") = HttpContext.Current.Session("ccExpenseTaxAccount")
        ' The income account for invoices without items starts as the general income default. It
        ' only differs when its own parameter is set.
        HttpContext.Current.Session("cDefaultIncomeWithOutItemsAccount") = HttpContext.Current.Session("ccDefaultIncomeAccount")
        ' The class ID is reset on every call, so a class set by an earlier call does not carry
        ' over when GENERAL_PROJECT_CLASS is missing or empty.
        cDefaultClassID = String.Empty

        Dim dt As DataTable
        Dim ls_SQL As String
        Dim lnCount As Integer
        ls_SQL = "SELECT ParamName, ParamValue FROM BQSTable WHERE "
        ls_SQL = ls_SQL & "(ParamName = 'AP_SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_ACCOUNTSRECEIVABLE') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_INCOMEACCOUNT') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_EXPENSEACCOUNT') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_RETAINERANDLIABILITYACCOUNT') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_TAX_MSTP') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_TAX_METP') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_TAX_STP') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_SYSTEM_DEFAULT_ACC_TAX_ETP') "
        ls_SQL = ls_SQL & "OR (ParamName = 'AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_ITEMS') "
        ls_SQL = ls_SQL & "OR (ParamName = 'GENERAL_PROJECT_CLASS') "
        ls_SQL = ls_SQL & ";"
        ' If the query fails or finds no rows, the "c" keys keep the copied "cc" values.
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_SQL, True)
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Dim lsName As String
                For lnCount = 0 To dt.Rows.Count - 1
                    ' Concatenating with "" turns a DBNull value into "", so null and empty
                    ' parameters are both skipped and do not wipe out the copied default.
                    If dt.Rows(lnCount).Item("ParamValue") & "" <> "" Then
                        ' Upper-casing the name lets stored names in any letter case match the
                        ' upper-case Case labels. If a name appears twice, the later row wins.
                        lsName = dt.Rows(lnCount).Item("ParamName").ToString.ToUpper
                        Select Case lsName
                            Case "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE"
                                HttpContext.Current.Session("cAPAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSRECEIVABLE"
                                HttpContext.Current.Session("cARAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS"
                                HttpContext.Current.Session("cUnDepositedFundAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_INCOMEACCOUNT"
                                HttpContext.Current.Session("cDefaultIncomeAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_EXPENSEACCOUNT"
                                HttpContext.Current.Session("cDefaultExpenseAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_RETAINERANDLIABILITYACCOUNT"
                                HttpContext.Current.Session("cDefaultRetainerLiabilityAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_TAX_MSTP"
                                HttpContext.Current.Session("cMainServiceTaxAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_TAX_METP"
                                HttpContext.Current.Session("cMainExpenseTaxAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_TAX_STP"
                                HttpContext.Current.Session("cServiceTaxAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_SYSTEM_DEFAULT_ACC_TAX_ETP"
                                HttpContext.Current.Session("cExpenseTaxAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "AP_DEFAULT_INCOME_ACCOUNT_INVOICES_WO_ITEMS"
                                HttpContext.Current.Session("cDefaultIncomeWithOutItemsAccount") = dt.Rows(lnCount).Item("ParamValue") & ""
                            Case "GENERAL_PROJECT_CLASS"
                                cDefaultClassID = dt.Rows(lnCount).Item("ParamValue") & ""
                        End Select
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the AccountID mapped to the given MapTypeID, or "" on any error. A Nothing argument
    ''' makes Trim throw; that exception is caught, logged, and "" is returned.
    ''' </summary>
    Public Function gf_GetDefaultAccountMapping(ByVal mapTypeId As String) As String
        Try
            Dim sQuery As String = String.Empty

            ' The key is trimmed, so " INCOME_ACCOUNT " finds the same row as "INCOME_ACCOUNT".
            sQuery = "SELECT AccountID FROM AccountMapping WHERE MapTypeID='" + Replace(mapTypeId.Trim, "'", "''") + "';"
            Return gf_ExecuteQueryScalar(sQuery, HttpContext.Current.Session("cnGlobal"))
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Looks up the AP account stored on an Employee row. Only rows with IsSub = -1 match, -1 being
    ''' how a True flag is stored in these tables. It returns "" on error.
    ''' </summary>
    Public Function gf_GetAccountsPayableAssociatedWithVendor(ByVal vendorID As String) As String
        Try
            Dim sQuery As String = String.Empty

            sQuery = "SELECT APAccountID FROM Employee WHERE EmployeeID='" + Replace(vendorID.Trim, "'", "''") + "' AND IsSub=-1;"
            Return gf_ExecuteQueryScalar(sQuery, HttpContext.Current.Session("cnGlobal"))
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' True only when an active row has this exact AccountID. An inactive account, an unknown ID or
    ''' an empty scalar result all give False.
    ''' </summary>
    Public Function gf_AccountExists(ByVal pAccount As String) As Boolean
        '**************************************************************************
        '   Purpose :   This Checks If the given Account exists or not.
        '   Inputs  :   The Account Name
        '   Returns :   Boolean 
        '**************************************************************************
        Dim ls_SQL As String = "SELECT COUNT(*) FROM AccountList  WHERE AccountID ='" & Replace(pAccount, "'", "''") & "'"
        ls_SQL = ls_SQL & " AND IsInActive=0"

        ls_SQL = ls_SQL & ";"
        Dim ls_Result As String
        ls_Result = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
        ' The count comes back as text, so both "" and "0" mean no matching row.
        If ls_Result <> "" AndAlso ls_Result <> "0" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each wrapper below gets a new accounting object from fp_IntializeAccountingDll and passes
    ''' its arguments straight through. Dispose sits in Finally, so the object is released even when
    ''' the call throws. The exception itself still reaches the caller, because there is no Catch.
    ''' </summary>
    Public Sub gp_InsertPaymentsIntoAR(ByVal pTransactionID As String, _
                                       Optional ByVal pAllRecords As Boolean = False, _
                                       Optional ByVal pNoDelete As Boolean = False, _
                                       Optional ByVal pTransactionListIDs As ArrayList = Nothing, _
                                       Optional ByVal fbFromNSF As Boolean = False)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.InsertPaymentsIntoAR(pTransactionID, pAllRecords, pNoDelete, pTransactionListIDs, fbFromNSF)
        Finally
            lo.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The empty ID with pAllRecords True is how gp_OptimizeARTD asks for every invoice.
    ''' </summary>
    Public Sub gp_InsertInvoicesIntoAR(ByVal pTransactionID As String, _
                                         Optional ByVal pAllRecords As Boolean = False, _
                                         Optional ByVal pTransactionListIDs As ArrayList = Nothing)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.InsertInvoicesIntoAR(pTransactionID, pAllRecords, pTransactionListIDs)
        Finally
            lo.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the accounts receivable details: every row is removed, then written again from all
    ''' invoices and all payments.
    ''' </summary>
    Public Sub gp_OptimizeARTD()
        ' The order matters. The table is emptied first so the inserts do not add duplicates, and
        ' invoices go in before payments. If an insert throws, the deleted rows are not restored,
        ' and the error is only logged.
        Try
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM ARTransactionDetails;")
            gp_InsertInvoicesIntoAR("", True)
            gp_InsertPaymentsIntoAR("", True)
            Alert.Show("Accounts Receivable table rebuilt.", "alert", False, "MID", "Information")
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Public Sub gp_DeleteARTransactionDetail(ByVal pTransactionID As String)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            ' Nothing is passed as the library's second argument; only the transaction ID is
            ' supplied.
            lo.DeleteARTransactionDetail(pTransactionID, Nothing)
        Finally
            lo.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Passes the list of entry IDs and both flags straight through to the library. The deletion
    ''' and main-entry choices are made there, not here.
    ''' </summary>
    Public Sub gp_InsertReimbursableVB(ByVal pELID As ArrayList, _
                                       Optional ByVal IsDeletedEntry As Boolean = False, _
                                       Optional ByVal IsMainEntry As Boolean = False)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.InsertReimbursableVB(pELID, IsDeletedEntry, IsMainEntry)
        Finally
            lo.Dispose()
        End Try
    End Sub

    Public Sub gp_DeleteReimbursableVB(ByVal pVBID As String)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.DeleteReimbursableVB(pVBID)
        Finally
            lo.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The vendor accounts table is optional and is passed through as Nothing when the caller omits
    ''' it.
    ''' </summary>
    Public Sub gp_InsertVBIntoAPTables(ByVal pVBID As String, _
                                         ByVal pPayeeType As BQAccounting2017.BQAccounting.PayeeType, _
                                         Optional ByVal dtVendorAccounts As DataTable = Nothing)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.InsertVBIntoAPTables(pVBID, pPayeeType, dtVendorAccounts)
        Finally
            lo.Dispose()
        End Try
    End Sub
    Public Sub gp_DeleteVBFromAPTables(ByVal pVBID As String)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.DeleteVBFromAPTables(pVBID)
        Finally
            lo.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the single AP ID to the library's update call. Like the other wrappers, it adds no
    ''' checks and catches nothing.
    ''' </summary>
    Public Sub gp_UPDatePaymentAPID(ByVal pAPID As String)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.UPDatePaymentAPID(pAPID)
        Finally
            lo.Dispose()
        End Try
    End Sub

    Public Sub gp_UpdateReimbPayExpenses(ByVal APTransactionID As String)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.UpdateReimbPayExpenses(APTransactionID)
        Finally
            lo.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' The credit card account and the aDelete flag go to the library unchanged, together with the
    ''' entry ID list.
    ''' </summary>
    Public Sub gp_InsertCreditCardsIntoAP(ByVal pELID As ArrayList, ByVal CreditCardAccount As String, _
                                          Optional ByVal aDelete As Boolean = False)
        Dim lo As BQAccounting2017.BQAccounting.BQAccounting = fp_IntializeAccountingDll()
        Try
            lo.InsertCreditCardsIntoAP(pELID, CreditCardAccount, aDelete)
        Finally
            lo.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Sums debits and credits posted to the account in APTransactionDetails. It returns debit
    ''' minus credit for a debit-type account, and credit minus debit otherwise. With debits of 500
    ''' and credits of 200, a debit-type account gives 300 and any other gives -300.
    ''' </summary>
    Public Function gf_GetBankBalance(ByVal ls_BankAccount As String) As Double
        'set the function name = bank account debit - credit
        Dim ls_SQL As String
        ls_SQL = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE DebitAccountID='" & Replace(ls_BankAccount, "'", "''") & "'"
        Dim ls_Debit As String
        ls_Debit = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))

        ls_SQL = "SELECT SUM(CreditAmount) FROM APTransactionDetails WHERE CreditAccountID='" & Replace(ls_BankAccount, "'", "''") & "'"
        Dim ls_Credit As String

        ls_Credit = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
        Dim ls_JEDebit As String
        Dim ls_JECredit As String
        ' Each empty string becomes "0" so that CDbl below can convert it. A SUM over no matching
        ' rows yields an empty result and so counts as 0.
        If ls_JEDebit = "" Then
            ls_JEDebit = 0
        End If
        If ls_Debit = "" Then
            ls_Debit = 0
        End If
        If ls_Credit = "" Then
            ls_Credit = 0
        End If
        If ls_JECredit = "" Then
            ls_JECredit = 0
        End If

        Dim lscredDeb As String = ""

        ' The account's side comes from gf_IsCreditOrDebitAccount; any answer other than "DEBIT"
        ' takes the credit-minus-debit branch.
        If gf_IsCreditOrDebitAccount(lscredDeb, False, ls_BankAccount) = "DEBIT" Then
            Return CDbl(ls_Debit) + CDbl(ls_JEDebit) - CDbl(ls_Credit)
        Else
            Return CDbl(ls_JECredit) + CDbl(ls_Credit) - CDbl(ls_Debit)
        End If
    End Function
End Module
