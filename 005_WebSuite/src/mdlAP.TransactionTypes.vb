' Helpers for the AP module that classify a transaction into a numeric type code from the types of
' its two accounts, check that journal rows balance, gate deleting or voiding a transaction that
' has recurring schedules, and build an account title, a register pop-up script and an inactive
' check. Every function reads the current HTTP session: the "cnGlobal" connection for queries,
' plus provider, security and decimal-place settings where needed. So each must run inside a
' request that has a session. The functions do not call one another; each runs its own queries and
' returns its result to the page.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data.OleDb
Imports WebSuite.mdlGDataAccess
Imports System.Linq
Imports System.Net.Mail

Partial Public Module mdlAP


    ''' <summary>
    ''' Returns a type code (-1, 0, 2, 3, 5, 6, 7, 8, 9 or 10) chosen first by the parent account's
    ''' type and then by the child's. When savestate is False a fresh code is derived; when True the
    ''' existing x_TransactionType is mostly kept and only re-derived from the deposit amount.
    ''' Example: parent Bank, child Expense, savestate True, x_TransactionType "2", deposit "0",
    ''' IsReverse False gives -1; with IsReverse True it gives 5.
    ''' </summary>
    Public Function gf_GetTransactionType(ByVal parentAcctID As String, ByVal childAcctID As String, ByVal x_TransactionType As String, ByVal payment As String, ByVal deposit As String, Optional ByVal savestate As Boolean = False, Optional ByVal IsSplit As Boolean = False, Optional ByVal HasPayee As Boolean = False, Optional ByVal IsReverse As Boolean = False, Optional ByVal sRefNo As String = "") As Integer

        ' Each account type is looked up by AccountID, with single quotes doubled. The trailing &
        ' "" turns a missing row into "", which matches no parent Case.
        Dim sParentAcctType As String = gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID=AccountList.AccountTypeID WHERE AccountID='" & Replace(parentAcctID, "'", "''") & "'", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)) & ""
        Dim sChildAcctType As String = gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountTypeList.AccountTypeID=AccountList.AccountTypeID WHERE AccountID='" & Replace(childAcctID, "'", "''") & "'", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection)) & ""

        ' Blank amounts become "0" so the later CDbl(deposit) calls get a number. Text that is not
        ' numeric still makes CDbl throw, and nothing here catches it.
        If payment.Trim = "" Then payment = 0
        If deposit.Trim = "" Then deposit = 0

        ' A split forces the child type to "Split", which is listed with the balance-sheet types
        ' in the Bank and Credit Card branches.
        If IsSplit Then sChildAcctType = "Split"

        ' This runs after the child-type override, so a reference number only sets IsSplit and
        ' leaves the child type as looked up. It applies only when savestate is False, where it
        ' keeps those branches from returning 2.
        If sRefNo.Trim <> "" AndAlso Not savestate Then IsSplit = True

        ' Code "5" is kept whatever the accounts are. String.Concat treats a Nothing type as "" so
        ' the comparison cannot fail.
        If String.Concat(x_TransactionType, "") = "5" Then Return CInt(x_TransactionType)

        ' A parent type with no Case here, including "", falls out of the Select and the function
        ' returns the Integer default 0. When savestate is True most branches call
        ' CDbl(x_TransactionType), so it must then be numeric.
        Select Case sParentAcctType

            Case "Other Current Asset"
                ' A new entry is 3 when there is a deposit and 5 otherwise. On save, only an
                ' existing 3 is re-checked against the deposit; any other code becomes 5.
                If Not savestate Then
                    If CDbl(deposit) <> 0 Then
                        Return 3
                    Else
                        Return 5
                    End If
                Else
                    If CDbl(x_TransactionType) = 3 Then
                        If CDbl(deposit) <> 0 Then
                            Return 3
                        Else
                            Return 5
                        End If
                    Else
                        Return 5
                    End If
                End If

            Case "Other Current Liability", "Fixed Asset", "Other Asset", "Long Term Liability", "Equity"
                Return 5

            ' Under a Bank parent, 3 marks a non-zero deposit and 0 its absence, in every child
            ' branch except Non-Posting.
            Case "Bank"

                Select Case sChildAcctType

                    Case "Bank", "Other Current Asset", "Other Current Liability", "Fixed Asset", "Other Asset", "Credit Card", "Long Term Liability", "Equity", "Split"

                        If Not savestate Then
                            ' Code 2 is chosen only for a new entry that is neither a split nor
                            ' has a payee. Otherwise the deposit decides between 3 and 0.
                            If Not IsSplit And Not HasPayee Then
                                Return 2
                            Else
                                If CDbl(deposit) <> 0 Then
                                    Return 3
                                Else
                                    Return 0
                                End If
                            End If
                        Else
                            ' On save, an existing code other than 0 or 3 is returned unchanged.
                            ' Example: existing "2" with a deposit stays 2, while existing "0"
                            ' with deposit "50" becomes 3.
                            If Not IsSplit Then
                                If CDbl(x_TransactionType) = 0 Or CDbl(x_TransactionType) = 3 Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 3
                                    Else
                                        Return 0
                                    End If
                                Else
                                    Return CInt(x_TransactionType)
                                End If
                            Else
                                If CDbl(deposit) <> 0 Then
                                    Return 3
                                Else
                                    Return 0
                                End If
                            End If
                        End If

                    Case "Accounts Receivable"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 3
                            Else
                                Return 0
                            End If
                        Else
                            ' An existing 2 against a receivable child becomes 8 or -1. Without
                            ' reversal a deposit gives 8 and no deposit gives -1; IsReverse swaps
                            ' the two outcomes.
                            If CDbl(x_TransactionType) = 2 Then
                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 8
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 8
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 0 Or CDbl(x_TransactionType) = 3 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 3
                                Else
                                    Return 0
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If
                        End If

                    Case "Accounts Payable"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 3
                            Else
                                Return 0
                            End If
                        Else
                            ' Same pattern as the receivable case, but the code for the matched
                            ' direction is 6.
                            If CDbl(x_TransactionType) = 2 Then

                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 6
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 6
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 0 Or CDbl(x_TransactionType) = 3 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 3
                                Else
                                    Return 0
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If
                        End If

                    Case "Income", "Other Income", "Other Expense", "Expense", "Cost of Goods Sold"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 3
                            Else
                                Return 0
                            End If
                        Else
                            ' Same pattern again, with 5 as the matched code for income and
                            ' expense children.
                            If CDbl(x_TransactionType) = 2 Then
                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 5
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 5
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 0 Or CDbl(x_TransactionType) = 3 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 3
                                Else
                                    Return 0
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If
                        End If

                    ' On save there is no Return here, so control leaves both Selects and the
                    ' function returns 0.
                    Case "Non-Posting"
                        If Not savestate Then
                            Return -1
                        End If
                    ' Child types not listed, including "" for a child that was not found, get 3
                    ' or 0 from the deposit whatever savestate says.
                    Case Else
                        If CDbl(deposit) <> 0 Then
                            Return 3
                        Else
                            Return 0
                        End If

                End Select

            ' Mirrors the Bank branch, with 10 in place of 3 and 9 in place of 0. On save, 9 and
            ' 10 are the codes that get re-derived from the deposit.
            Case "Credit Card"

                Select Case sChildAcctType
                    Case "Bank", "Other Current Asset", "Other Current Liability", "Fixed Asset", "Other Asset", "Credit Card", "Long Term Liability", "Equity", "Split"

                        If Not savestate Then
                            ' As under Bank, 2 is chosen only when there is neither a split nor a
                            ' payee.
                            If Not IsSplit And Not HasPayee Then
                                Return 2
                            Else
                                If CDbl(deposit) <> 0 Then
                                    Return 10
                                Else
                                    Return 9
                                End If
                            End If
                        Else
                            If Not IsSplit Then
                                If CDbl(x_TransactionType) = 9 Or CDbl(x_TransactionType) = 10 Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 10
                                    Else
                                        Return 9
                                    End If
                                Else
                                    Return CInt(x_TransactionType)
                                End If
                            Else
                                If CDbl(deposit) <> 0 Then
                                    Return 10
                                Else
                                    Return 9
                                End If
                            End If
                        End If

                    Case "Accounts Receivable"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 10
                            Else
                                Return 9
                            End If
                        Else
                            ' An existing 2 maps to 8 or -1 exactly as under Bank, since those
                            ' codes do not depend on the parent being a bank or a credit card.
                            If CDbl(x_TransactionType) = 2 Then
                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 8
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 8
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 9 Or CDbl(x_TransactionType) = 10 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 10
                                Else
                                    Return 9
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If

                        End If

                    Case "Accounts Payable"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 10
                            Else
                                Return 9
                            End If
                        Else
                            If CDbl(x_TransactionType) = 2 Then
                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 6
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 6
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 9 Or CDbl(x_TransactionType) = 10 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 10
                                Else
                                    Return 9
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If

                        End If

                    Case "Income", "Other Income", "Other Expense", "Expense", "Cost of Goods Sold"
                        If Not savestate Then
                            If CDbl(deposit) <> 0 Then
                                Return 10
                            Else
                                Return 9
                            End If
                        Else
                            If CDbl(x_TransactionType) = 2 Then
                                If Not IsReverse Then
                                    If CDbl(deposit) <> 0 Then
                                        Return 5
                                    Else
                                        Return -1
                                    End If
                                Else
                                    If CDbl(deposit) <> 0 Then
                                        Return -1
                                    Else
                                        Return 5
                                    End If
                                End If
                            ElseIf CDbl(x_TransactionType) = 9 Or CDbl(x_TransactionType) = 10 Then
                                If CDbl(deposit) <> 0 Then
                                    Return 10
                                Else
                                    Return 9
                                End If
                            Else
                                Return CInt(x_TransactionType)
                            End If
                        End If

                    ' As under Bank, a Non-Posting child on save falls through to the 0 default.
                    Case "Non-Posting"
                        If Not savestate Then
                            Return -1
                        End If
                    Case Else
                        If CDbl(deposit) <> 0 Then
                            Return 10
                        Else
                            Return 9
                        End If

                End Select

            ' An Accounts Payable parent ignores the child account and savestate: 6 with a
            ' deposit, 7 without.
            Case "Accounts Payable"
                If CDbl(deposit) <> 0 Then
                    Return 6
                Else
                    Return 7
                End If

        End Select

    End Function

    ''' <summary>
    ''' True only when the credit total equals the debit total after rounding to the session's
    ''' "DecimalPlacesForAmounts", the credit total equals pTransactionTotal, and the last row on
    ''' each side carries an amount on one side only. Example: one row crediting 100 and one
    ''' debiting 100, with pTransactionTotal 100, returns True.
    ''' </summary>
    Public Function gf_IsBalancedEntry(ByRef pRows() As DataRow, ByRef pTransactionTotal As Double) As Boolean
        Try
            Dim pTotal As Decimal
            Dim pLineTotal As Decimal
            Dim isCreditNull As Boolean
            Dim isDebitNull As Boolean
            Dim pRow As DataRow

            ' A row is counted on the credit side when CreditAccountID is not null, and on the
            ' debit side when DebitAccountID is not null. A row with both IDs counts on both
            ' sides.
            For Each pRow In pRows
                If pRow.Item("CreditAccountID") IsNot DBNull.Value Then
                    pTotal += (IIf(pRow.Item("CreditAmount") IsNot DBNull.Value, pRow.Item("CreditAmount"), 0))
                    isCreditNull = (pRow.Item("DebitAccountID") Is DBNull.Value OrElse pRow.Item("DebitAccountID") = "")
                    ' Each credit-side row overwrites this flag, so it ends holding the result for
                    ' the last such row. It is True when that row has a credit amount and its
                    ' debit amount is null or "0".
                    isCreditNull = (Not pRow.Item("CreditAmount") Is DBNull.Value) And (pRow.Item("DebitAmount") Is DBNull.Value OrElse pRow.Item("DebitAmount") = "0")
                End If
                If pRow.Item("DebitAccountID") IsNot DBNull.Value Then
                    pLineTotal += (IIf(pRow.Item("DebitAmount") IsNot DBNull.Value, pRow.Item("DebitAmount"), 0))
                    isDebitNull = (pRow.Item("CreditAccountID") Is DBNull.Value OrElse pRow.Item("CreditAccountID") = "")
                    ' Like the credit flag, this ends holding the last debit-side row's result: a
                    ' debit amount present and a credit amount null or "0".
                    isDebitNull = (Not pRow.Item("DebitAmount") Is DBNull.Value) And (pRow.Item("CreditAmount") Is DBNull.Value OrElse pRow.Item("CreditAmount") = "0")
                End If
            Next

            ' Only the balance check is rounded; the credit total must equal pTransactionTotal
            ' exactly as a Double. An empty array leaves both flags False, so it returns False.
            If Decimal.Round(pTotal, HttpContext.Current.Session("DecimalPlacesForAmounts")) = Decimal.Round(pLineTotal, HttpContext.Current.Session("DecimalPlacesForAmounts")) And Convert.ToDouble(pTotal) = pTransactionTotal And isCreditNull And isDebitNull Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' A missing column, a non-numeric amount or a missing session value lands here and
            ' reports the entry as unbalanced.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the transaction may be deleted or voided without asking. It returns False
    ''' with a message when it has recurring schedules and needs confirmation, or when the user
    ''' lacks permission; then pSecurityConstraint is also set to True.
    ''' </summary>
    Public Function gf_DeleteMemorizedSchedule(ByVal pId As String, ByVal pBQTable As Integer, ByRef message As String, Optional ByRef pSecurityConstraint As Boolean = False, Optional ByVal pIsVoid As Boolean = False) As Boolean
        Try
            Dim sql As String
            Dim pTrans As String
            ' Under Jet the ID is parsed as a GUID and written in brace format ("B"), unquoted, as
            ' a GUID literal. Other providers get a quoted string with single quotes doubled.
            If HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
                pId = Guid.Parse(pId).ToString("B")
            Else
                pId = "'" & Replace(pId, "'", "''") & "'"
            End If

            ' When the session flag says the user has already confirmed, the schedules are deleted
            ' and True is returned. The flag is reset first, so the next call for another
            ' transaction asks again.
            If HttpContext.Current.Session("DeleteMemorized") IsNot Nothing AndAlso HttpContext.Current.Session("DeleteMemorized") = True Then

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM RecurringSchedules WHERE RecurringSchedules.TransactionId=" & pId & ";")
                HttpContext.Current.Session("DeleteMemorized") = False
                Return True
            End If


            Dim pAction As String

            ' The noun used in the messages: session "CMainCheck" for table 4, "Bill" for table 3,
            ' "entry" for anything else.
            pTrans = "entry"
            If pBQTable = 4 Then
                pTrans = HttpContext.Current.Session("CMainCheck")
            ElseIf pBQTable = 3 Then
                pTrans = "Bill"
            End If

            pAction = "delete"
            If pIsVoid Then pAction = "void"

            sql = "SELECT COUNT(*) FROM RecurringSchedules WHERE RecurringSchedules.TransactionId=" & pId & ";"

            If gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal")) > 0 Then
                ' The permission check is skipped when security is off, for the SUPERVISOR user,
                ' and when the session-wide "MainSecurity_MemorizedInvoice" flag is True.
                ' Otherwise the memorized-invoice setting with argument 3 must allow the action.
                If HttpContext.Current.Session("gb_SecurityOn") = True And Not HttpContext.Current.Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                    If HttpContext.Current.Session("MainSecurity_MemorizedInvoice") = False Then
                        If Not gf_GetSingleSecuritySetting(mdlGProc.SecurityModuleID.MemorizedInvoices, 3) Then
                            message = "You do not have Permission to delete Memorized " & pTrans & "."
                            pSecurityConstraint = True
                            Return False
                        End If
                    End If
                End If

                ' Here False means "ask first", not failure. The caller gets the text to show, and
                ' pSecurityConstraint stays as it was passed in.
                message = "This " & pTrans & " is associated with a memorized schedule. Are you sure you want to " & pAction & " it?"
                Return False
            End If

            ' With no schedules the action may go ahead, and message is left untouched.
            Return True
        Catch ex As Exception
            ' Any exception returns False, so the transaction is not deleted or voided. This
            ' includes a pId that Guid.Parse rejects under Jet.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds "AccountID - AccountName" for a title bar from one scalar query on the session
    ''' connection, with single quotes in the ID doubled.
    ''' </summary>
    Public Function gf_SetTitleAccount(ByVal AccountID As String) As String
        Dim sql As String
        Dim pTitleBar As String
        sql = "SELECT AccountName FROM AccountList WHERE AccountID='" & Replace(AccountID, "'", "''") & "';"
        pTitleBar = AccountID & " - " & gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
        Return pTitleBar
    End Function

    ''' <summary>
    ''' Returns a script block that opens the register page matching the account type, compared
    ''' case-insensitively; unknown types get the general journal page. The IDs are appended to the
    ''' query string as given, with no URL encoding.
    ''' </summary>
    Public Function gf_OpenJournal(ByVal pAccountType As String, ByVal pAccountID As String, ByVal apTransID As String) As String
        Dim javaScript As String = ""
        Select Case pAccountType.ToUpper
            Case "BANK"
                javaScript = "<script language=Javascript> var Nwnd= window.open('BankRegister.aspx?"
            Case "ACCOUNTS PAYABLE"
                javaScript = "<script language=Javascript> var Nwnd= window.open('AccountPayableRegister.aspx?"
            Case "ACCOUNTS RECEIVABLE"
                javaScript = "<script language=Javascript> var Nwnd= window.open('AccountReceivableRegister.aspx?"
            Case Else
                javaScript = "<script language=Javascript> var Nwnd= window.open('AccountJournal.aspx?"
        End Select

        ' Every Case above sets a non-empty prefix, so this test always passes and the full script
        ' is always built.
        If Not javaScript = "" Then
            javaScript = javaScript & "splitOperation=true&pAccountID=" & pAccountID & "&apTransID=" & apTransID
            javaScript = javaScript & "','Open Journal','status=0,top=100,left=250,toolbar=0,height=750,scrollbars=1,resizable=0, width=980'); Nwnd.focus();</script>"
        End If

        Return javaScript

    End Function

    ''' <summary>
    ''' Reads IsInActive for the account. A missing account, or a result that comes back empty as a
    ''' string, counts as inactive.
    ''' </summary>
    Public Function gf_IsAccountInactive(ByVal acctID As String) As Boolean
        Dim pIsInactive As Boolean
        Dim pLogic As String
        Dim psql As String = "SELECT IsInActive FROM AccountList WHERE AccountID = '" & Replace(acctID, "'", "''") & "'"
        pLogic = gf_ExecuteQueryScalar(psql, HttpContext.Current.Session("cnGlobal"))
        If pLogic = "" Then Return True
        ' The same query runs a second time, and its value is converted to Boolean rather than
        ' reusing the string already read.
        pIsInactive = gf_ExecuteQueryScalar(psql, HttpContext.Current.Session("cnGlobal"))
        Return pIsInactive
    End Function

End Module
