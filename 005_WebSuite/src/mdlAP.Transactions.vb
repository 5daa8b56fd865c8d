Option Strict Off
Imports System.Web
Imports System.Data.OleDb
Imports System.Math


Partial Public Module mdlAP

#Region " AP Transaction Details "

    Partial Public Class APTransactionDetails

        ''' <summary>
        ''' Builds SQL statements as text and runs them to insert, update, void and delete AP
        ''' transaction header rows (APTransactionTable) and their detail rows
        ''' (APTransactionDetails). Values are formatted for one of two providers, picked by the
        ''' session's gs_DataProvider value: "JET" gets #date# literals and {guid {...}} GUIDs, and
        ''' any other value gets quoted dates and '{...}' GUIDs. The detail constructor captures the
        ''' row values and timestamps. InsertApTransactionDetails then assigns an ID if needed,
        ''' picks the debit or credit query builder and runs the result on the session's cnGlobal
        ''' connection. The header class pairs query-building functions with Subs that execute them,
        ''' and both classes carry their own quote-doubling and GUID-normalizing helpers.
        ''' </summary>
        Protected APTransDetailID As String
        Protected ApTransactionID As String
        Protected TransactionDate As String
        Protected TransactionType As TransactionType
        Protected Ref As String
        ''' <summary>
        ''' A value of -1 is written to the database as NULL by every query that uses it.
        ''' </summary>
        Protected PayeeType As Short
        Protected PayeeID As String
        Protected isCleared As Short
        Protected DebitAccountID As String
        Protected CreditAccountID As String
        Protected TransactionMemo As String
        Protected DueDate As Date
        ''' <summary>
        ''' DebitAmount is concatenated into the SQL without quotes, so it must already hold numeric
        ''' text.
        ''' </summary>
        Protected DebitAmount As String
        Protected CreditAmount As String
        Protected LastUpdated As String
        Protected LastUpdatedBy As String
        Protected VendorBillID As String
        Protected ItemRecordID As String
        Protected AccountLineIDType As Short
        Protected AccountLineID As String
        Protected CreatedOn As String
        Protected ThisAccountID As String
        Protected ReconID As String
        Protected ClassID As String
        ''' <summary>
        ''' HasTE of 0 is written as NULL, and any other value is written as its number.
        ''' </summary>
        Protected HasTE As Short
        Protected CashRatio As Decimal
        Protected IsTopRow As Short
        Protected IsAdjustment As Short

        ''' <summary>
        ''' Sets only the ID to "", so InsertApTransactionDetails will generate a new GUID for it;
        ''' the other fields keep their defaults.
        ''' </summary>
        Public Sub New()
            APTransDetailID = ""
        End Sub
        ''' <summary>
        ''' Both amount fields get the same Amount, and the insert path decides which column is
        ''' written. payee_Type goes through CInt, so non-numeric text throws. Ref has its quotes
        ''' doubled here (O'Neil becomes O''Neil), so the query builder writes it without QuoteText.
        ''' </summary>
        Public Sub New(ByVal ap_TransactionID As String, ByVal transaction_Date As String, ByVal transaction_Type As TransactionType, ByVal referenceno As String, ByVal payee_Type As String, ByVal payee_Id As String, Optional ByVal is_Cleared As Short = 0, Optional ByVal debit_Account As String = "", Optional ByVal credit_Account As String = "", Optional ByVal transaction_Memo As String = "", Optional ByVal Amount As String = "", Optional ByVal class_ID As String = "", Optional ByVal Has_Te As Short = 0)
            ApTransactionID = ap_TransactionID
            TransactionDate = transaction_Date
            Me.TransactionType = transaction_Type
            Ref = referenceno.Replace("'", "''")
            Me.PayeeType = CInt(payee_Type)
            PayeeID = payee_Id
            isCleared = is_Cleared
            DebitAccountID = debit_Account
            CreditAccountID = credit_Account
            TransactionMemo = transaction_Memo
            DebitAmount = Amount
            CreditAmount = Amount
            ' LastUpdated holds a complete, already-delimited literal of the current UTC time, so
            ' the builders append it bare.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
            End If
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")

            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' CreatedOn is computed by a separate Now() call, so it can differ slightly from
                ' LastUpdated.
                CreatedOn = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#"
            Else
                CreatedOn = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
            End If

            ClassID = class_ID
            HasTE = Has_Te
        End Sub

        ''' <summary>
        ''' The optional vendor bill arguments are passed only to the debit builder; the credit path
        ''' ignores them.
        ''' </summary>
        Public Sub InsertApTransactionDetails(Optional ByVal IsCredit As Boolean = False, Optional ByVal AddVendorBill As Boolean = False, Optional ByVal VendorBillID As String = "", Optional ByVal AccountLineID As String = "", Optional ByVal AccountLineIDType As String = "")
            ' The ID is set before the query is built, so the new GUID goes into the statement and
            ' stays on the object for later use.
            If APTransDetailID = "" Then
                APTransDetailID = Guid.NewGuid().ToString()
            End If
            Dim strQuery As String = String.Empty
            Try
                If Not IsCredit Then
                    strQuery = GetDebitEntryQueryAP(AddVendorBill, VendorBillID, AccountLineID, AccountLineIDType)
                Else
                    strQuery = GetCreditEntryQueryAP()
                End If
                ' Errors from building or running the query are logged and then rethrown to the
                ' caller.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The column list and value list are built in parallel and must stay in the same order.
        ''' The three vendor bill columns are added to both lists only when AddVendorBill is set.
        ''' </summary>
        Private Function GetDebitEntryQueryAP(Optional ByVal AddVendorBill As Boolean = False, Optional ByVal VendorBillID As String = "", Optional ByVal AccountLineID As String = "", Optional ByVal AccountLineIDType As String = "") As String
            Dim strQuery As String = "Insert into APTransactionDetails ( [APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[Ref],[PayeeType],[PayeeID],[isCleared],[DebitAccountID],[TransactionMemo],[DebitAmount],[LastUpdated],[LastUpdatedBy],[CreatedOn],[ThisAccountID],[ClassID],[HasTE]"
            If AddVendorBill Then
                strQuery &= ",[VendorBillID]"
                strQuery &= ",[AccountLineID],[AccountLineIDType]"
            End If
            strQuery &= ")"
            strQuery &= "Values ("
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' GuidText throws FormatException for text that is not a GUID, which reaches the
                ' catch in InsertApTransactionDetails.
                strQuery = strQuery & " {guid {" & GuidText(APTransDetailID) & "}},"
            Else
                strQuery = strQuery & " '{" & GuidText(APTransDetailID) & "}',"
            End If
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strQuery = strQuery & " {guid {" & GuidText(ApTransactionID) & "}},"
            Else
                strQuery = strQuery & " '{" & GuidText(ApTransactionID) & "}',"
            End If
            ' TransactionDate is appended bare, so the caller must pass a literal that already has
            ' its delimiters, like LastUpdated.
            strQuery = strQuery & "" & TransactionDate & ","
            ' The enum is written as its number.
            strQuery = strQuery & TransactionType & ","
            strQuery = strQuery & "'" & Ref & "',"
            If Me.PayeeType = -1 Then
                strQuery &= "null,"
            Else
                strQuery = strQuery & Me.PayeeType & ","
            End If
            strQuery = strQuery & "'" & QuoteText(PayeeID) & "',"
            strQuery = strQuery & isCleared & ","
            strQuery = strQuery & "'" & QuoteText(DebitAccountID) & "',"
            strQuery = strQuery & "'" & QuoteText(TransactionMemo) & "',"
            strQuery = strQuery & DebitAmount & ","
            strQuery = strQuery & "" & LastUpdated & ","
            strQuery = strQuery & "'" & QuoteText(LastUpdatedBy) & "',"
            strQuery = strQuery & "" & CreatedOn & ","
            ' The debit account is written a second time, as ThisAccountID.
            strQuery = strQuery & "'" & QuoteText(DebitAccountID) & "',"
            ' Three steps build the ClassID value. With a class they produce '{guid}', and both
            ' provider branches below are identical, so JET also gets quoted text. With ClassID ""
            ' they give "" + "null" + ",", that is "null,".
            strQuery &= If(ClassID.ToString() <> "", "'{", "")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strQuery = strQuery & If(ClassID <> "", GuidText(ClassID.ToString()), "null") & ""
            Else
                strQuery = strQuery & If(ClassID <> "", GuidText(ClassID.ToString()), "null") & ""
            End If
            strQuery &= If(ClassID.ToString() <> "", "}',", ",")
            ' HasTE is the last base value and has no trailing comma; the vendor bill values that
            ' may follow start with their own comma.
            If HasTE = 0 Then
                strQuery &= "null"
            Else
                strQuery &= HasTE
            End If
            If AddVendorBill Then
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & ", {guid {" & GuidText(VendorBillID) & "}}"
                Else
                    strQuery = strQuery & ", '{" & GuidText(VendorBillID.ToString()) & "}'"
                End If
                ' AccountLineID and its type are written as quoted text, not as GUIDs.
                strQuery = strQuery & ", '" & QuoteText(AccountLineID) & "' , '" & QuoteText(AccountLineIDType) & "'"
            End If
            strQuery &= ");"
            Return strQuery
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string, so an unset field is written as ''.
        ''' </summary>
        Private Shared Function QuoteText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Parsing and reformatting gives the hyphenated form without braces; callers add the
        ''' braces. Nothing or malformed text throws.
        ''' </summary>
        Private Shared Function GuidText(ByVal value As String) As String
            Return Guid.Parse(value).ToString()
        End Function
    End Class

#End Region

    Partial Public Class APTransaction

        ''' <summary>
        ''' Generates the header ID when empty. The CheckID column and its value are added only for
        ''' a non-empty CheckID, at the same position (after PayeeType) in both lists. The result is
        ''' a String returned as Object.
        ''' </summary>
        Public Function InsertAPTransactionQuery() As Object
            If APTransactionID = "" Then
                APTransactionID = Guid.NewGuid().ToString()
            End If
            Dim strQuery As String = String.Empty
            Try
                strQuery = "Insert into  APTransactionTable ( [APTransactionID] ,[TransactionType],[Ref],[PayeeID],[PayeeType]"
                If CheckID <> "" Then
                    strQuery &= ",[CheckID]"
                End If
                strQuery &= ",[TransactionDate],[CreatedOn] ,[TransactionMemo] ,[LastUpdated] ,[LastUpdatedBy] ,[TransactionAmount] ,[ParentAccountID],[IsVoid])"
                strQuery &= " Values ("
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & GuidText(APTransactionID) & "}},"
                Else
                    strQuery = strQuery & " '{" & GuidText(APTransactionID) & "}',"
                End If
                strQuery = strQuery & Me.TransactionType & ","
                ' Ref is written without QuoteText, so any quotes in it must already be doubled.
                strQuery = strQuery & "'" & Ref & "',"
                strQuery = strQuery & "'" & QuoteText(PayeeID) & "',"
                If Me.PayeeType = -1 Then
                    strQuery &= "null,"
                Else
                    strQuery = strQuery & Me.PayeeType & ","
                End If
                If CheckID <> "" Then
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        strQuery = strQuery & " {guid {" & GuidText(CheckID) & "}},"
                    Else
                        strQuery = strQuery & " '{" & GuidText(CheckID) & "}',"
                    End If
                End If
                strQuery = strQuery & "" & TransactionDate & ","
                strQuery = strQuery & "" & CreatedOn & ","
                strQuery = strQuery & "'" & QuoteText(TransactionMemo) & "',"
                strQuery = strQuery & "" & LastUpdated & ","
                strQuery = strQuery & "'" & QuoteText(LastUpdatedBy) & "',"
                ' TransactionAmount and IsVoid are written unquoted, so they must be numeric text.
                strQuery = strQuery & TransactionAmount & ","
                strQuery = strQuery & "'" & QuoteText(ParentAccountID) & "',"
                strQuery &= IsVoid
                strQuery &= ");"
                Return strQuery
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Build errors are logged and rethrown inside InsertAPTransactionQuery, but errors while
        ''' executing are only logged here and not rethrown, unlike UpdateAPTransaction.
        ''' </summary>
        Public Sub InsertAPTransaction()
            Dim strQuery As String = InsertAPTransactionQuery()
            Try
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the editable header fields but leaves the type, CheckID, CreatedOn and IsVoid
        ''' unchanged. No ID is generated here, so an empty APTransactionID makes GuidText throw.
        ''' </summary>
        Public Function UpdateAPTransactionQuery() As Object
            Dim strQuery As String = "UPDATE APTransactionTable SET "
            strQuery = strQuery & "TransactionDate=" & TransactionDate & ","
            strQuery = strQuery & "Ref='" & Ref & "',"
            If Me.PayeeType = -1 Then
                strQuery &= "PayeeType=null,"
            Else
                strQuery = strQuery & "PayeeType=" & Me.PayeeType & ","
            End If
            strQuery = strQuery & "PayeeID='" & QuoteText(PayeeID) & "',"
            strQuery = strQuery & "TransactionMemo='" & QuoteText(TransactionMemo) & "',"
            strQuery = strQuery & "TransactionAmount=" & TransactionAmount & ","
            strQuery = strQuery & "LastUpdated=" & LastUpdated & ","
            strQuery = strQuery & "LastUpdatedBy='" & QuoteText(LastUpdatedBy) & "',"
            strQuery = strQuery & "ParentAccountID='" & QuoteText(ParentAccountID) & "'"
            strQuery &= " WHERE APTransactionID="
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strQuery = strQuery & " {guid {" & GuidText(APTransactionID) & "}};"
            Else
                strQuery = strQuery & " '{" & GuidText(APTransactionID) & "}';"
            End If
            Return strQuery
        End Function

        ''' <summary>
        ''' Execution errors are logged and rethrown.
        ''' </summary>
        Public Sub UpdateAPTransaction()
            Try
                Dim strQuery As String = UpdateAPTransactionQuery()
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' A row is removed only when both the ID and the type match, so a header with the same ID
        ''' but another type stays. Errors are logged and not rethrown.
        ''' </summary>
        Public Sub DeleteDiscountAPTransaction(ByVal apTransaction_ID As String, ByVal discType As TransactionType)
            Dim strQuery As String
            Try
                strQuery = "DELETE FROM APTransactionTable WHERE APTransactionID = "
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & GuidText(apTransaction_ID) & "}}"
                Else
                    strQuery = strQuery & " '{" & GuidText(apTransaction_ID) & "}'"
                End If
                strQuery = strQuery & " AND TransactionType = " & discType & " ;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' The parameter hides the field of the same name, so the row deleted is the one passed in,
        ''' not this object's. Only the header row is deleted here. Errors are logged and not
        ''' rethrown.
        ''' </summary>
        Public Sub DeleteAPTransaction(ByVal APTransactionID As String)
            Dim strQuery As String
            Try
                strQuery = "DELETE FROM APTransactionTable WHERE APTransactionID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & GuidText(APTransactionID) & "}};"
                Else
                    strQuery = strQuery & " '{" & GuidText(APTransactionID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Refreshes the object's LastUpdated and LastUpdatedBy before building the query, so those
        ''' fields change even if the update then fails. The APTransactionID and TransactionAmount
        ''' parameters hide the fields of the same names.
        ''' </summary>
        Public Sub UpdateTransactionForVoid(ByVal APTransactionID As String, ByVal TransactionAmount As String, ByVal IsVoid As Short, Optional ByVal isUnVoid As Boolean = False)
            Dim strQuery As String = String.Empty
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
            End If
            Try
                strQuery = "Update APTransactionTable set "
                strQuery = strQuery & "TransactionAmount=" & TransactionAmount & ","
                strQuery = strQuery & "LastUpdated=" & LastUpdated & ","
                strQuery = strQuery & "LastUpdatedBy='" & QuoteText(LastUpdatedBy) & "',"
                ' IsVoid is written inside quotes, unlike in the insert query.
                strQuery = strQuery & "IsVoid='" & IsVoid & "'"
                ' Only voiding changes the memo; unvoiding leaves it as it is. "Voided" is
                ' appended with no space, so "Rent" becomes "RentVoided". JET keeps the first 100
                ' characters of the old memo, and the other provider converts both parts to
                ' varchar(100) before joining them.
                If Not isUnVoid Then
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        strQuery &= ",TransactionMemo=(Left(TransactionMemo, 100) & 'Voided')"
                    Else
                        strQuery &= ",TransactionMemo=(CONVERT(varchar(100), TransactionMemo) +CONVERT(varchar(100), 'Voided') )"
                    End If
                End If
                strQuery &= " where APTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strQuery = strQuery & " {guid {" & GuidText(APTransactionID) & "}}"
                Else
                    strQuery = strQuery & " '{" & GuidText(APTransactionID) & "}'"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuery)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                ' Unlike the two delete methods, this method rethrows after logging.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Does the same as the detail class's helper: Nothing becomes "", and each single quote is
        ''' doubled.
        ''' </summary>
        Private Shared Function QuoteText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Does the same as the detail class's helper: the text is normalized to the hyphenated
        ''' GUID form without braces, and invalid input throws.
        ''' </summary>
        Private Shared Function GuidText(ByVal value As String) As String
            Return Guid.Parse(value).ToString()
        End Function

    End Class

End Module
