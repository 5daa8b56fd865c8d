Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web

Partial Public Module mdlAP


    Partial Public Class APTransactionDetails

        ''' <summary>
        ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example
        ''' it's becomes it''s. Nothing becomes an empty string, so the literal is '' rather than an
        ''' error. Every string column written by the methods below passes through here.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Builds, but does not run, an INSERT for the credit side of a transaction from the
        ''' instance's current fields. The caller must fill the fields first and pass the text to an
        ''' executor. Dates and amounts are appended raw, so they must already hold provider-ready
        ''' literal text.
        ''' </summary>
        Private Function GetCreditEntryQueryAP() As String
            Dim sSQLCmd As String = "Insert into APTransactionDetails ( [APTransDetailID],[ApTransactionID],[TransactionDate],[TransactionType],[Ref],[PayeeType],[PayeeID],[isCleared],[CreditAccountID],[TransactionMemo],[CreditAmount],[LastUpdated],[LastUpdatedBy],[CreatedOn],[ThisAccountID])"

            sSQLCmd = sSQLCmd & "Values ("


            ' The provider comes from the session key gs_DataProvider and is compared
            ' case-insensitively through UCase. JET gets the {guid {...}} literal form; any other
            ' provider gets the GUID as a braced, quoted string.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sSQLCmd = sSQLCmd & " {guid {" & APTransDetailID & "}},"
            Else
                sSQLCmd = sSQLCmd & " '{" & APTransDetailID & "}',"
            End If

            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sSQLCmd = sSQLCmd & " {guid {" & ApTransactionID & "}},"
            Else
                sSQLCmd = sSQLCmd & " '{" & ApTransactionID & "}',"
            End If

            sSQLCmd = sSQLCmd & "" & TransactionDate & ","
            sSQLCmd = sSQLCmd & TransactionType & ","
            sSQLCmd = sSQLCmd & "'" & SqlText(Ref) & "',"


            ' A PayeeType of -1 means no payee type and is written as SQL null instead of the
            ' number.
            If Me.PayeeType = -1 Then
                sSQLCmd = sSQLCmd & "null,"
            Else
                sSQLCmd = sSQLCmd & PayeeType & ","
            End If
            sSQLCmd = sSQLCmd & "'" & SqlText(PayeeID) & "',"
            sSQLCmd = sSQLCmd & "'" & isCleared & "',"
            sSQLCmd = sSQLCmd & "'" & SqlText(CreditAccountID) & "',"
            sSQLCmd = sSQLCmd & "'" & SqlText(TransactionMemo) & "',"
            sSQLCmd = sSQLCmd & "" & CreditAmount & ","
            sSQLCmd = sSQLCmd & "" & LastUpdated & ","
            sSQLCmd = sSQLCmd & "'" & SqlText(LastUpdatedBy) & "',"
            sSQLCmd = sSQLCmd & "" & CreatedOn & ","
            ' ThisAccountID is filled from CreditAccountID, so in this insert a credit row's
            ' own-account column matches its credit account.
            sSQLCmd = sSQLCmd & "'" & SqlText(CreditAccountID) & "'"

            sSQLCmd = sSQLCmd & ");"

            Return sSQLCmd

        End Function

        ''' <summary>
        ''' Updates detail rows of the transaction in ApTransactionID rather than one row by detail
        ''' ID. With isCredit False it sets the debit amount on rows matching the debit account, the
        ''' class, HasTE=-1 and, when given, VendorBillID. With isCredit True it sets the credit
        ''' amount and account on rows whose DebitAccountID is null. Errors are logged and not
        ''' rethrown, so a caller cannot tell a failed update from a successful one.
        ''' </summary>
        Public Sub UpdateAPTransactionDetails(Optional ByVal isCredit As Boolean = False, Optional ByVal VendorBillID As String = "")

            Try
                Dim sSQLCmd As String = String.Empty

                If isCredit = False Then 'updating debit entry
                    sSQLCmd = "Update APTransactionDetails set DebitAmount="
                    sSQLCmd &= DebitAmount & ","

                    sSQLCmd &= " LastUpdated="
                    sSQLCmd &= "" & LastUpdated & ","

                    sSQLCmd &= " LastUpdatedBy="
                    sSQLCmd &= "'" & SqlText(LastUpdatedBy) & "'"

                    ' Ref is only overwritten when non-empty. An empty or Nothing Ref leaves the
                    ' stored value as it is, since Nothing <> "" is False in Visual Basic string
                    ' comparison.
                    If Ref <> "" Then
                        sSQLCmd &= ",Ref ='" & SqlText(Ref) & "'"
                    End If

                    sSQLCmd &= " Where ApTransactionID="

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & ApTransactionID & "}}"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & ApTransactionID & "}'"
                    End If


                    ' The debit update only touches rows of this debit account; the trailing AND
                    ' leads into the class test built next.
                    sSQLCmd &= " AND DebitAccountID ='" & SqlText(DebitAccountID) & "'" & " AND "
                    sSQLCmd &= "ClassID "

                    ' The class test is assembled in three pieces. A set ClassID becomes ClassID
                    ' ='{value}' and an empty one becomes ClassID is null; for example ClassID A1
                    ' yields ClassID ='{A1}'.
                    sSQLCmd &= If(ClassID.ToString() <> "", "='{", "")

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd &= If(ClassID.ToString() <> "", SqlText(ClassID.ToString()), "is null")
                    Else
                        sSQLCmd &= If(ClassID.ToString() <> "", SqlText(ClassID.ToString()), "is null")
                    End If

                    sSQLCmd &= If(ClassID.ToString() <> "", "}'", "")


                    sSQLCmd &= " AND HasTE=-1"

                    ' When VendorBillID is supplied, the match narrows to that bill; with "" every
                    ' matching row of the transaction is updated.
                    If VendorBillID <> "" Then
                        sSQLCmd &= " AND VendorBillID ="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            sSQLCmd = sSQLCmd & " {guid {" & VendorBillID & "}}"
                        Else
                            sSQLCmd = sSQLCmd & " '{" & VendorBillID & "}'"
                        End If
                    End If

                Else 'updating crediting entry for AP Transaction

                    sSQLCmd = "Update APTransactionDetails set CreditAmount="
                    sSQLCmd = sSQLCmd & CreditAmount & ","

                    sSQLCmd &= " CreditAccountID="
                    sSQLCmd = sSQLCmd & "'" & SqlText(CreditAccountID) & "',"

                    sSQLCmd &= " ThisAccountID="
                    ' ThisAccountID is kept equal to CreditAccountID, as in the insert built by
                    ' GetCreditEntryQueryAP.
                    sSQLCmd = sSQLCmd & "'" & SqlText(CreditAccountID) & "',"

                    sSQLCmd &= " LastUpdated="
                    sSQLCmd &= "" & LastUpdated & ","

                    sSQLCmd &= " LastUpdatedBy="
                    sSQLCmd &= "'" & SqlText(LastUpdatedBy) & "'"

                    If Ref <> "" Then
                        sSQLCmd &= ",Ref ='" & SqlText(Ref) & "'"
                    End If

                    sSQLCmd &= " Where ApTransactionID="

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & ApTransactionID & "}}"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & ApTransactionID & "}'"
                    End If

                    ' Credit rows are picked out by having no debit account; rows whose
                    ' transaction type is 11 are left out of the update.
                    sSQLCmd = sSQLCmd & " AND DebitAccountID is null AND TransactionType <> " & 11 & ";"
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites one detail row identified by its own detail ID, copying that ID into
        ''' APTransDetailID first so the instance refers to the row afterwards. Unlike the other
        ''' overload, Ref is always written, even when empty, and ThisAccountID follows
        ''' DebitAccountID. Failures are logged and swallowed.
        ''' </summary>
        Public Sub UpdateAPTransactionDetails(ByVal APTransactionDetailsID As String)
            Try
                APTransDetailID = APTransactionDetailsID

                Dim sSQLCmd As String = "UPDATE APTRANSACTIONDETAILS SET "
                sSQLCmd = sSQLCmd & "TransactionDate=" & TransactionDate & ","
                sSQLCmd = sSQLCmd & "Ref='" & SqlText(Ref) & "',"
                If Me.PayeeType = -1 Then
                    sSQLCmd = sSQLCmd & "PayeeType=null,"
                Else
                    sSQLCmd = sSQLCmd & "PayeeType=" & PayeeType & ","
                End If
                sSQLCmd = sSQLCmd & "PayeeID='" & SqlText(PayeeID) & "',"
                sSQLCmd = sSQLCmd & "isCleared=" & isCleared & ","
                sSQLCmd = sSQLCmd & "DebitAccountID='" & SqlText(DebitAccountID) & "',"
                sSQLCmd = sSQLCmd & "ThisAccountID='" & SqlText(DebitAccountID) & "',"
                sSQLCmd = sSQLCmd & "TransactionMemo='" & SqlText(TransactionMemo) & "',"
                sSQLCmd = sSQLCmd & "DebitAmount=" & DebitAmount & ","
                sSQLCmd = sSQLCmd & "TransactionType=" & TransactionType & ","

                ' ClassID becomes '{value}' when set and null when empty. The closing piece also
                ' supplies the comma before LastUpdated, giving ClassID= null, or ClassID='{A1}',.
                sSQLCmd &= "ClassID="
                sSQLCmd &= If(ClassID.ToString() <> "", "'{", "")

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sSQLCmd &= If(ClassID.ToString() <> "", SqlText(ClassID.ToString()), " null")
                Else
                    sSQLCmd &= If(ClassID.ToString() <> "", SqlText(ClassID.ToString()), " null")
                End If
                sSQLCmd &= If(ClassID.ToString() <> "", "}',", ",")

                sSQLCmd = sSQLCmd & "LastUpdated=" & LastUpdated & ","
                sSQLCmd = sSQLCmd & "LastUpdatedBy='" & SqlText(LastUpdatedBy) & "'"

                sSQLCmd &= " Where APTransDetailID="

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sSQLCmd = sSQLCmd & " {guid {" & APTransactionDetailsID & "}};"
                Else
                    sSQLCmd = sSQLCmd & " '{" & APTransactionDetailsID & "}';"
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Passes the time entry to its own insert method with an empty argument; the caller must
        ''' set the entry's fields beforehand.
        ''' </summary>
        Public Sub InsertAPItemIntoTimeEntry(ByVal objItemTE As BQWS_TimeEntry.TimeEntry)
            objItemTE.InsertTimeEntry("")

        End Sub
        Public Sub InsertAPItemIntoExpenseLog(ByVal objItemEL As BQExpenseLog.ExpenseEntry)
            objItemEL.InsertExpenseLog("")

        End Sub


        ''' <summary>
        ''' Removes only those detail rows of one transaction whose type equals discType, leaving
        ''' the transaction's other rows. The IN list holds a single ID.
        ''' </summary>
        Public Sub DeleteDiscountAPTransactionDetails(ByVal apTransaction_ID As String, ByVal discType As TransactionType)

            Try
                Dim sSQLCmd As String = "DELETE FROM APTransactionDetails WHERE APTransactionID IN ("
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sSQLCmd = sSQLCmd & " {guid {" & apTransaction_ID & "}} "
                Else
                    sSQLCmd = sSQLCmd & " '{" & apTransaction_ID & "}' "
                End If

                sSQLCmd = sSQLCmd & ") AND TransactionType =" & discType & ";"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Unlinks or removes linked time and expense entries before deleting the detail rows, and
        ''' DeleteTEEntries governs both linked tables. DeleteAPItemInTE rethrows, so a failure
        ''' there lands in this Catch and neither the expense-log step nor the detail delete runs.
        ''' DeleteAPItemInEL swallows its own errors, so the details are still deleted after a
        ''' failed expense-log step.
        ''' </summary>
        Public Sub DeleteAPTransactionDetails(ByVal APTransactionID As String, ByVal DeleteTEEntries As Boolean)
            Try

                DeleteAPItemInTE(APTransactionID, DeleteTEEntries)
                DeleteAPItemInEL(APTransactionID, DeleteTEEntries)
                Dim sSQLCmd As String = "DELETE FROM APTransactionDetails WHERE ApTransactionID ="

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sSQLCmd = sSQLCmd & " {guid {" & APTransactionID & "}};"
                Else
                    sSQLCmd = sSQLCmd & " '{" & APTransactionID & "}';"
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        Public Sub DeleteAPItemInTE(ByVal APTransactionID As String, ByVal DeleteTEEntries As Boolean)
            Try
                Dim sSQLCmd As String = String.Empty
                ' With DeleteTEEntries False the time entries survive and only lose their link to
                ' the transaction; with True they are deleted.
                If DeleteTEEntries = False Then
                    sSQLCmd = "UPDATE TimeEntry Set APTransactionID=NULL WHERE APTransactionID = "

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & APTransactionID & "}};"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & APTransactionID & "}';"
                    End If
                Else
                    sSQLCmd = "DELETE FROM TimeEntry WHERE ApTransactionID ="

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & APTransactionID & "}};"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & APTransactionID & "}';"
                    End If
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                ' Rethrown after logging, so callers such as DeleteAPTransactionDetails stop at
                ' this step.
                Throw
            End Try
        End Sub

        Public Sub DeleteAPItemInEL(ByVal APTransactionID As String, ByVal DeleteTEEntries As Boolean)
            Dim sSQLCmd As String = String.Empty
            Try
                If DeleteTEEntries = False Then
                    ' Unlinking an expense entry also clears Reimbursable, ELPaid and DatePaid,
                    ' resetting its paid state; with True the rows are deleted outright.
                    sSQLCmd = "UPDATE ExpenseLog SET Reimbursable=0,ELPaid=0, DatePaid=NULL,APTransactionID=NULL WHERE APTransactionID = "

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & APTransactionID & "}};"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & APTransactionID & "}';"
                    End If
                Else
                    sSQLCmd = "DELETE FROM ExpenseLog WHERE ApTransactionID ="

                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        sSQLCmd = sSQLCmd & " {guid {" & APTransactionID & "}};"
                    Else
                        sSQLCmd = sSQLCmd & " '{" & APTransactionID & "}';"
                    End If
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
            Catch ex As Exception
                ' Unlike DeleteAPItemInTE, this Catch does not rethrow.
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

    End Class
End Module
