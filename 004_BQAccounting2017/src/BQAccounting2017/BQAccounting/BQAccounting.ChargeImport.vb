' Posts one imported credit-card charge as a double entry: a header row in APTransactionTable and
' two APTransactionDetails rows that share the row's TransactionID. Every value is concatenated
' into SQL text. Strings pass through SqlLiteralText or inline quote doubling, amounts through
' Math.Abs and gf_CleanNumber, and dates through MakeUSDATE with delimiters chosen by
' _gs_DataProvider. The first detail row carries the debit and the second the credit, each of
' Math.Abs(Amount). The sign of Amount is therefore dropped, and the direction comes only from
' whether TransactionType is CCCREDIT. Errors go to gp_LogExceptionHandler and make the result
' False.
Imports System.Text
Imports BQAccounting2017.BQAccounting.BQAccounting

Namespace BQAccounting2017.BQAccounting
    Partial Public Class BQAccounting


        ''' <summary>
        ''' Reads TransactionID, TransactionType, PayeeID, PayeeType, Date, TransactionMemo, Amount,
        ''' ParentAccountID, AccountID and ClassID from drowCC. A Nothing row returns False without
        ''' running any statement.
        ''' </summary>
        Public Function CreateCCChargeForImport(drowCC As DataRow, Optional HasTE As Boolean = False) As Boolean
            Dim lblnresult As Boolean = False
            Try
                If Not drowCC Is Nothing Then
                    Dim sb As New StringBuilder
                    sb.Append("INSERT INTO APTransactionTable ")
                    sb.Append(" ([APTransactionID],[TransactionType],[PayeeID],[PayeeType],[TransactionDate],[CreatedOn],[TransactionMemo],[LastUpdated],[LastUpdatedBy],[TransactionAmount],[ParentAccountID]) ")
                    ' The imported TransactionID becomes the header key and is reused as
                    ' ApTransactionID on both detail rows, which ties the three rows together.
                    sb.Append(" SELECT  '" & SqlLiteralText(drowCC("TransactionID")) & "' ")
                    sb.Append(", " & CInt(drowCC("TransactionType")))
                    ' Concatenating with "" turns DBNull into "", so a missing or blank PayeeID
                    ' writes NULL for both payee columns and PayeeType is never read.
                    If (drowCC("PayeeID") & "") = "" Then
                        sb.Append(", NULL,NULL")
                    Else
                        sb.Append(", '" & SqlLiteralText(drowCC("PayeeID")) & "'," & CInt(drowCC("PayeeType")) & "")
                    End If
                    ' The provider test ignores case: "SQL" gets quoted date strings, and any
                    ' other provider gets #-delimited date literals; the same switch repeats for
                    ' every date below.
                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(CDate(drowCC("Date")), False) & "'")
                        ' CreatedOn and LastUpdated are stamped in UTC, while TransactionDate
                        ' keeps the row's own Date.
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow, False) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(CDate(drowCC("Date")), False) & "#")
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow, False) & "#")
                    End If
                    ' An empty or DBNull memo is stored as NULL; otherwise single quotes are
                    ' doubled inline, the same escaping SqlLiteralText applies.
                    If drowCC("TransactionMemo") & "" <> "" Then
                        sb.Append(" , '" & drowCC("TransactionMemo").ToString().Replace("'", "''") & "'")
                    Else
                        sb.Append(" ,NULL")
                    End If
                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow.ToString, True) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow.ToString, True) & "#")
                    End If
                    sb.Append(" ,'" & SqlLiteralText(_gs_UserID) & "'")
                    ' The header stores the absolute amount, e.g. an Amount of -25.5 is written as
                    ' 25.5, with a dot as decimal separator whatever the culture.
                    sb.Append(" ," & gf_CleanNumber(System.Convert.ToString(Math.Abs(drowCC("Amount")))))

                    sb.Append(" ,'" & SqlLiteralText(drowCC("ParentAccountID")) & "'")

                    ' The header insert's returned count is not checked; only the detail inserts
                    ' set the result.
                    Call gf_ExecuteQuery(sb.ToString, Nothing, 90)

                    ' Clearing lets the builder be reused; without it the next INSERT would be
                    ' appended to this one.
                    sb.Clear()

                    'Fix for Issue #801: To give transaction memo and amount for both lines in Register tab
                    sb.Append(" INSERT INTO APTransactionDetails (  ")
                    ' This column list has 25 entries, and the appends below must supply values in
                    ' exactly this order.
                    sb.Append(" [APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[Ref] ,[PayeeType],[PayeeID] ,[isCleared] ,[DebitAccountID],[CreditAccountID] ")
                    sb.Append("  ,[TransactionMemo],[DueDate] ,[DebitAmount],[CreditAmount],[LastUpdated],[LastUpdatedBy],[VendorBillID],[ItemRecordID],[AccountLineIDType] ")
                    sb.Append(" ,[AccountLineID] ,[CreatedOn],[ThisAccountID],[ReconID] ,[ClassID]   ,[HasTE]  ")
                    sb.Append(" ) ")
                    ' Each detail line gets a fresh GUID as its own key.
                    sb.Append(" SELECT '" & Guid.NewGuid.ToString & "', '" & SqlLiteralText(drowCC("TransactionID")) & "'")
                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(CDate(drowCC("Date")), False) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(CDate(drowCC("Date")), False) & "#")
                    End If
                    ' Both branches write the row's own type on this first line.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", " & TransactionType.CCCREDIT)
                    Else
                        sb.Append(", " & CInt(drowCC("TransactionType")))
                    End If

                    ' Supplies Ref as NULL, then PayeeType, PayeeID and isCleared as 0.
                    If (drowCC("PayeeID") & "") = "" Then
                        sb.Append(", NULL,NULL,NULL,0")
                    Else
                        sb.Append(", NULL," & CInt(drowCC("PayeeType")) & ",'" & SqlLiteralText(drowCC("PayeeID")) & "',0")
                    End If

                    ' Debit side: a CCCREDIT debits ParentAccountID, any other type debits
                    ' AccountID; CreditAccountID stays NULL on this line.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", '" & SqlLiteralText(drowCC("ParentAccountID")) & "',NULL")
                    Else
                        sb.Append(",'" & SqlLiteralText(drowCC("AccountID")) & "',NULL ")
                    End If
                    ' Supplies TransactionMemo together with a NULL DueDate.
                    If drowCC("TransactionMemo") & "" <> "" Then
                        sb.Append(", '" & drowCC("TransactionMemo").ToString().Replace("'", "''") & "',NULL")
                    Else
                        sb.Append(", NULL ,NULL ")
                    End If
                    ' DebitAmount gets the absolute amount and CreditAmount NULL, e.g. Amount
                    ' -25.5 debits 25.5.
                    sb.Append("," & gf_CleanNumber(System.Convert.ToString(Math.Abs(drowCC("Amount")))) & ",NULL ")

                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow.ToString, True) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow.ToString, True) & "#")
                    End If
                    sb.Append(", '" & SqlLiteralText(_gs_UserID) & "'")
                    ' VendorBillID, ItemRecordID, AccountLineIDType and AccountLineID are left
                    ' NULL.
                    sb.Append(" ,NULL ")
                    sb.Append(" , NULL ")
                    sb.Append(" , NULL ")
                    sb.Append(" , NULL ")

                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow.ToString, True) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow.ToString, True) & "#")
                    End If
                    ' ThisAccountID repeats the account debited on this line.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", '" & SqlLiteralText(drowCC("ParentAccountID")) & "'")
                    Else
                        sb.Append(",'" & SqlLiteralText(drowCC("AccountID")) & "'")
                    End If

                    sb.Append(", NULL ")
                    ' Only DBNull counts as a missing ClassID; an empty string is written as ''.
                    If drowCC("ClassID") IsNot DBNull.Value Then
                        sb.Append(",'" & SqlLiteralText(drowCC("ClassID")) & "'")
                    Else
                        sb.Append(",NULL ")
                    End If

                    ' With HasTE, -1 goes only to the line posting to AccountID, which is this
                    ' first line when the type is not CCCREDIT.
                    If HasTE AndAlso drowCC("TransactionType") <> TransactionType.CCCREDIT Then
                        sb.Append(", -1")
                    Else
                        sb.Append(", 0")
                    End If

                    ' True when the statement reports a positive count; the second detail insert
                    ' overwrites this value.
                    If gf_ExecuteQuery(sb.ToString, Nothing, 90) > 0 Then
                        lblnresult = True
                    Else
                        lblnresult = False
                    End If

                    sb.Clear()

                    sb.Append(" INSERT INTO APTransactionDetails (  ")
                    sb.Append(" [APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[Ref] ,[PayeeType],[PayeeID] ,[isCleared] ,[DebitAccountID],[CreditAccountID] ")
                    sb.Append("  ,[TransactionMemo],[DueDate] ,[DebitAmount],[CreditAmount],[LastUpdated],[LastUpdatedBy],[VendorBillID],[ItemRecordID],[AccountLineIDType] ")
                    sb.Append(" ,[AccountLineID] ,[CreatedOn],[ThisAccountID],[ReconID] ,[ClassID]   ,[HasTE]  ")
                    sb.Append(" ) ")
                    sb.Append(" SELECT '" & Guid.NewGuid.ToString & "', '" & SqlLiteralText(drowCC("TransactionID")) & "'")

                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(CDate(drowCC("Date")), False) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(CDate(drowCC("Date")), False) & "#")
                    End If
                    ' Opposite choice to the first line: either branch writes CCCREDIT, so the
                    ' second line of every charge carries that type.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", " & CInt(drowCC("TransactionType")))
                    Else
                        sb.Append(", " & TransactionType.CCCREDIT)
                    End If
                    If (drowCC("PayeeID") & "") = "" Then
                        sb.Append(", NULL,NULL,NULL,0")
                    Else
                        sb.Append(", NULL," & CInt(drowCC("PayeeType")).ToString() & ",'" & SqlLiteralText(drowCC("PayeeID")) & "',0")
                    End If
                    ' The credit side mirrors the debit. A non-credit charge of 25.5 debits
                    ' AccountID and credits ParentAccountID 25.5 each, so the two lines balance.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(",NULL, '" & SqlLiteralText(drowCC("AccountID")) & "'")
                    Else
                        sb.Append(",NULL,'" & SqlLiteralText(drowCC("ParentAccountID")) & "' ")
                    End If
                    If drowCC("TransactionMemo") & "" <> "" Then
                        sb.Append(", '" & drowCC("TransactionMemo").ToString().Replace("'", "''") & "',NULL")
                    Else
                        sb.Append(", NULL ,NULL ")
                    End If
                    ' DebitAmount is NULL and CreditAmount holds the same absolute amount as the
                    ' debit line.
                    sb.Append(",NULL," & gf_CleanNumber(System.Convert.ToString(Math.Abs(drowCC("Amount")))) & "")

                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow.ToString, True) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow.ToString, True) & "#")
                    End If
                    sb.Append(", '" & SqlLiteralText(_gs_UserID) & "'")
                    sb.Append(" ,NULL ")
                    sb.Append(" , NULL ")
                    sb.Append(" , NULL ")
                    sb.Append(" , NULL ")
                    If _gs_DataProvider.ToUpper() = "SQL" Then
                        sb.Append(" , '" & MakeUSDATE(Date.UtcNow.ToString, True) & "'")
                    Else
                        sb.Append(" , #" & MakeUSDATE(Date.UtcNow.ToString, True) & "#")
                    End If

                    ' ThisAccountID matches the account credited on this line.
                    If drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", '" & SqlLiteralText(drowCC("AccountID")) & "'")
                    Else
                        sb.Append(",'" & SqlLiteralText(drowCC("ParentAccountID")) & "' ")
                    End If
                    sb.Append(", NULL ")


                    If drowCC("ClassID") IsNot DBNull.Value Then
                        sb.Append(",'" & SqlLiteralText(drowCC("ClassID")) & "'")
                    Else
                        sb.Append(",NULL ")
                    End If

                    ' The condition is inverted from the first line, so with HasTE exactly one
                    ' line gets -1: the one posting to AccountID.
                    If HasTE AndAlso drowCC("TransactionType") = TransactionType.CCCREDIT Then
                        sb.Append(", -1")
                    Else
                        sb.Append(", 0")
                    End If

                    ' This last count decides the method's return value.
                    If gf_ExecuteQuery(sb.ToString, Nothing, 90) > 0 Then
                        lblnresult = True
                    Else
                        lblnresult = False
                    End If
                End If

            Catch ex As Exception
                ' A missing column, or a value that CDate or CInt cannot convert, also lands here
                ' and yields False.
                gp_LogExceptionHandler(ex)
                lblnresult = False
            End Try
            Return lblnresult
        End Function

        ''' <summary>
        ''' Converts any value to text and doubles single quotes so it fits inside a '...' SQL
        ''' literal, e.g. it's becomes it''s.
        ''' </summary>
        Private Shared Function SqlLiteralText(value As Object) As String
            Return System.Convert.ToString(value).Replace("'", "''")
        End Function

    End Class
End Namespace
