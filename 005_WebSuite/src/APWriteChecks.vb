Imports System.Data.OleDb
Imports WELLEZA.TLTETR
Imports System.Web

Partial Public Module mdlAP
    Partial Public Class APWriteChecks


        ''' <summary>
        ''' Restores a voided check's detail lines from the archive table, then clears that archive.
        ''' Each archived row is written back through UpdateAPTransactionDetailsForVoid. Rows
        ''' flagged HasTE also unwind or re-link their time or expense records. Rows with a credit
        ''' account also update the transaction header and call UpdateVoidCheck. The removed TE
        ''' debits are taken off the credit line in one statement after the loop. The archive rows
        ''' are deleted last.
        ''' </summary>
        Public Sub UnVoidCheck(ByVal APTransaction_ID As String, Optional ByVal DeleteTEEntries As Boolean = False)
            ' The constructor receives the transaction ID. The same object supplies the archived
            ' rows inside the With block and is used to delete them at the end of the method.
            Dim _objAPTransactionDetailsArchive As APTransactionDetailsArchive = _
                       New APTransactionDetailsArchive(APTransaction_ID)
            Dim _objAPTransactionDetails As APTransactionDetails = New APTransactionDetails
            Dim _objAPTransaction As APTransaction = New APTransaction
            ' IsExpense and TEAmtTotal are filled only by HasTE rows that have no ItemRecordID.
            ' They drive the credit-line adjustment after the loop.
            Dim IsExpense As Boolean = False
            Dim TEAmtTotal As Double = 0
            ' Set only from non-TE rows with a non-empty CreditAccountID, and the last such row
            ' wins. If no row sets it, the final credit update matches on the empty string.
            Dim CreditAccount As String = String.Empty
            Dim sqlTEAmtTotal As String
            Dim _dtlAPDetailsArchived As DataTable
            Dim tDebitAmount As Double
            Dim sqlqueryTE As String
            With _objAPTransactionDetailsArchive
                ' There is no leading dot, so this assigns the APTransactionID visible in the
                ' class or module, not a member of the archive object.
                APTransactionID = APTransaction_ID
                _dtlAPDetailsArchived = .GetAPTransactionDetailsArchive
                If _dtlAPDetailsArchived.Rows.Count > 0 Then
                    For Each dr As DataRow In _dtlAPDetailsArchived.Rows
                        ' -1 is the stored true value, so only rows flagged as coming from time or
                        ' expense entries take this branch.
                        If dr("HasTE").ToString = "-1" Then
                            Dim cn As OleDbConnection = HttpContext.Current.Session("cnGlobal")
                            ' Reloads every archive row sharing this detail ID. More than one row
                            ' means the detail was archived in pieces, and the pieces must be
                            ' recombined into one debit.
                            Dim dtAPDetailsArch As DataTable = gf_GetDataTable2(cn, "Select * FROM APTransactionDetailsArchive WHERE APTransDetailID='" & dr("APTransDetailID").ToString & "'", True)
                            If dtAPDetailsArch.Rows.Count > 0 Then
                                If dtAPDetailsArch.Rows.Count > 1 Then
                                    ' Compute returns an Object that is assigned to a Double. For
                                    ' example, archive rows of 40 and 60 restore the detail with a
                                    ' debit of 100. Every duplicate row visited by the outer loop
                                    ' repeats this with the same sum.
                                    tDebitAmount = dtAPDetailsArch.Compute("Sum(DebitAmount)", "")
                                    ' Only the debit is summed. The credit amount, cleared flag
                                    ' and memo come from the current archive row.
                                    _objAPTransactionDetails.UpdateAPTransactionDetailsForVoid(dr("APTransDetailID").ToString, _
                                                                          gf_ConvertNumToUSDecimal(tDebitAmount.ToString), _
                                                                          gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), _
                                                                          dr("isCleared").ToString, _
                                                                          dr("HasTE").ToString, True, dr("TransactionMemo").ToString)
                                Else
                                    _objAPTransactionDetails.UpdateAPTransactionDetailsForVoid(dr("APTransDetailID").ToString, _
                                                                            gf_ConvertNumToUSDecimal(dr("DebitAmount").ToString), _
                                                                            gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), _
                                                                            dr("isCleared").ToString, _
                                                                            dr("HasTE").ToString, True, dr("TransactionMemo").ToString)
                                End If
                                ' A TE row with no linked record is restored above and then
                                ' removed again here. Its debit is subtracted from the transaction
                                ' total and the check amount, and the detail row is deleted.
                                If dr("ItemRecordID").ToString = "" Then  'item the BO TE
                                    IsExpense = True
                                    ' Adds this row's own DebitAmount, not the summed debit from a
                                    ' split detail. For example, two such rows of 25 and 15 leave
                                    ' a total of 40.
                                    TEAmtTotal = TEAmtTotal + dr("DebitAmount")
                                    sqlTEAmtTotal = String.Empty
                                    sqlTEAmtTotal = String.Empty
                                    ' Statements are built as text. JET takes a {guid {...}}
                                    ' literal, and other providers take a quoted, brace-wrapped
                                    ' string. GuidText throws if the transaction ID is not a valid
                                    ' GUID.
                                    sqlTEAmtTotal = "Update APTransactionTable Set TransactionAmount=TransactionAmount-"
                                    sqlTEAmtTotal += gf_ConvertNumToUSDecimal(dr("DebitAmount").ToString)
                                    sqlTEAmtTotal += " where APTransactionID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlTEAmtTotal += " {guid {" & GuidText(APTransaction_ID) & "}}"
                                    Else
                                        sqlTEAmtTotal += " '{" & GuidText(APTransaction_ID) & "}'"
                                    End If
                                    ' Lowers the transaction header total by the removed debit.
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlTEAmtTotal)

                                    sqlTEAmtTotal = String.Empty
                                    sqlTEAmtTotal = "Update CheckDetails Set Amount=Amount-"
                                    sqlTEAmtTotal += gf_ConvertNumToUSDecimal(dr("DebitAmount").ToString)
                                    sqlTEAmtTotal += " where APTransactionID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlTEAmtTotal += " {guid {" & GuidText(APTransaction_ID) & "}}"
                                    Else
                                        sqlTEAmtTotal += " '{" & GuidText(APTransaction_ID) & "}'"
                                    End If
                                    ' Lowers the matching check amount by the same debit so the
                                    ' check and the transaction stay equal.
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlTEAmtTotal)


                                    sqlTEAmtTotal = String.Empty
                                    ' The detail ID is inserted exactly as read from the row,
                                    ' without passing through GuidText.
                                    sqlTEAmtTotal += "Delete from APTransactionDetails where APTransDetailID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlTEAmtTotal += " {guid {" & dr("APTransDetailID").ToString & "}}"
                                    Else
                                        sqlTEAmtTotal += " '{" & dr("APTransDetailID").ToString & "}'"
                                    End If
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlTEAmtTotal)

                                Else 'expense TE
                                    ' The linked record gets no amount changes. The same
                                    ' ItemRecordID is tried first as an ExpenseLog ELID and then
                                    ' as a TimeEntry TEID, so whichever table holds it is
                                    ' re-attached to this transaction.
                                    sqlqueryTE = String.Empty
                                    sqlqueryTE = "Update ExpenseLog set"
                                    sqlqueryTE += " ApTransactionID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlqueryTE += " {guid {" & GuidText(APTransaction_ID) & "}}"
                                    Else
                                        sqlqueryTE += " '{" & GuidText(APTransaction_ID) & "}'"
                                    End If
                                    ' The expense is also set back to Reimbursable = -1, the
                                    ' stored true value.
                                    sqlqueryTE += " , Reimbursable=-1 where ELID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlqueryTE += " {guid {" & dr("ItemRecordID").ToString & "}}"
                                    Else
                                        sqlqueryTE += " '{" & dr("ItemRecordID").ToString & "}'"
                                    End If
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlqueryTE)

                                    sqlqueryTE = String.Empty
                                    ' Only the transaction link is restored here. Time entries get
                                    ' no Reimbursable change.
                                    sqlqueryTE = "Update TimeEntry set"
                                    sqlqueryTE += " ApTransactionID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlqueryTE += " {guid {" & GuidText(APTransaction_ID) & "}}"
                                    Else
                                        sqlqueryTE += " '{" & GuidText(APTransaction_ID) & "}'"
                                    End If
                                    sqlqueryTE += " where TEID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        sqlqueryTE += " {guid {" & dr("ItemRecordID").ToString & "}}"
                                    Else
                                        sqlqueryTE += " '{" & dr("ItemRecordID").ToString & "}'"
                                    End If
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlqueryTE)

                                End If

                            End If

                        Else
                            ' Ordinary rows go straight back into the details table with their
                            ' archived amounts.
                            _objAPTransactionDetails.UpdateAPTransactionDetailsForVoid(dr("APTransDetailID").ToString, _
                                                                           gf_ConvertNumToUSDecimal(dr("DebitAmount").ToString), _
                                                                           gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), _
                                                                           dr("isCleared").ToString, _
                                                                           dr("HasTE").ToString, True, dr("TransactionMemo").ToString)
                            ' Only rows carrying a credit account adjust the transaction header
                            ' and the check. Debit-only rows stop after the restore above.
                            If dr("CreditAccountID").ToString <> "" Then
                                CreditAccount = dr("CreditAccountID").ToString
                                _objAPTransaction.UpdateTransactionForVoid(APTransaction_ID, _
                                                                gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), _
                                                                0, True)
                                ' The raw column Object is passed to UpdateVoidCheck, not the
                                ' converted text used in the call above.
                                Me.UpdateVoidCheck(dr("CreditAmount"))
                            End If
                        End If
                    Next
                    ' Takes the total of removed TE debits off the credit line for CreditAccount,
                    ' so credits again match the debits left. For example, a removed total of 40
                    ' lowers that credit by 40.
                    If IsExpense = True Then
                        sqlTEAmtTotal = String.Empty
                        sqlTEAmtTotal = "Update APTransactionDetails set CreditAmount=CreditAmount-" + gf_ConvertNumToUSDecimal(TEAmtTotal)
                        sqlTEAmtTotal += " where APTransactionID="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            sqlTEAmtTotal += " {guid {" & GuidText(APTransaction_ID) & "}}"
                        Else
                            sqlTEAmtTotal += " '{" & GuidText(APTransaction_ID) & "}'"
                        End If
                        sqlTEAmtTotal += " AND CreditAccountID='" + SqlText(CreditAccount) + "'"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlTEAmtTotal)
                    End If
                End If
            End With
            ' This sits outside the row-count check, so the archive delete runs even when no
            ' archived rows were found.
            _objAPTransactionDetailsArchive.DeleteAPTransactionDetailsArchive()
        End Sub

        ''' <summary>
        ''' Removes one line item worth Amount from a check transaction. With isAccountEntry,
        ''' RecordID is the detail row itself and is deleted directly. Otherwise RecordID is a time
        ''' or expense entry: its matching HasTE detail has its debit lowered, the detail is dropped
        ''' if it reaches zero, and the entry is deleted. Both paths then lower the transaction
        ''' total, the credit line for CreditAccountID and the check amount by Amount.
        ''' </summary>
        Public Sub DeleteLineItem(ByVal TransactionID As String, ByVal RecordID As String, ByVal Amount As Double, ByVal CreditAccountID As String, Optional ByVal isAccountEntry As Boolean = False)
            Dim sqlQuery As String = String.Empty
            Dim Q1 As String
            If isAccountEntry Then
                sqlQuery = "Delete From APTransactionDetails where APTransDetailID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & GuidText(RecordID) & "}};"
                Else
                    sqlQuery += " '{" & GuidText(RecordID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)
            Else
                sqlQuery = String.Empty
                ' Finds the HasTE detail that collected this entry. It must be on the same
                ' transaction, have the same class with nulls treated as empty, and debit the same
                ' account as the entry's expense account. The UNION covers time entries and
                ' expense logs with one query.
                sqlQuery = "Select ap.APTransDetailID as TDID from TimeEntry as t inner join APTransactionDetails as ap on t.ApTransactionID=ap.ApTransactionID " & _
                " where t.TEID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & GuidText(RecordID) & "}}"
                Else
                    sqlQuery += " '{" & GuidText(RecordID) & "}'"
                End If
                ' JET uses IIf/IsNull, and the other provider uses IsNull with a varchar(max)
                ' cast. Either way both ClassID sides compare as text, and a missing class on both
                ' sides counts as equal.
                sqlQuery += " and " & If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", "IIf(IsNull(t.ClassID),'',t.ClassID)=IIf(IsNull(ap.ClassID),'',ap.ClassID)", "IsNull(Cast(t.ClassID as varchar(max)),'')=IsNull(Cast(ap.ClassID as varchar(max)),'')") & " and t.ExpenseAccountID=ap.DebitAccountID and ap.HasTE=-1"
                sqlQuery += " Union "
                sqlQuery += "Select ap.APTransDetailID as TDID from ExpenseLog as e inner join APTransactionDetails as ap on e.ApTransactionID=ap.ApTransactionID " & _
                " where e.ELID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & GuidText(RecordID) & "}}"
                Else
                    sqlQuery += " '{" & GuidText(RecordID) & "}'"
                End If
                sqlQuery += " and " & If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", "IIf(IsNull(e.ClassID),'',e.ClassID)=IIf(IsNull(ap.ClassID),'',ap.ClassID)", "IsNull(Cast(e.ClassID as varchar(max)),'')=IsNull(Cast(ap.ClassID as varchar(max)),'')") & " and e.ExpenseAccountID=ap.DebitAccountID and ap.HasTE=-1"
                ' Q1 is the detail ID from the scalar query. It is placed unparsed into the next
                ' two statements.
                Q1 = gf_ExecuteQueryScalar(sqlQuery, HttpContext.Current.Session("cnGlobal"))
                sqlQuery = String.Empty
                ' Lowers the shared detail's debit by this entry's amount. For example, a debit of
                ' 100 minus 30 leaves 70, while 100 minus 100 leaves 0.
                sqlQuery = "Update APTransactionDetails Set DebitAmount=DebitAmount-"
                sqlQuery &= gf_ConvertNumToUSDecimal(Amount.ToString)
                sqlQuery += " where APTransDetailID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & Q1 & "}}"
                Else
                    sqlQuery += " '{" & Q1 & "}'"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)

                sqlQuery = String.Empty
                sqlQuery = "Delete From APTransactionDetails where APTransDetailID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & Q1 & "}}"
                Else
                    sqlQuery += " '{" & Q1 & "}'"
                End If
                ' The DebitAmount=0 filter deletes the detail only once no entries remain on it.
                ' Partly used details stay.
                sqlQuery += " And DebitAmount=0"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)

                sqlQuery = String.Empty
                ' RecordID is tried as both an ELID and a TEID, so one routine serves either kind
                ' of entry.
                sqlQuery = "Delete From ExpenseLog where ELID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & GuidText(RecordID) & "}};"
                Else
                    sqlQuery += " '{" & GuidText(RecordID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)
                sqlQuery = String.Empty
                sqlQuery = "Delete From TimeEntry where TEID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    sqlQuery += " {guid {" & GuidText(RecordID) & "}};"
                Else
                    sqlQuery += " '{" & GuidText(RecordID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)
            End If
            ' Shared by both modes: the header total, the credit line and the check amount each
            ' drop by the same Amount, so they stay consistent with the removed debit.
            sqlQuery = String.Empty
            sqlQuery = "Update APTransactionTable Set TransactionAmount=TransactionAmount-"
            sqlQuery &= gf_ConvertNumToUSDecimal(Amount.ToString)
            sqlQuery += " where APTransactionID="
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sqlQuery += " {guid {" & GuidText(TransactionID) & "}}"
            Else
                sqlQuery += " '{" & GuidText(TransactionID) & "}'"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)

            sqlQuery = String.Empty
            sqlQuery = "Update APTransactionDetails Set CreditAmount=CreditAmount-"
            sqlQuery &= gf_ConvertNumToUSDecimal(Amount.ToString)
            sqlQuery += " where APTransactionID="
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sqlQuery += " {guid {" & GuidText(TransactionID) & "}}"
            Else
                sqlQuery += " '{" & GuidText(TransactionID) & "}'"
            End If
            ' Only the credit line for the given account is reduced. Other credit lines on the
            ' transaction are left alone.
            sqlQuery += " AND CreditAccountID ='" & SqlText(CreditAccountID) & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)

            sqlQuery = String.Empty
            ' For example, a check of 500 with Amount 30 becomes 470, matching the new transaction
            ' total.
            sqlQuery = "Update CheckDetails Set Amount=Amount-"
            sqlQuery &= gf_ConvertNumToUSDecimal(Amount.ToString)
            sqlQuery += " where APTransactionID="
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                sqlQuery += " {guid {" & GuidText(TransactionID) & "}}"
            Else
                sqlQuery += " '{" & GuidText(TransactionID) & "}'"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sqlQuery)
        End Sub

        ''' <summary>
        ''' Guid.Parse accepts the common GUID layouts, with or without braces and hyphens. "D"
        ''' output is 36 lowercase characters with hyphens and no braces, so callers add their own
        ''' braces. Invalid text raises FormatException, and Nothing raises ArgumentNullException.
        ''' </summary>
        Private Shared Function GuidText(ByVal value As String) As String
            Return Guid.Parse(value).ToString("D")
        End Function


    End Class

End Module
