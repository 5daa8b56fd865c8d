' Maintains the detail rows behind an accounts-payable check as charge lines are added, changed or
' removed, and keeps the running totals in APTransactionDetails, APTransactionTable and
' CheckDetails in step. All SQL is built as text and run against the OleDbConnection stored under
' the session key cnGlobal. The session value gs_DataProvider decides whether GUIDs and dates are
' written as Jet literals or as quoted strings for other providers. Adding a charge either folds
' its amount into a matching time/expense-linked credit row or inserts a new row, while removing
' one subtracts the amount from each table touched. APTransaction holds header values, with its
' timestamps and memo already shaped as SQL literal text.
Imports System.Data.OleDb
Imports System.Web.HttpContext

Partial Public Module mdlAP

    Partial Public Class APWriteChecks

        ''' <summary>
        ''' Looks for an existing time/expense detail row (HasTE=-1) on the current transaction with
        ''' the same credit account and class, optionally narrowed to one vendor bill. If a row is
        ''' found and the call is not from accounts, the new amount is added to that row's
        ''' CreditAmount through an update. Otherwise a new detail row is inserted under a fresh
        ''' GUID, posting the amount to either the credit or the debit side. Any exception is
        ''' rethrown unchanged to the caller.
        ''' </summary>
        Public Sub InsertChargeDetailsIntoAPTransactionDetails(ByVal trnsactionType As TransactionType, ByVal payeeType As String, ByVal payeeId As String, ByVal isCleared As Short, _
                                    ByVal debitAccountID As String, _
                                    ByVal creditAccountID As String, ByVal transMemo As String, ByVal creditdebitAmount As String, ByVal classID As String, ByVal HasTe As Short, Optional ByVal IsCredit As Boolean = False, Optional ByVal IsFromAccounts As Boolean = False, Optional ByVal AddVendorBill As Boolean = False, Optional ByVal VendorBillID As String = "", Optional ByVal AccountLineID As String = "", Optional ByVal AccountLineIDType As String = "")
            Try
                Dim strSql As String = String.Empty
                Dim dt As DataTable
                Dim TotalAmount As Double
                Dim AmountTotal As String
                Dim APID As String
                ' An empty VendorBillID selects the query without a vendor-bill filter, and any
                ' other value adds the VendorBillID match. Apart from that, both queries are
                ' identical.
                If VendorBillID = "" Then
                    strSql = "Select * FROM APTransactionDetails WHERE ApTransactionID='" + EscapeQuotes(APTransactionID) + "' AND CreditAccountID ='" + EscapeQuotes(creditAccountID) + "' AND "
                    ' An empty classID must match NULL rather than an empty string. For "" the
                    ' text becomes "ClassID  is null", and for "C1" it becomes "ClassID ='C1'",
                    ' with the closing quote added a few lines below.
                    strSql += "ClassID " & If(classID.ToString = "", "", "='")

                    ' Both provider branches append the same text, so the class filter does not
                    ' depend on gs_DataProvider.
                    If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                        strSql += If(classID.ToString = "", " is null", EscapeQuotes(classID.ToString))
                    Else
                        strSql += If(classID.ToString = "", " is null", EscapeQuotes(classID.ToString))
                    End If

                    strSql += If(classID.ToString = "", "", "'")
                    ' Only rows flagged HasTE=-1 are candidates for merging, which keeps plain
                    ' account lines separate from time/expense totals.
                    strSql += " AND HasTE=-1"
                Else
                    strSql = "Select * FROM APTransactionDetails WHERE ApTransactionID='" + EscapeQuotes(APTransactionID) + "' AND VendorBillID='" + EscapeQuotes(VendorBillID) + "'AND CreditAccountID ='" + EscapeQuotes(creditAccountID) + "' AND "
                    strSql += "ClassID " & If(classID.ToString = "", "", "='")

                    If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                        strSql += If(classID.ToString = "", " is null", EscapeQuotes(classID.ToString))
                    Else
                        strSql += If(classID.ToString = "", " is null", EscapeQuotes(classID.ToString))
                    End If

                    strSql += If(classID.ToString = "", "", "'")
                    strSql += " AND HasTE=-1"

                End If
                ' The final True argument is passed through to gf_GetDataTable2. Only the first
                ' returned row is used below.
                dt = gf_GetDataTable2(CType(Current.Session("cnGlobal"), OleDbConnection), strSql, True)
                ' IsFromAccounts forces the insert path even when a matching row exists, so
                ' charges entered from accounts are never merged into a time/expense row.
                If dt.Rows.Count > 0 And Not IsFromAccounts Then
                    ' The incoming amount is converted and added to the stored credit. For
                    ' example, a stored CreditAmount of 100 and an incoming "25.50" give 125.5,
                    ' which is then formatted back with gf_ConvertNumToUSDecimal for the update.
                    TotalAmount = gf_ConvertUSNumToGlobalDecimal(creditdebitAmount)
                    TotalAmount += dt.Rows(0).Item("CreditAmount")
                    APID = String.Empty
                    APID = dt.Rows(0).Item("ApTransactionID").ToString


                    AmountTotal = gf_ConvertNumToUSDecimal((TotalAmount))
                    ' The detail object carries the combined total rather than the incoming
                    ' amount, so the update overwrites the row's amount instead of adding to it.
                    clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, trnsactionType, CheckNumber, _
                                                                       payeeType, _
                                                                       payeeId, _
                                                         isCleared, _
                                                         debitAccountID, _
                                                         creditAccountID, _
                                                         transMemo, _
                                                         AmountTotal, classID, HasTe)

                    ' The True flag and VendorBillID are handed to
                    ' UpdateChargeAPTransactionDetails, which applies the new total to the matched
                    ' row.
                    clsAPTransactionDetail.UpdateChargeAPTransactionDetails(True, VendorBillID)

                Else
                    clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, trnsactionType, CheckNumber, _
                                                                        payeeType, _
                                                                        payeeId, _
                                                          isCleared, _
                                                          debitAccountID, _
                                                          creditAccountID, _
                                                          transMemo, _
                                                          creditdebitAmount, classID, HasTe)

                    ' The amount is converted before the insert, while the detail object built
                    ' just above keeps the original string.
                    creditdebitAmount = gf_ConvertUSNumToGlobalDecimal(creditdebitAmount)
                    ' A credit line fills only CreditAccountID and the credit amount, leaving the
                    ' debit account empty and the debit amount Nothing. A debit line mirrors this
                    ' on the other side.
                    If IsCredit = True Then
                        InsertIntoAPTransactionDetailGeneral(System.Guid.NewGuid.ToString, APTransactionID, CheckDate, _
                                                     trnsactionType, CheckNumber, _
                                                              payeeType, _
                                                              payeeId, _
                                                isCleared, _
                                                String.Empty, _
                                                creditAccountID, _
                                                transMemo, Nothing, Nothing, creditdebitAmount, Now, LastUpdatedBy, HasTe, classID)
                    Else
                        InsertIntoAPTransactionDetailGeneral(System.Guid.NewGuid.ToString, APTransactionID, CheckDate, _
                                                              trnsactionType, CheckNumber, _
                                                              payeeType, _
                                                              payeeId, _
                                                isCleared, _
                                                debitAccountID, _
                                                String.Empty, _
                                                transMemo, Nothing, creditdebitAmount, Nothing, Now, LastUpdatedBy, HasTe, classID)

                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the detail object from the given values and updates the single row identified
        ''' by apTransactionDetailID. pTransactionType defaults to 0 when the caller omits it.
        ''' </summary>
        Public Sub UpdateChargeAccountIntoAPTransactionDetails(ByVal apTransactionDetailID As String, ByVal payeeType As String, ByVal payeeId As String, ByVal isCleared As Short, _
                                    ByVal debitAccountID As String, _
                                    ByVal creditAccountID As String, ByVal transMemo As String, ByVal creditdebitAmount As String, ByVal classID As String, ByVal HasTe As Short, Optional ByVal IsCredit As Boolean = False, Optional ByVal pTransactionType As Integer = 0)

            clsAPTransactionDetail = New APTransactionDetails(APTransactionID, CheckDate, pTransactionType, CheckNumber, _
                                                                   payeeType, _
                                                                   payeeId, _
                                                     isCleared, _
                                                     debitAccountID, _
                                                     creditAccountID, _
                                                     transMemo, _
                                                     creditdebitAmount, classID, HasTe)

            clsAPTransactionDetail.UpdateChargeAPTransactionDetails(apTransactionDetailID)
        End Sub

        ''' <summary>
        ''' Removes a charge line and subtracts Amount from every running total that included it.
        ''' Amount should equal the value originally added, or the totals drift.
        ''' </summary>
        Public Sub DeleteLineItemCredit(ByVal TransactionID As String, ByVal RecordID As String, ByVal Amount As Double, ByVal CreditAccountID As String, Optional ByVal isAccountEntry As Boolean = False)
            Dim strSql As String = String.Empty
            Dim AcctTotal As String
            ' Guid.Parse throws on malformed input, and its output is standard hyphenated GUID
            ' text. This is what lets both IDs be spliced into the SQL below without escaping.
            RecordID = Guid.Parse(RecordID).ToString()
            TransactionID = Guid.Parse(TransactionID).ToString()
            ' An account entry is a detail row in its own right, so it is deleted directly by its
            ' ID with no time/expense lookup.
            If isAccountEntry = True Then
                strSql = "Delete From APTransactionDetails where APTransDetailID="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & RecordID & "}};"
                Else
                    strSql += " '{" & RecordID & "}';"
                End If

                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)
            Else
                strSql = String.Empty
                ' RecordID may be either a TimeEntry TEID or an ExpenseLog ELID. The UNION of the
                ' two lookups finds the merged credit row that either kind of record contributed
                ' to, matched on transaction, on account (ExpenseAccountID against
                ' CreditAccountID) and on class.
                strSql = "Select ap.APTransDetailID as TDID from TimeEntry as t inner join APTransactionDetails as ap on t.ApTransactionID=ap.ApTransactionID  where t.TEID="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & RecordID & "}}"
                Else
                    strSql += " '{" & RecordID & "}'"
                End If

                ' Class IDs are compared with NULL mapped to an empty string on both sides, so a
                ' null class matches a null class. Jet needs IIf/IsNull for this, while other
                ' providers use IsNull with a cast to varchar.
                strSql += " and " & If(UCase(Current.Session("gs_DataProvider")) = "JET", "IIf(IsNull(t.ClassID),'',t.ClassID)=IIf(IsNull(ap.ClassID),'',ap.ClassID)", "IsNull(Cast(t.ClassID as varchar(max)),'')=IsNull(Cast(ap.ClassID as varchar(max)),'')") & " and t.ExpenseAccountID=ap.CreditAccountID and ap.HasTE=-1"


                strSql += " Union "

                strSql += "Select ap.APTransDetailID as TDID from ExpenseLog as e inner join APTransactionDetails as ap on e.ApTransactionID=ap.ApTransactionID  where e.ELID="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & RecordID & "}}"
                Else
                    strSql += " '{" & RecordID & "}'"
                End If

                strSql += " and " & If(UCase(Current.Session("gs_DataProvider")) = "JET", "IIf(IsNull(e.ClassID),'',e.ClassID)=IIf(IsNull(ap.ClassID),'',ap.ClassID)", "IsNull(Cast(e.ClassID as varchar(max)),'')=IsNull(Cast(ap.ClassID as varchar(max)),'')") & " and e.ExpenseAccountID=ap.CreditAccountID and ap.HasTE=-1"


                ' AcctTotal receives the detail row ID (TDID) returned by the scalar query, not an
                ' amount, and is used as the key for the next two statements.
                AcctTotal = gf_ExecuteQueryScalar(strSql, CType(Current.Session("cnGlobal"), OleDbConnection))
                strSql = String.Empty
                ' The amount is subtracted first, and the following delete only removes the row
                ' once its CreditAmount reaches zero. For example, 125.5 minus 25.5 leaves 100 and
                ' the row stays, whereas 125.5 minus 125.5 leaves 0 and the row is deleted.
                strSql = "Update APTransactionDetails Set CreditAmount=CreditAmount-"
                strSql = strSql & gf_ConvertNumToUSDecimal(Amount.ToString)
                strSql += " where APTransDetailID="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & AcctTotal & "}}"
                Else
                    strSql += " '{" & AcctTotal & "}'"
                End If

                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)

                strSql = String.Empty
                strSql = "Delete From APTransactionDetails where APTransDetailID="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & AcctTotal & "}}"
                Else
                    strSql += " '{" & AcctTotal & "}'"
                End If

                strSql += " And CreditAmount=0"

                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)

                strSql = String.Empty
                ' Deletes are issued against both ExpenseLog and TimeEntry with the same ID. Only
                ' the table that actually holds RecordID loses a row.
                strSql = "Delete From ExpenseLog where ELID ="
                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & RecordID & "}};"
                Else
                    strSql += " '{" & RecordID & "}';"
                End If

                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)

                strSql = String.Empty
                strSql = "Delete From TimeEntry where TEID ="

                If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                    strSql += " {guid {" & RecordID & "}};"
                Else
                    strSql += " '{" & RecordID & "}';"
                End If

                gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)
            End If
            ' These steps run for both kinds of entry. They subtract Amount from the transaction
            ' header total, from the balancing debit rows, and from the check amount.
            strSql = String.Empty
            strSql = "Update APTransactionTable Set TransactionAmount=TransactionAmount-"
            strSql = strSql & gf_ConvertNumToUSDecimal(Amount.ToString)
            strSql += " where APTransactionID="

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                strSql += " {guid {" & TransactionID & "}}"
            Else
                strSql += " '{" & TransactionID & "}'"
            End If

            gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)
            strSql = String.Empty
            strSql = "Update APTransactionDetails Set DebitAmount=DebitAmount-"
            strSql = strSql & gf_ConvertNumToUSDecimal(Amount.ToString)
            strSql += " where APTransactionID="

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                strSql += " {guid {" & TransactionID & "}}"
            Else
                strSql += " '{" & TransactionID & "}'"
            End If

            ' The debit rows to reduce are the ones whose DebitAccountID equals the
            ' CreditAccountID parameter. Every such row on the transaction is reduced by the full
            ' Amount.
            strSql += " AND DebitAccountID ='" & EscapeQuotes(CreditAccountID) & "'"
            gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)

            strSql = String.Empty
            strSql = "Update CheckDetails Set Amount=Amount-"
            strSql = strSql & gf_ConvertNumToUSDecimal(Amount.ToString)
            strSql += " where APTransactionID="

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                strSql += " {guid {" & TransactionID & "}}"
            Else
                strSql += " '{" & TransactionID & "}'"
            End If

            gf_ExecuteQuery(CType(Current.Session("cnGlobal"), OleDbConnection), strSql)
        End Sub

        ''' <summary>
        ''' Doubles each single quote so a value can sit inside a quoted SQL literal, so "A'B"
        ''' becomes "A''B". Nothing is returned as Nothing.
        ''' </summary>
        Private Shared Function EscapeQuotes(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function
    End Class

    Partial Public Class APTransaction
        ''' <summary>
        ''' Several of these fields hold text already formatted for SQL: CreatedOn and LastUpdated
        ''' include their delimiters, and TransactionMemo has its quotes doubled.
        ''' </summary>
        Protected APTransactionID As String
        Protected TransactionType As Short
        Protected Ref As String
        Protected PayeeID As String
        Protected PayeeType As Short
        Protected CheckID As String
        Protected TransactionDate As String
        Protected CreatedOn As String
        Protected TransactionMemo As String
        Protected LastUpdated As String
        Protected LastUpdatedBy As String
        Protected TransactionAmount As String
        Protected ParentAccountID As String
        Protected IsVoid As Short

        ''' <summary>
        ''' Only APTransactionID is set here, to an empty string. All other fields keep their type
        ''' defaults.
        ''' </summary>
        Public Sub New()
            APTransactionID = ""
        End Sub

        Public Sub New(ByVal apTrnsactionID As String, ByVal transctionType As TransactionType, ByVal referenceNo As String, ByVal payee_ID As String, ByVal payee_Type As String, ByVal check_Id As String, ByVal transaction_Date As String, ByVal transaction_Memo As String, ByVal transaction_Amount As String, ByVal parent_AccountID As String, Optional ByVal is_Void As Short = 0)
            APTransactionID = apTrnsactionID
            TransactionType = transctionType
            Ref = referenceNo
            PayeeID = payee_ID
            ' payee_Type must be numeric text. CInt throws on anything else, and the result is
            ' narrowed to Short on assignment.
            PayeeType = CInt(payee_Type)
            CheckID = check_Id
            TransactionDate = transaction_Date
            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                ' The current time is converted to UTC and formatted with MakeUSDATE. It is then
                ' wrapped in # for a Jet date literal or in single quotes for other providers, so
                ' it can be concatenated straight into SQL.
                CreatedOn = "#" & MakeUSDATE(TimeZone.CurrentTimeZone().ToUniversalTime(Now), True) + "#"
            Else
                CreatedOn = "'" & MakeUSDATE(TimeZone.CurrentTimeZone().ToUniversalTime(Now), True) & "'"
            End If

            ' Escape single quotes in the memo
            TransactionMemo = transaction_Memo.ToString().Replace("'", "''")

            If UCase(Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone().ToUniversalTime(Now), True) + "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone().ToUniversalTime(Now), True) + "'"
            End If

            ' LastUpdatedBy records the signed-in user from the session key gs_UserID.
            LastUpdatedBy = CType(Current.Session.Item("gs_UserID"), String)
            TransactionAmount = transaction_Amount
            ParentAccountID = parent_AccountID
            IsVoid = is_Void
        End Sub

    End Class
End Module
