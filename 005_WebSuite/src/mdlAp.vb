' Provides session-bound helpers for accounts-payable data work in a web application. The methods
' take their connection, provider name and optional command timeout from the current HTTP session
' instead of from arguments. The account functions map an account type name, which can be looked
' up by account ID, to balance-sheet membership or to its normal debit or credit side. The command
' helpers run text commands inside a transaction the caller supplies, so that transaction must be
' begun on the same connection the helper ends up using. The detail insert writes GUIDs and dates
' as literals whose form depends on the provider, and sends text fields as positional parameters.
Imports System.Data.OleDb
Imports System.Web
Partial Public Module mdlAP
    ''' <summary>
    ''' Builds a new accounting component on each call over the session connection. The component
    ''' gets the provider name, a log folder named after the connection's database, and the session
    ''' user ID.
    ''' </summary>
    Public Function fp_IntializeAccountingDll() As BQAccounting2017.BQAccounting.BQAccounting
        Dim pBq_Accounting_App As BQAccounting2017.BQAccounting.BQAccounting
        Dim _conn As OleDbConnection

        ' The session's connection is opened here if it is closed and is left open.
        _conn = HttpContext.Current.Session("cnGlobal")
        If _conn.State = ConnectionState.Closed Then
            _conn.Open()
        End If
        pBq_Accounting_App = New BQAccounting2017.BQAccounting.BQAccounting(HttpContext.Current.Session("gs_DataProvider"), _conn, "C:\VelroVioData\AppLog\" & _conn.Database)

        pBq_Accounting_App.UserID = HttpContext.Current.Session("gs_UserID")

        Return pBq_Accounting_App
    End Function
    'Function to determine if an account is a balance sheet account
    Public Function gf_IsBalanceSheetAccount(ByRef pAccountType As String, Optional ByVal pTypeKnown As Boolean =
                                           True, Optional ByVal pAccountID As String = "") As Boolean

        'Check if we have given account type
        If Not pTypeKnown Then
            ' Looks up the type name by joining the account to its type list. Single quotes in the
            ' ID are doubled so the ID stays inside the string literal. Because the parameter is
            ' ByRef, the caller's variable receives the looked-up name.
            pAccountType = gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountList INNER JOIN " &
                                                 "AccountTypeList ON AccountTypeList.AccountTypeID=AccountList.AccountTypeID " &
                                                 "WHERE AccountID='" & Replace(pAccountID, "'", "''") & "'", HttpContext.Current.Session("cnGlobal"))
        End If

        ' Upper-casing makes the match case-insensitive. For example, "Bank" gives True, while
        ' "Income" or any type not listed gives False.
        Select Case pAccountType.ToUpper
            Case "BANK", "ACCOUNTS RECEIVABLE", "ACCOUNTS PAYABLE", "FIXED ASSET", "OTHER ASSET", "OTHER CURRENT ASSET",
                "OTHER CURRENT LIABILITY", "LONG TERM LIABILITY", "CREDIT CARD", "EQUITY"
                Return True
            Case Else
                Return False
        End Select

    End Function
    'Function to determine if account is a debit or credit account
    Public Function gf_IsCreditOrDebitAccount(ByRef pAccountType As String, Optional ByVal pTypeKnown As Boolean _
                                                                                 = True, Optional ByVal pAccountID As String _
                                                                                 = "") As String

        'Check if we have given account type
        If Not pTypeKnown Then
            pAccountType = gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountList INNER JOIN " &
                                                 "AccountTypeList ON AccountTypeList.AccountTypeID=AccountList.AccountTypeID " &
                                                 "WHERE AccountID='" & Replace(pAccountID, "'", "''") & "'", HttpContext.Current.Session("cnGlobal"))
        End If

        ' Upper-casing makes the match case-insensitive, so "expense" matches and gives "DEBIT".
        Select Case pAccountType.ToUpper
            Case "ACCOUNTS PAYABLE", "CREDIT CARD", "EQUITY", "INCOME", "LONG TERM LIABILITY", "NON-POSTING",
                "OTHER CURRENT LIABILITY", "OTHER INCOME"
                Return "CREDIT"
            Case "ACCOUNTS RECEIVABLE", "BANK", "COST OF GOODS SOLD", "EXPENSE", "FIXED ASSET", "OTHER ASSET",
                "OTHER CURRENT ASSET", "OTHER EXPENSE"
                Return "DEBIT"
            ' Any type not listed falls back to the credit side. For example, "Suspense" gives
            ' "CREDIT".
            Case Else
                Return "CREDIT"
        End Select

    End Function
    ''' <summary>
    ''' Runs a non-query command on the given transaction and returns the rows affected. Blank or
    ''' whitespace-only text returns -1 without touching the database.
    ''' </summary>
    Public Function ff_ExecuteQueryTransaction(ByVal pString As String, ByRef pTransaction As OleDbTransaction,
                                               Optional ByRef pCN As OleDbConnection = Nothing) As Integer

        Dim pCMD As OleDbCommand = Nothing
        Dim pRECS As Integer = -1

        If pString.Trim() = "" Then
            Return pRECS
        End If
        ' With no connection argument, gp_cnGlobal(True) is called before the command takes the
        ' session connection. pCN itself stays Nothing.
        If pCN Is Nothing Then
            gp_cnGlobal(True)
        End If

        'start sql transaction
        pCMD = New OleDbCommand
        With pCMD
            ' The transaction must belong to whichever connection is chosen here, or
            ' ExecuteNonQuery raises an exception.
            If pCN Is Nothing Then
                .Connection = HttpContext.Current.Session("cnGlobal")
                .Transaction = pTransaction
            Else 'use sql connection argument
                .Connection = pCN
                .Transaction = pTransaction
            End If

            .CommandType = CommandType.Text
            ' The timeout is overridden only when the session holds a value; otherwise the
            ' provider default applies.
            If HttpContext.Current.Session("BQCommandTimeOut") IsNot Nothing Then
                pCMD.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            .CommandText = pString
            .Transaction = pTransaction
        End With
        pRECS = pCMD.ExecuteNonQuery()
        pCMD = Nothing

        Return pRECS

    End Function
    ''' <summary>
    ''' Inserts one detail row and returns the rows affected. Both LastUpdated and CreatedOn are
    ''' taken from pLastUpdated.
    ''' </summary>
    Public Function gp_InsertIntoAPTransactionDetail(ByVal pAPTransDetailID As String, ByVal pAPTransactionID As String,
                                                     ByVal pTransactionDate As DateTime, ByVal pTransactionType As Integer,
                                                     ByVal pRef As String, ByVal pPayeeType As String, ByVal pPayeeID As String,
                                                     ByVal pIsCleared As Integer, ByVal pDebitAccountID As String,
                                                     ByVal pCreditAccountID As String, ByVal pTransactionMemo As String,
                                                     ByVal pDueDate As Nullable(Of DateTime), ByVal pDebitAmount As Nullable(Of
            Decimal),
                                                     ByVal pCreditAmount As Nullable(Of Decimal), ByVal pLastUpdated As DateTime,
                                                     ByVal pLastUpdatedBy As String, Optional ByRef pTransaction _
                                                                                 As OleDbTransaction = Nothing) As Integer
        Dim pString As String = ""
        ' OleDb placeholders are positional, so parameters must be added in the same order as
        ' their "?" marks appear in the text. A new parameterised column needs its AddWithValue at
        ' the matching point.
        Dim pCMD As New OleDbCommand
        'Insert into APTransactionDetail
        pString = "INSERT INTO APTransactionDetails (APTransDetailID,APTransactionID,TransactionDate,TransactionType,"
        pString &= "Ref,PayeeType,PayeeID,isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,"
        pString &= "LastUpdated,LastUpdatedBy,CreatedOn,ThisAccountID) VALUES ("

        'Detail ID
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
            ' JET gets a guid literal, and any other provider gets quoted braced text. The GUID
            ' branches test for JET while the date branches test for SQL, so a provider that is
            ' neither gets quoted GUIDs with decimal dates.
            pString &= " {guid {" & lf_GuidText(pAPTransDetailID) & "}},"
        Else
            pString &= " '{" & lf_GuidText(pAPTransDetailID) & "}',"
        End If

        'APTransactionID
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
            pString &= " {guid {" & lf_GuidText(pAPTransactionID) & "}},"
        Else
            pString &= " '{" & lf_GuidText(pAPTransactionID) & "}',"
        End If

        'TransactionDate
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' TransactionDate is written as given. LastUpdated and CreatedOn are converted to UTC
            ' first.
            pString &= "'" & MakeUSDATE(pTransactionDate, False) & "',"
        Else
            pString &= gf_GetDecimalDate(pTransactionDate) & ","
        End If
        pString &= pTransactionType & ","

        'Ref
        If Not String.IsNullOrEmpty(pRef.Trim()) Then
            ' Ref and PayeeType are trimmed, so whitespace-only values become NULL. The later text
            ' fields are not trimmed and are sent as they are.
            pString &= "?,"
            pCMD.Parameters.AddWithValue("?", pRef.Trim)
        Else
            pString = pString & " NULL ,"
        End If

        'PayeeType
        If Not String.IsNullOrEmpty(pPayeeType.Trim()) Then
            pString &= "?,"
            pCMD.Parameters.AddWithValue("?", pPayeeType.Trim)
        Else
            pString &= " NULL ,"
        End If

        'PayeeID
        If Not String.IsNullOrEmpty(pPayeeID) Then
            pString &= "?,"
            pCMD.Parameters.AddWithValue("?", pPayeeID)
        Else
            pString = pString & "NULL,"
        End If
        pString &= pIsCleared.ToString & ","

        'DebitAccountID
        If Not String.IsNullOrEmpty(pDebitAccountID) Then
            pString &= "?,"
            pCMD.Parameters.AddWithValue("?", pDebitAccountID)
        Else
            pString = pString & " NULL ,"
        End If

        'CreditAccountID
        If Not String.IsNullOrEmpty(pCreditAccountID) Then
            pString = pString & "?,"
            pCMD.Parameters.AddWithValue("?", pCreditAccountID)
        Else
            pString &= " NULL ,"
        End If

        'TransactionMemo
        If Not String.IsNullOrEmpty(pTransactionMemo) Then
            pString &= "?,"
            pCMD.Parameters.AddWithValue("?", pTransactionMemo)
        Else
            pString = pString & " NULL ,"
        End If

        'DueDate
        If pDueDate Is Nothing Or pDueDate.HasValue = False Then
            pString = pString & "NULL ,"
        Else
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
                pString &= "'" & gf_ConvertDateToISOFormat(pDueDate.Value.ToString) & "',"
            Else
                pString &= gf_GetDecimalDate(pDueDate.Value.ToString()) & ","
            End If
        End If

        'DebitAmount
        If pDebitAmount.HasValue Then
            ' Amounts are cleaned and written inline rather than as parameters. An amount with no
            ' value writes NULL.
            pString = pString & gf_CleanNumber(pDebitAmount.Value) & ","
        Else
            pString &= "NULL,"
        End If

        'CreditAmount
        If pCreditAmount.HasValue Then
            pString = pString & gf_CleanNumber(pCreditAmount.Value) & ","
        Else
            pString = pString & " NULL,"
        End If

        'DateTime
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            ' LastUpdated is converted from local time to UTC before formatting.
            pString = pString & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & "',"
        Else
            pString = pString & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & ","
        End If

        'LastUpdatedBy
        pString = pString & "?"
        ' LastUpdatedBy is never NULL, because Nothing becomes an empty string.
        pCMD.Parameters.AddWithValue("?", If(pLastUpdatedBy, ""))

        pString = pString & ","

        'CreatedOn
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            pString = pString & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated)) & "'"
        Else
            pString &= gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(pLastUpdated))
        End If

        pString = pString & ","

        'ThisAccountID
        pString = pString & "?"
        ' ThisAccountID takes the debit ID if it is non-empty and the credit ID otherwise. For
        ' example, debit "" with credit "C1" gives "C1", and debit "D1" gives "D1". In VB, Nothing
        ' compares equal to "", so a Nothing debit also falls to the credit ID, and the outer If
        ' turns a final Nothing into "".
        pCMD.Parameters.AddWithValue("?", If(If(pDebitAccountID = "", pCreditAccountID, pDebitAccountID), ""))

        'close bracket
        pString &= ")"

        pString &= ";"

        Dim pCN As OleDbConnection = HttpContext.Current.Session("cnGlobal")
        ' When the session holds no connection, gp_cnGlobal(True) is called and the session is
        ' read again.
        If pCN Is Nothing Then
            gp_cnGlobal(True)
            pCN = HttpContext.Current.Session("cnGlobal")
        End If
        With pCMD
            .Connection = pCN
            .Transaction = pTransaction
            .CommandType = CommandType.Text
            If HttpContext.Current.Session("BQCommandTimeOut") IsNot Nothing Then
                .CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            .CommandText = pString
        End With
        Dim pRECS As Integer = pCMD.ExecuteNonQuery()
        pCMD = Nothing

        Return pRECS
    End Function

    ''' <summary>
    ''' Runs a scalar query on the given transaction and returns the first value as text.
    ''' </summary>
    Public Function gf_ExecuteQueryScalarTransaction(ByVal pString As String, ByRef pCN As OleDbConnection, ByRef _
                                                         pTransaction As OleDbTransaction, Optional ByVal returnNumber As Boolean = False) As String

        Dim pCMD As OleDbCommand
        Dim pCount As Object
        Dim pStr As String = ""

        ' A blank query returns "" before returnNumber is applied, so it gives "" even when
        ' returnNumber is True.
        If pString.Trim() = "" Then
            Return pStr
        End If

        ' From here on errors are not skipped. A failed ExecuteScalar raises its exception to the
        ' caller.
        On Error GoTo 0

        If pCN Is Nothing Then
            gp_cnGlobal(True)
        End If

        'start sql transaction
        pCMD = New OleDbCommand
        With pCMD
            If pCN Is Nothing Then
                .Connection = HttpContext.Current.Session("cnGlobal")
                .Transaction = pTransaction
            Else 'use sql connection argument
                .Connection = pCN
                .Transaction = pTransaction
            End If

            .CommandType = CommandType.Text
            If HttpContext.Current.Session("BQCommandTimeOut") IsNot Nothing Then
                pCMD.CommandTimeout = HttpContext.Current.Session("BQCommandTimeOut")
            End If
            .CommandText = pString
            .Transaction = pTransaction
        End With

        pCount = pCMD.ExecuteScalar()
        ' DBNull and Nothing both map to an empty string.
        If pCount Is DBNull.Value OrElse pCount Is Nothing Then
            pStr = ""
        Else
            pStr = pCount.ToString
        End If

        ' returnNumber turns an empty result into "0" for numeric callers. For example, a SUM over
        ' no rows yields DBNull, which gives "" and then "0".
        If returnNumber And pStr = "" Then
            pStr = "0"
        End If
        pCMD = Nothing

        Return pStr
    End Function
End Module
