' Builds SQL UPDATE and DELETE statements for APTransactionDetails rows as text and runs each one
' through gf_ExecuteQuery on the session connection "cnGlobal". Every statement switches on the
' session value "gs_DataProvider": for "JET", dates are wrapped in # and GUIDs are written as
' {guid {...}}, while other providers get quoted dates and '{...}' strings. Each method catches
' its own exceptions and passes them to gp_LogExceptionHandler, so callers get no error back. The
' charge updates read instance fields rather than parameters, so those fields must be set first.
' The archive class only declares the matching row fields and stores a transaction ID.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Partial Public Module mdlAP
    Partial Class APTransactionDetails

        ''' <summary>
        ''' Only validates the amount. Decimal.Parse throws for text that is not an
        ''' invariant-culture number, such as "12,50" or "1,000" (NumberStyles.Float has no
        ''' thousands separator), while "12.50" passes. The original string is returned unchanged,
        ''' and the throw lands in the caller's Try, so no SQL runs.
        ''' </summary>
        Private Shared Function AmountText(ByVal amount As String) As String
            Decimal.Parse(amount, NumberStyles.Float, CultureInfo.InvariantCulture)
            Return amount
        End Function

        ''' <summary>
        ''' The ID parameter means different things by mode. When voiding it is a transaction ID and
        ''' matches every detail row of that transaction. When isUnVoid is True it is matched
        ''' against APTransDetailID, so only one row changes.
        ''' </summary>
        Public Sub UpdateAPTransactionDetailsForVoid(ByVal APTransactionID As String, ByVal DAmount As String, ByVal CAmount As String, ByVal Is_Clear As String, ByVal Has_TE As String, Optional ByVal isUnVoid As Boolean = False, Optional ByVal TransactionMemo As String = "")
            Dim StrSql As String = String.Empty
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' LastUpdated holds a complete SQL literal, delimiters included, built from the
                ' current time converted to UTC. The statement later concatenates it without
                ' adding quotes.
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            ' An empty amount or flag becomes "0". The CInt conversions for the flags run before
            ' the Try, so a non-numeric Is_Clear or Has_TE throws to the caller instead of being
            ' logged.
            DebitAmount = If(DAmount = "", "0", DAmount)
            CreditAmount = If(CAmount = "", "0", CAmount)
            isCleared = CInt(If(Is_Clear = "", "0", Is_Clear))
            HasTE = CInt(If(Has_TE = "", "0", Has_TE))
            Try
                StrSql = "Update APTransactionDetails set "
                StrSql = StrSql & "DebitAmount=" & AmountText(DebitAmount) & ","
                StrSql = StrSql & "CreditAmount=" & AmountText(CreditAmount) & ","
                StrSql = StrSql & "LastUpdated=" & LastUpdated & ","
                StrSql = StrSql & "LastUpdatedBy='" & SqlText(LastUpdatedBy) & "',"
                ' Voiding appends 'Voided' to the memo already stored. Jet keeps the first 100
                ' characters with Left, and other providers cast both parts to varchar(100).
                ' Unvoiding overwrites the memo with the supplied text, with single quotes
                ' doubled.
                If Not isUnVoid Then
                    StrSql = StrSql & If(UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET", "TransactionMemo=(Left(TransactionMemo, 100) & 'Voided'),", "TransactionMemo=(CONVERT(varchar(100), TransactionMemo) +CONVERT(varchar(100), 'Voided') ),")
                Else
                    StrSql = StrSql & "TransactionMemo='" & Replace(TransactionMemo, "'", "''") & "',"
                End If
                ' Both flags are written as quoted text, for example HasTE='0', so the database
                ' must convert them to the column type.
                StrSql = StrSql & "HasTE='" & HasTE & "',"
                StrSql = StrSql & "isCleared='" & isCleared & "'"
                If Not isUnVoid Then
                    StrSql = StrSql & " where APTransactionID="
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        ' GUID literal syntax differs by provider: Jet gets {guid {id}} and other
                        ' providers get '{id}'. The same pattern repeats in every WHERE clause
                        ' below.
                        StrSql = StrSql & " {guid {" & GuidText(APTransactionID) & "}}"
                    Else
                        StrSql = StrSql & " '{" & GuidText(APTransactionID) & "}'"
                    End If
                Else
                    StrSql = StrSql & " where APTransDetailID="
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        StrSql = StrSql & " {guid {" & GuidText(APTransactionID) & "}}"
                    Else
                        StrSql = StrSql & " '{" & GuidText(APTransactionID) & "}'"
                    End If
                End If

                ' Any failure, including a non-numeric amount rejected by AmountText, is logged
                ' and not rethrown.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Stamps the check number into Ref and the payment date into TransactionDate on every
        ''' detail row of the transaction. Single quotes in the check number are doubled, so 12'A is
        ''' written as '12''A'.
        ''' </summary>
        Public Sub UpdateAPTransactionDetailsForCheckNo(ByVal ApTransactionId As String, ByVal CheckNo As String, ByVal PaymentDate As String)
            Dim StrSql As String = String.Empty
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                ' The payment date is stored in the TransactionDate field as an already delimited
                ' literal. The detail-ID overload of UpdateChargeAPTransactionDetails concatenates
                ' that same field without delimiters.
                TransactionDate = "#" & MakeUSDATE(PaymentDate, False) & "#"
            Else
                TransactionDate = "'" & MakeUSDATE(PaymentDate, False) & "'"
            End If
            LastUpdatedBy = HttpContext.Current.Session("gs_UserID")
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                LastUpdated = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
            Else
                LastUpdated = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
            End If
            Try
                StrSql = "Update APTransactionDetails set "
                StrSql = StrSql & "Ref="
                StrSql = StrSql & "'" & Replace(CheckNo, "'", "''") & "',"
                StrSql = StrSql & "TransactionDate=" & TransactionDate & ","
                StrSql = StrSql & "LastUpdated=" & LastUpdated & ","
                StrSql = StrSql & "LastUpdatedBy='" & SqlText(LastUpdatedBy) & "'"
                StrSql = StrSql & " Where ApTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    StrSql = StrSql & " {guid {" & GuidText(ApTransactionId) & "}}"
                Else
                    StrSql = StrSql & " '{" & GuidText(ApTransactionId) & "}'"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Overwrites the memo on all rows of the transaction. Unlike the other updates, it leaves
        ''' LastUpdated and LastUpdatedBy untouched.
        ''' </summary>
        Public Sub UpdateApTransactionDetailsMemo(ByVal ApTransactionID As String, ByVal Memo As String)
            Dim StrSql As String = String.Empty
            Try
                StrSql = "Update APTransactionDetails set "
                StrSql = StrSql & "TransactionMemo="
                StrSql = StrSql & "'" & Replace(Memo, "'", "''") & "'"
                StrSql = StrSql & " Where ApTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    StrSql = StrSql & " {guid {" & GuidText(ApTransactionID) & "}}"
                Else
                    StrSql = StrSql & " '{" & GuidText(ApTransactionID) & "}'"
                End If
                StrSql = StrSql & ""
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' No SQL runs here. The time entry updates itself using its own current aHours value.
        ''' </summary>
        Public Sub UpdateAPItemIntoTimeEntry(ByVal objItemTE As BQWS_TimeEntry.TimeEntry)
            objItemTE.UpdateTimeEntry(objItemTE.aHours, True)
        End Sub

        ''' <summary>
        ''' Delegates entirely to the expense entry's own update.
        ''' </summary>
        Public Sub UpdateAPItemIntoExpenseLog(ByVal objItemEL As BQExpenseLog.ExpenseEntry)
            objItemEL.UpdateExpenseEntry()
        End Sub

        ''' <summary>
        ''' Removes only the transaction's rows flagged HasTE=-1, and rows with any other flag value
        ''' stay.
        ''' </summary>
        Public Sub DeleteItemApTransactionDetailsEntries(ByVal ApTransactionID As String)
            Dim StrSql As String = String.Empty
            Try
                StrSql = "Delete APTransactionDetails"
                StrSql = StrSql & " Where ApTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    StrSql = StrSql & " {guid {" & GuidText(ApTransactionID) & "}}"
                Else
                    StrSql = StrSql & " '{" & GuidText(ApTransactionID) & "}'"
                End If
                StrSql = StrSql & " and HasTE=-1"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Everything except VendorBillID comes from instance fields. Before calling, set
        ''' ApTransactionID, the amounts and accounts, Ref, ClassID, LastUpdatedBy, and LastUpdated
        ''' as a delimited literal, because LastUpdated is inserted raw.
        ''' </summary>
        Public Sub UpdateChargeAPTransactionDetails(Optional ByVal isCredit As Boolean = False, Optional VendorBillID As String = "")
            Try
                Dim StrSql As String = String.Empty
                ' The debit branch writes DebitAccountID into both DebitAccountID and
                ' ThisAccountID.
                If Not isCredit Then
                    StrSql = "Update APTransactionDetails set DebitAmount="
                    StrSql = StrSql & AmountText(DebitAmount) & ","
                    StrSql = StrSql & " DebitAccountID="
                    StrSql = StrSql & "'" & SqlText(DebitAccountID) & "',"
                    StrSql = StrSql & " ThisAccountID="
                    StrSql = StrSql & "'" & SqlText(DebitAccountID) & "',"
                    StrSql = StrSql & " LastUpdated="
                    StrSql = StrSql & "" & LastUpdated & ","
                    StrSql = StrSql & " LastUpdatedBy="
                    StrSql = StrSql & "'" & SqlText(LastUpdatedBy) & "'"
                    ' An empty Ref leaves the stored Ref as it is instead of blanking it.
                    If Ref <> "" Then
                        StrSql = StrSql & ",Ref ='" & Replace(Ref, "'", "''") & "'"
                    End If
                    StrSql = StrSql & " Where ApTransactionID="
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        StrSql = StrSql & " {guid {" & GuidText(ApTransactionID) & "}}"
                    Else
                        StrSql = StrSql & " '{" & GuidText(ApTransactionID) & "}'"
                    End If
                    ' The debit side only changes lines without a credit account, and skips
                    ' Discount lines.
                    StrSql += " AND CreditAccountID is null AND TransactionType <> " & mdlAP.TransactionType.Discount & ";"
                Else
                    ' The credit branch changes only the amount. The credit account and ClassID
                    ' are used to select rows, not to set them.
                    StrSql = "Update APTransactionDetails set CreditAmount="
                    StrSql = StrSql & AmountText(CreditAmount) & ","
                    StrSql = StrSql & " LastUpdated="
                    StrSql = StrSql & "" & LastUpdated & ","
                    StrSql = StrSql & " LastUpdatedBy="
                    StrSql = StrSql & "'" & SqlText(LastUpdatedBy) & "'"
                    If Ref <> "" Then
                        StrSql = StrSql & ",Ref ='" & Replace(Ref, "'", "''") & "'"
                    End If
                    StrSql = StrSql & " Where ApTransactionID="
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        StrSql = StrSql & " {guid {" & GuidText(ApTransactionID) & "}}"
                    Else
                        StrSql = StrSql & " '{" & GuidText(ApTransactionID) & "}'"
                    End If
                    ' ClassID picks the comparison: an empty value yields "ClassID is null", and a
                    ' GUID yields "ClassID ='{guid}'". Both providers use the quoted '{...}' form
                    ' here, not Jet's {guid {...}} syntax.
                    StrSql += " AND CreditAccountID ='" & SqlText(CreditAccountID) & "' AND "
                    StrSql += "ClassID "
                    StrSql += If(ClassID.ToString() <> "", "='{", "")
                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                        StrSql = StrSql & If(ClassID.ToString() <> "", GuidText(ClassID), "is null") & ""
                    Else
                        StrSql = StrSql & If(ClassID.ToString() <> "", GuidText(ClassID), "is null") & ""
                    End If
                    StrSql += If(ClassID.ToString() <> "", "}'", "")
                    ' Only rows flagged HasTE=-1 match. A non-empty VendorBillID narrows the match
                    ' to that bill.
                    StrSql += " AND HasTE=-1"
                    If VendorBillID <> "" Then
                        StrSql += " AND VendorBillID ="
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            StrSql = StrSql & " {guid {" & GuidText(VendorBillID) & "}}"
                        Else
                            StrSql = StrSql & " '{" & GuidText(VendorBillID) & "}'"
                        End If
                    End If

                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub
        ''' <summary>
        ''' Rewrites one row, selected by detail ID, from the instance fields, and also stores that
        ''' ID in APTransDetailID. Every listed column is overwritten, so fields left unset will
        ''' blank or zero the stored values.
        ''' </summary>
        Public Sub UpdateChargeAPTransactionDetails(ByVal APTransactionDetailsID As String)
            Try
                APTransDetailID = APTransactionDetailsID
                Dim StrSql As String = "UPDATE APTRANSACTIONDETAILS SET "
                ' TransactionDate is concatenated without delimiters, so it must already hold a #
                ' or ' wrapped literal like the one UpdateAPTransactionDetailsForCheckNo builds.
                StrSql = StrSql & "TransactionDate=" & TransactionDate & ","
                StrSql = StrSql & "Ref='" & Replace(Ref, "'", "''") & "',"
                ' A PayeeType of -1 is written as NULL, and any other value is written as a
                ' number.
                If Me.PayeeType = -1 Then
                    StrSql = StrSql & "PayeeType=null,"
                Else
                    StrSql = StrSql & "PayeeType=" & PayeeType & ","
                End If
                StrSql = StrSql & "PayeeID='" & SqlText(PayeeID) & "',"
                ' Here isCleared is written unquoted, unlike the quoted form in the void update.
                StrSql = StrSql & "isCleared=" & isCleared & ""
                ' CreditAccountID is written into both CreditAccountID and ThisAccountID,
                ' mirroring the debit branch of the other overload.
                StrSql = StrSql & ",CreditAccountID='" & SqlText(CreditAccountID) & "',"
                StrSql = StrSql & "ThisAccountID='" & SqlText(CreditAccountID) & "',"
                StrSql = StrSql & "TransactionMemo='" & Replace(TransactionMemo, "'", "''") & "',"
                StrSql = StrSql & "CreditAmount=" & AmountText(CreditAmount) & ","
                ' The TransactionType enum is written as its Short numeric value.
                StrSql = StrSql & " TransactionType=" & CShort(TransactionType) & ","
                StrSql = StrSql & "ClassID="
                ' An empty ClassID produces "ClassID= null," and a GUID produces
                ' "ClassID='{guid}',". As in the credit branch, both providers get the quoted
                ' form.
                StrSql = StrSql & If(ClassID.ToString() <> "", "'{", "")
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    StrSql = StrSql & If(ClassID.ToString() <> "", GuidText(ClassID), " null") & ""
                Else
                    StrSql = StrSql & If(ClassID.ToString() <> "", GuidText(ClassID), " null") & ""
                End If
                StrSql = StrSql & If(ClassID.ToString() <> "", "}',", ",")
                StrSql = StrSql & "LastUpdated=" & LastUpdated & ","
                StrSql = StrSql & "LastUpdatedBy='" & SqlText(LastUpdatedBy) & "'"
                StrSql = StrSql & " Where APTransDetailID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    StrSql = StrSql & " {guid {" & GuidText(APTransactionDetailsID) & "}};"
                Else
                    StrSql = StrSql & " '{" & GuidText(APTransactionDetailsID) & "}';"
                End If
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), StrSql)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Sub

    End Class

    Partial Class APTransactionDetailsArchive

        ''' <summary>
        ''' These protected fields mirror the detail table's columns with typed values, such as Date
        ''' for dates, Decimal for amounts and Short for flags. LastUpdated is the exception and
        ''' stays a String.
        ''' </summary>
        Protected APTransDetailArchiveID As String
        Protected APTransDetailID As String
        Protected ApTransactionID As String
        Protected TransactionDate As Date
        Protected TransactionType As TransactionType
        Protected Ref As String
        Protected PayeeType As Short
        Protected PayeeID As String
        Protected isCleared As Short
        Protected DebitAccountID As String
        Protected CreditAccountID As String
        Protected TransactionMemo As String
        Protected DueDate As Date
        Protected DebitAmount As Decimal
        Protected CreditAmount As Decimal
        Protected LastUpdated As String
        Protected LastUpdatedBy As String
        Protected VendorBillID As String
        Protected ItemRecordID As String
        Protected AccountLineIDType As Short
        Protected AccountLineID As String
        Protected CreatedOn As Date
        Protected ThisAccountID As String
        Protected ReconID As String
        Protected ClassID As String
        Protected HasTE As Short
        Protected CashRatio As Decimal
        Protected IsTopRow As Short
        Protected IsAdjustment As Short

        ''' <summary>
        ''' Sets only the transaction ID. Every other field keeps its type default (Nothing, 0 or
        ''' the minimum Date) until something assigns it.
        ''' </summary>
        Public Sub New(ByVal ApTransaction_ID As String)
            ApTransactionID = ApTransaction_ID
        End Sub
    End Class

End Module
