' Moves the page's system and tax default accounts from their saved IDs to newly chosen ones,
' asking for confirmation before each change. Each account has two hidden fields (the saved
' default and the chosen value) and a text box. A change is pending when the two hidden values
' differ and the text box is not empty. Both apply methods check their accounts in a fixed order
' and share state across calls through Session("bMsgShown") and the page's bCancel field, so each
' call raises at most one prompt and applies at most one change. An accepted change goes through
' fpSetSystemDefaultAccount and is then recorded in saved settings, in a module or session
' variable, and in the AccountMapping row for its type.
Imports System.Data.OleDb
Imports System.Web
Imports WS_TimeLock
Partial Public Class GlobalSettings
    Inherits BasePage

    ''' <summary>
    ''' Checks, in order, Accounts Receivable, Accounts Payable, Un-Deposited Funds, Income, Expense
    ''' and Retainer And Liability. For a pending change, a False bMsgShown raises the prompt and
    ''' ends the call. If bMsgShown is set and bCancel is TriState.False, the change is applied and
    ''' bMsgShown returns to False, so the next pending account prompts in the same call. Example:
    ''' receivable and payable are both pending, with bMsgShown set and bCancel False on entry.
    ''' Receivable is applied, then the payable prompt is raised and the method exits.
    ''' </summary>
    Private Sub fp_ApplySystemAccounts()
        ' Template shared by every account below. #1 takes the label, #2 the saved ID and #3 the
        ' new ID, replaced in that order. The \n is a backslash and an n in a VB string, not a
        ' line break, and it reaches Confirm as written.
        Dim cMsg As String = "You have changed default account for '#1'. All the current transactions using '#2' will be set to '#3' \n Are you sure you want to continue?"
        'Get Old Value
        'Get New Value
        'Compare
        'If Changed then show confirmation
        If hdnDefaultAccountReceivable.Value <> hdnAccountReceivable.Value AndAlso txtAccountReceivable.Text <> "" Then
            ' Session values are Objects, so this comparison is late-bound. A missing bMsgShown
            ' entry (Nothing) compares equal to False and leads to the prompt.
            If HttpContext.Current.Session("bMsgShown") = False Then
                ' Example: a saved 1200 and a chosen 1250 give "...for 'Accounts Receivable'. All
                ' the current transactions using '1200' will be set to '1250'...".
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Accounts Receivable").Replace("#2", hdnDefaultAccountReceivable.Value).Replace("#3", hdnAccountReceivable.Value)
                ' The hidden field name hdnSystemAccounts identifies this group of accounts. The
                ' tax method passes hdnTaxAccounts instead.
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                ' bCancel stays at TriState.True after prompting. A later call that finds
                ' bMsgShown set while bCancel is still TriState.True takes the exit branch and
                ' changes nothing.
                bCancel = TriState.True
                ' Leaving here keeps every later account untouched, so only one prompt is
                ' outstanding at a time.
                Exit Sub
            Else
                ' Only TriState.False applies the change. TriState.UseDefault takes neither
                ' branch, leaves bMsgShown as it is and falls through to the next account.
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultAccountReceivable.Value, hdnAccountReceivable.Value) = True Then
                        ' Reached only when fpSetSystemDefaultAccount returned True. Copying the
                        ' new ID into the saved-default field makes the pair equal, so this
                        ' account is no longer pending on later calls. After a failure the pair
                        ' still differs and the account stays pending.
                        hdnDefaultAccountReceivable.Value = hdnAccountReceivable.Value
                        ' Saves the new ID under its settings key. The session connection is cast
                        ' to OleDbConnection here but passed uncast to gf_ExecuteQuery.
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSRECEIVABLE", hdnAccountReceivable.Value)
                        ' Must be set before the mapping update, because the query below reads the
                        ' ID from this module variable rather than from the hidden field.
                        mdlGProc.cARAccount = hdnAccountReceivable.Value
                        ' SplitAccount stores the text box as shown, and AccountName strips the
                        ' "ID . " prefix from it. Example: ID 1200 and text "1200 . Trade Debtors"
                        ' give AccountName "Trade Debtors". Text without that prefix lands
                        ' unchanged in both columns.
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cARAccount) & "',SplitAccount='" & fpSqlText(txtAccountReceivable.Text) & "',AccountName='" & fpSqlText(txtAccountReceivable.Text.Replace(mdlGProc.cARAccount & " . ", "")) & "'  WHERE MapTypeID='ACCOUNTS_RECEIVABLE'")
                    End If
                    ' Reset whether or not the update succeeded, so the next pending account in
                    ' this call raises its own prompt instead of being applied without one.
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    ' bCancel is still TriState.True here. This account is left as is, and the
                    ' remaining accounts are not checked in this call.
                    Exit Sub
                End If
            End If
        End If
        ' Same steps for Accounts Payable, mapped to ACCOUNTS_PAYABLE. This block is reached only
        ' when the receivable block neither prompted nor took its exit branch.
        If hdnDefaultAccountsPayable.Value <> hdnAccountsPayable.Value AndAlso txtAccountsPayable.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Accounts Payable").Replace("#2", hdnDefaultAccountsPayable.Value).Replace("#3", hdnAccountsPayable.Value)
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultAccountsPayable.Value, hdnAccountsPayable.Value) = True Then
                        ' Marks payable as no longer pending. This works the same way as the
                        ' receivable block.
                        hdnDefaultAccountsPayable.Value = hdnAccountsPayable.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE", hdnAccountsPayable.Value)
                        ' Set before the query, which reads the ID from mdlGProc.cAPAccount.
                        mdlGProc.cAPAccount = hdnAccountsPayable.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cAPAccount) & "',SplitAccount='" & fpSqlText(txtAccountsPayable.Text) & "',AccountName='" & fpSqlText(txtAccountsPayable.Text.Replace(mdlGProc.cAPAccount & " . ", "")) & "'  WHERE MapTypeID='ACCOUNTS_PAYABLE'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        ' Same steps for Un-Deposited Funds. The new ID goes into mdlGProc.cUnDepositedFundAccount
        ' before the UNDEPOSITED_FUNDS mapping is rewritten from it.
        If hdnDefaultUndepositedFunds.Value <> hdnUndepositedFunds.Value AndAlso txtUndepositedFunds.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Un-Deposited Funds").Replace("#2", hdnDefaultUndepositedFunds.Value).Replace("#3", hdnUndepositedFunds.Value)
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultUndepositedFunds.Value, hdnUndepositedFunds.Value) = True Then
                        hdnDefaultUndepositedFunds.Value = hdnUndepositedFunds.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS", hdnUndepositedFunds.Value)
                        mdlGProc.cUnDepositedFundAccount = hdnUndepositedFunds.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cUnDepositedFundAccount) & "',SplitAccount='" & fpSqlText(txtUndepositedFunds.Text) & "',AccountName='" & fpSqlText(txtUndepositedFunds.Text.Replace(mdlGProc.cUnDepositedFundAccount & " . ", "")) & "'  WHERE MapTypeID='UNDEPOSITED_FUNDS'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        ' Same steps for the income account, stored in mdlGProc.cDefaultIncomeAccount and mapped
        ' to INCOME_ACCOUNT.
        If hdnDefaultIncomeAccount.Value <> hdnIncomeAccount.Value AndAlso txtIncomeAccount.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Income Account").Replace("#2", hdnDefaultIncomeAccount.Value).Replace("#3", hdnIncomeAccount.Value)
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultIncomeAccount.Value, hdnIncomeAccount.Value) = True Then
                        hdnDefaultIncomeAccount.Value = hdnIncomeAccount.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_INCOMEACCOUNT", hdnIncomeAccount.Value)
                        mdlGProc.cDefaultIncomeAccount = hdnIncomeAccount.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cDefaultIncomeAccount) & "',SplitAccount='" & fpSqlText(txtIncomeAccount.Text) & "',AccountName='" & fpSqlText(txtIncomeAccount.Text.Replace(mdlGProc.cDefaultIncomeAccount & " . ", "")) & "'  WHERE MapTypeID='INCOME_ACCOUNT'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        ' Same steps for the expense account, stored in mdlGProc.cDefaultExpenseAccount and mapped
        ' to EXPENSE_ACCOUNT.
        If hdnDefaultExpenseAccount.Value <> hdnExpenseAccount.Value AndAlso txtExpenseAccount.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Expense Account").Replace("#2", hdnDefaultExpenseAccount.Value).Replace("#3", hdnExpenseAccount.Value)
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultExpenseAccount.Value, hdnExpenseAccount.Value) = True Then
                        hdnDefaultExpenseAccount.Value = hdnExpenseAccount.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_EXPENSEACCOUNT", hdnExpenseAccount.Value)
                        mdlGProc.cDefaultExpenseAccount = hdnExpenseAccount.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cDefaultExpenseAccount) & "',SplitAccount='" & fpSqlText(txtExpenseAccount.Text) & "',AccountName='" & fpSqlText(txtExpenseAccount.Text.Replace(mdlGProc.cDefaultExpenseAccount & " . ", "")) & "'  WHERE MapTypeID='EXPENSE_ACCOUNT'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        ' Retainer And Liability is checked last. It maps to CUSTOMER_DEPOSITS_RETAINERS, whose
        ' name differs from both its label and its settings key.
        If hdnDefaultRnLAccount.Value <> hdnRnLAccount.Value AndAlso txtRnLAccount.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Retainer And Liability").Replace("#2", hdnDefaultRnLAccount.Value).Replace("#3", hdnRnLAccount.Value)
                Confirm(cConfirMsgString, "hdnSystemAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultRnLAccount.Value, hdnRnLAccount.Value) = True Then
                        hdnDefaultRnLAccount.Value = hdnRnLAccount.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_RETAINERANDLIABILITYACCOUNT", hdnRnLAccount.Value)
                        mdlGProc.cDefaultRetainerLiabilityAccount = hdnRnLAccount.Value
                        ' Unlike the other system accounts, this ID is also copied into the
                        ' session, alongside the module variable.
                        HttpContext.Current.Session("cDefaultRetainerLiabilityAccount") = mdlGProc.cDefaultRetainerLiabilityAccount
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cDefaultRetainerLiabilityAccount) & "',SplitAccount='" & fpSqlText(txtRnLAccount.Text) & "',AccountName='" & fpSqlText(txtRnLAccount.Text.Replace(mdlGProc.cDefaultRetainerLiabilityAccount & " . ", "")) & "'  WHERE MapTypeID='CUSTOMER_DEPOSITS_RETAINERS'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the main service, main expense, service and expense tax-payable defaults. It uses
    ''' the same prompt-and-apply steps and the same bMsgShown and bCancel state as
    ''' fp_ApplySystemAccounts, but passes hdnTaxAccounts to Confirm. Three of the four keep the new
    ''' ID in the session rather than in mdlGProc.
    ''' </summary>
    Private Sub fp_ApplyTaxAccounts()
        Dim cMsg As String = "You have changed default account for '#1'. All the current transactions using '#2' will be set to '#3' \n Are you sure you want to continue?"
        'Get Old Value
        'Get New Value
        'Compare
        'If Changed then show confirmation
        If hdnDefaultMainServiceTP.Value <> hdnMainServiceTP.Value AndAlso txtMainServiceTP.Text <> "" Then
            ' A missing bMsgShown entry counts as False here too and leads to the prompt.
            If HttpContext.Current.Session("bMsgShown") = False Then
                ' Example: a saved 2300 and a chosen 2310 give "...for 'Main Service Tax Payable'.
                ' All the current transactions using '2300' will be set to '2310'...".
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Main Service Tax Payable").Replace("#2", hdnDefaultMainServiceTP.Value).Replace("#3", hdnMainServiceTP.Value)
                Confirm(cConfirMsgString, "hdnTaxAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultMainServiceTP.Value, hdnMainServiceTP.Value) = True Then
                        hdnDefaultMainServiceTP.Value = hdnMainServiceTP.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_MSTP", hdnMainServiceTP.Value)
                        ' The main service tax ID is kept only in
                        ' Session("cMainServiceTaxAccount"). The query reads it back from there,
                        ' so it must be stored before the string is built.
                        HttpContext.Current.Session("cMainServiceTaxAccount") = hdnMainServiceTP.Value
                        ' The session value is an Object. fpSqlText accepts it directly, and the &
                        ' concatenation turns it into text for the prefix strip.
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(HttpContext.Current.Session("cMainServiceTaxAccount")) & "',SplitAccount='" & fpSqlText(txtMainServiceTP.Text) & "',AccountName='" & fpSqlText(txtMainServiceTP.Text.Replace(HttpContext.Current.Session("cMainServiceTaxAccount") & " . ", "")) & "'  WHERE MapTypeID='MAIN_SERVICETAX_PAYABLE'")
                    End If
                    ' Reset after any outcome, so the next pending tax account prompts separately.
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        If hdnDefaultMaineExpenseTP.Value <> hdnMaineExpenseTP.Value AndAlso txtMaineExpenseTP.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Main Expense Tax Payable").Replace("#2", hdnDefaultMaineExpenseTP.Value).Replace("#3", hdnMaineExpenseTP.Value)
                Confirm(cConfirMsgString, "hdnTaxAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultMaineExpenseTP.Value, hdnMaineExpenseTP.Value) = True Then
                        hdnDefaultMaineExpenseTP.Value = hdnMaineExpenseTP.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_METP", hdnMaineExpenseTP.Value)
                        ' Main expense tax is the only tax account kept in mdlGProc instead of the
                        ' session.
                        mdlGProc.cMainExpenseTaxAccount = hdnMaineExpenseTP.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(mdlGProc.cMainExpenseTaxAccount) & "',SplitAccount='" & fpSqlText(txtMaineExpenseTP.Text) & "',AccountName='" & fpSqlText(txtMaineExpenseTP.Text.Replace(mdlGProc.cMainExpenseTaxAccount & " . ", "")) & "'  WHERE MapTypeID='MAIN_EXPENSETAX_PAYABLE'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        If hdnDefaultServiceTP.Value <> hdnServiceTP.Value AndAlso txtServiceTP.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Service Tax Payable").Replace("#2", hdnDefaultServiceTP.Value).Replace("#3", hdnServiceTP.Value)
                Confirm(cConfirMsgString, "hdnTaxAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultServiceTP.Value, hdnServiceTP.Value) = True Then
                        hdnDefaultServiceTP.Value = hdnServiceTP.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_STP", hdnServiceTP.Value)
                        ' Kept in Session("cServiceTaxAccount") and read back from there by the
                        ' mapping query.
                        HttpContext.Current.Session("cServiceTaxAccount") = hdnServiceTP.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(HttpContext.Current.Session("cServiceTaxAccount")) & "',SplitAccount='" & fpSqlText(txtServiceTP.Text) & "',AccountName='" & fpSqlText(txtServiceTP.Text.Replace(HttpContext.Current.Session("cServiceTaxAccount") & " . ", "")) & "'  WHERE MapTypeID='SERVICETAX_PAYABLE'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
        If hdnDefaultExpenseTP.Value <> hdnExpenseTP.Value AndAlso txtExpenseTP.Text <> "" Then
            If HttpContext.Current.Session("bMsgShown") = False Then
                Dim cConfirMsgString As String = cMsg.Replace("#1", "Expense Tax Payable").Replace("#2", hdnDefaultExpenseTP.Value).Replace("#3", hdnExpenseTP.Value)
                Confirm(cConfirMsgString, "hdnTaxAccounts", "Confirm", "Ok", "Cancel", "false")
                bCancel = TriState.True
                Exit Sub
            Else
                If bCancel = TriState.False Then
                    'If Yes, then update
                    If fpSetSystemDefaultAccount(hdnDefaultExpenseTP.Value, hdnExpenseTP.Value) = True Then
                        hdnDefaultExpenseTP.Value = hdnExpenseTP.Value
                        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_TAX_ETP", hdnExpenseTP.Value)
                        ' Kept in Session("cExpenseTaxAccount") and read back from there by the
                        ' mapping query.
                        HttpContext.Current.Session("cExpenseTaxAccount") = hdnExpenseTP.Value
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountMapping SET AccountID='" & fpSqlText(HttpContext.Current.Session("cExpenseTaxAccount")) & "',SplitAccount='" & fpSqlText(txtExpenseTP.Text) & "',AccountName='" & fpSqlText(txtExpenseTP.Text.Replace(HttpContext.Current.Session("cExpenseTaxAccount") & " . ", "")) & "'  WHERE MapTypeID='EXPENSETAX_PAYABLE'")
                    End If
                    HttpContext.Current.Session("bMsgShown") = False
                ElseIf bCancel = TriState.True Then
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the system role from pCurrentAccountID to pNewAccountiD. ff_changeCOA receives the new
    ''' ID first, then the current ID and True. Its result is converted with CBool, and only a True
    ''' result leads to the flag changes. The return value depends on ff_changeCOA alone, because
    ''' the results of the two updates are not checked.
    ''' </summary>
    Function fpSetSystemDefaultAccount(pCurrentAccountID As String, pNewAccountiD As String) As Boolean
        Dim bOK As Boolean = CBool(ff_changeCOA(pNewAccountiD, pCurrentAccountID, True))
        If bOK Then
            ' Clears the flag on the old account before setting it on the new one. Every caller
            ' here invokes this only when the two IDs differ.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountList SET IsSystemType = 0 WHERE AccountID = '" & fpSqlText(pCurrentAccountID) & "';")
            ' -1 is the integer value of VB True, the form in which the flag is written here.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE AccountList SET IsSystemType = -1 WHERE AccountID = '" & fpSqlText(pNewAccountiD) & "';")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns a value into text for a single-quoted SQL literal by doubling each quote. Example:
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function fpSqlText(pValue As Object) As String
        ' CStr of an Object that is Nothing gives Nothing, and the next line turns that into an
        ' empty string. A value CStr cannot convert throws here.
        Dim cText As String = CStr(pValue)
        If cText Is Nothing Then Return ""
        Return cText.Replace("'", "''")
    End Function
End Class
