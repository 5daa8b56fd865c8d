' Builds and runs the accounts-payable SQL used to apply vendor bill credits, writing each
' statement in either the Jet (Access) or the SQL Server dialect according to the session's
' "gs_DataProvider" value. APCredit carries one credit's identifiers and amount in public fields
' that the caller fills before calling its methods. It lists available credits, adjusts a credit's
' balance, and records or updates the matching APCreditUsed row. APDiscount keeps an in-memory
' table of discounts per bill. All queries run on the session's "cnGlobal" connection, and most
' methods log exceptions instead of throwing them.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data


Partial Public Module mdlAP

    ''' <summary>
    ''' Turns a display name such as "GENJRNL Accrual" into the TransactionType member
    ''' "GENJRNL_Accrual", because enum names cannot hold spaces; names without a space are parsed
    ''' unchanged. The emptiness test uses the decoded text, but the mapping and the parse use the
    ''' raw argument.
    ''' </summary>
    Public Function gf_CleanTransactionType(ByVal ls_TransType As String) As TransactionType

        ' When the decoded text is empty the function ends without a Return, so the caller gets
        ' the enum's default value, zero.
        If String.IsNullOrEmpty(gf_CleanedHTMLDecode(ls_TransType)) = False Then

            If ls_TransType = "GENJRNL Accrual" Then
                ls_TransType = "GENJRNL_Accrual"
            End If

            If ls_TransType = "GENJRNL Cash" Then
                ls_TransType = "GENJRNL_Cash"
            End If

            If ls_TransType = "Retainer Applied" Then
                ls_TransType = "Retainer_Applied"
            End If
            If ls_TransType = "JRNL PARENT ENTRY" Then
                ls_TransType = "JRNL_PARENT_ENTRY"

            End If
            ' Enum.Parse is case-sensitive here and throws ArgumentException for a name that is
            ' not a member; the result is narrowed to Short and then converted back to
            ' TransactionType on return.
            Return CShort([Enum].Parse(GetType(TransactionType), ls_TransType))
        End If

    End Function

    ''' <summary>
    ''' Reports whether an AP transaction is void by reading its IsVoid column and returning True
    ''' only when that value's text is exactly "-1".
    ''' </summary>
    Public Function gf_IsCheckVoid(ByVal ApTransactionID As String) As Boolean

        ' SQL Server gets a quoted string with embedded quotes doubled, while Jet needs the {guid
        ' {...}} literal, so the id must parse as a GUID on that path.
        Dim query As String = "Select IsVoid  from ApTransactionTable Where APTransactionID =" &
                    If(HttpContext.Current.Session("gs_DataProvider").ToString().ToUpper() = "SQL", "'" + Replace(ApTransactionID, "'", "''") + "'", "{guid {" + FormatJetGuid(ApTransactionID) + "}}")

        ' Appending "" turns a null scalar into empty text, which then gives False.
        Dim value As String = CStr(gf_ExecuteQueryScalar(query, HttpContext.Current.Session("cnGlobal"))) + ""

        If value = "-1" Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Guid.Parse accepts the id with or without braces and throws FormatException otherwise. The
    ''' "D" format gives the bare 36-character hyphenated form, so callers can wrap it in their own
    ''' braces without doubling them.
    ''' </summary>
    Private Function FormatJetGuid(ByVal id As String) As String
        Return System.Guid.Parse(id).ToString("D")
    End Function


    ''' <summary>
    ''' Holds one vendor credit: VendorID and APAccountID scope the listing query, APTransactionID
    ''' names the credit row, and VendorBillID plus Amount describe how much of it is applied to
    ''' which bill.
    ''' </summary>
    Public Class APCredit

        Public VendorID As String
        Public APAccountID As String
        Public VendorBillID As String
        Public APTransactionID As String
        Public TransactionDate As String
        Public Amount As Double

        ''' <summary>
        ''' Both SELECTs of the UNION must keep the same six columns in the same order (SEL,
        ''' TransactionDate, Ref, Amount, AmounttoUse, APTransactionID), because GetBillCreditTable
        ''' and the payment grid rely on those names.
        ''' </summary>
        Public Function GetBillCreditQuery(Optional ByVal IsSchemaOnly As Boolean = False) As String
            Dim creditQuery As String
            ' Under Jet, CDBL(0) gives AmounttoUse a floating type rather than a literal-derived
            ' one; SQL Server uses 0.00.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then

                creditQuery = "SELECT  0 AS SEL,TransactionDate,Ref,TransactionAmount AS Amount, " +
                     "CDBL(0) AS AmounttoUse ,APTransactionID "
            Else
                creditQuery = "SELECT  0 AS SEL,TransactionDate,Ref,TransactionAmount AS Amount, " +
                      "0.00  AS AmounttoUse ,APTransactionID "
            End If

            creditQuery += "FROM APTransactionTable AP "
            If IsSchemaOnly = True Then

                ' WHERE 1=2 matches no rows, so the result carries only the column layout;
                ' GetBillCreditTable uses this to build an empty grid.
                creditQuery += " WHERE 1=2;"
            Else
                ' The first branch lists the vendor's BillCredit transactions posted to this AP
                ' account, each with its full TransactionAmount as Amount.
                creditQuery += " WHERE PayeeID='" & Replace(VendorID, "'", "''") & "' AND TransactionType=" & TransactionType.BillCredit

                creditQuery += " AND ParentAccountID='" & Replace(APAccountID, "'", "''") & "'"

                ' UNION ALL keeps duplicate rows, so a credit that appears in both sources is
                ' listed twice.
                creditQuery += " UNION ALL "
                creditQuery += " " & _
                "SELECT 0 AS SEL,TransactionDate,Ref," & _
                    IIf(HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL", "ISNULL(DebitAmount,0)", "IIF(ISNULL(DebitAmount),0,DebitAmount) ") &
                    " as Amount , 0.00  AS AmounttoUse ,APTransactionID " & _
                    "FROM APTransactionDetails   "
                ' The second branch adds journal parent-entry detail lines that debit this AP
                ' account for the vendor, where the vendor is both the account line and the payee
                ' with type 0.
                creditQuery += " WHERE TransactionType = " & TransactionType.JRNL_PARENT_ENTRY
                creditQuery += " AND ThisAccountID = '" & Replace(APAccountID, "'", "''") & "' "
                ' Jet's one-argument ISNULL returns a Boolean, so it needs IIF to substitute zero;
                ' SQL Server's two-argument ISNULL does that itself. Either way null or zero
                ' debits are dropped.
                creditQuery += IIf(HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL", " AND ISNULL(DebitAmount,0) > 0", " AND IIF(ISNULL(DebitAmount),0,DebitAmount) > 0")
                creditQuery += "  "
                creditQuery += " AND AccountLineID = '" & Replace(VendorID, "'", "''") & "' AND	AccountLineIDType = 0 AND PayeeID = " & _
                            " '" & Replace(VendorID, "'", "''") & "' AND PayeeType = 0 "

            End If


            Return creditQuery

        End Function

        ''' <summary>
        ''' Rewrites a BillCredit row's TransactionAmount: by default it replaces the amount with
        ''' creditBal, and with IsUpdateExistingAmount it adds creditBal, so a negative value lowers
        ''' the balance (for example 100 + -30 leaves 70).
        ''' </summary>
        Public Sub UpdateCreditTransaction(ByVal creditBal As Double, Optional ByVal IsUpdateExistingAmount As Boolean = False)
            Try
                Dim creditUpdateQuery As String
                creditUpdateQuery = "UPDATE APTransactionTable "

                If IsUpdateExistingAmount = True Then
                    creditUpdateQuery += "SET TransactionAmount= TransactionAmount + " & gf_ConvertNumToUSDecimal(creditBal) & ", "
                Else

                    creditUpdateQuery += "SET TransactionAmount=" & gf_ConvertNumToUSDecimal(creditBal) & ", "
                End If


                creditUpdateQuery += " LastUpdated = "

                ' The last-updated stamp is the current time in UTC, delimited with # for Jet and
                ' with quotes for SQL Server.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditUpdateQuery += "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#"
                Else
                    creditUpdateQuery += "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
                End If

                creditUpdateQuery &= ", LastUpdatedBy = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'"
                ' Filtering on PayeeID and the BillCredit type as well as the id means a
                ' mismatched VendorID updates no row.
                creditUpdateQuery += " WHERE PayeeID='" & Replace(VendorID, "'", "''") & "' AND TransactionType=" & TransactionType.BillCredit

                creditUpdateQuery &= " AND APTransactionID ="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditUpdateQuery += " {guid {" & FormatJetGuid(APTransactionID) & "}};"
                Else
                    ' The SQL Server path stores the id wrapped in braces inside the quotes, the
                    ' same form used by InsertCreditUsedEntry and UpdateCreditUsedEntry.
                    creditUpdateQuery += " '{" & Replace(APTransactionID, "'", "''") & "}';"
                End If

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), creditUpdateQuery)
            Catch ex As Exception
                ' Failures are logged and swallowed, so the caller cannot tell whether the row
                ' changed.
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Sub

        ' ''This function creates an empty datatable for bill credits. This structure is loaded in the grid for payment of bill
        Public Function GetBillCreditTable(Optional ByVal IsSchemaOnly As Boolean = False) As DataTable

            Try
                Dim creditSaveDT As DataTable
                Dim creditDT = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), GetBillCreditQuery(IsSchemaOnly), True)

                ' The DataColumnCollection name indexer returns Nothing for a missing column,
                ' which is how the code detects that CreditBalance still has to be added.
                If creditDT.Columns("CreditBalance") Is Nothing Then
                    Dim column As New DataColumn()

                    column.ColumnName = "CreditBalance"

                    column.DataType = Type.GetType("System.Decimal")

                    creditDT.Columns.Add(column)
                    ' The expression column recalculates whenever a row changes: Amount 100 with
                    ' AmounttoUse 30 shows CreditBalance 70.
                    creditDT.Columns("CreditBalance").Expression = "Amount-AmounttoUse"
                End If

                creditSaveDT = creditDT
                Return creditSaveDT

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                ' Returns Nothing on any failure, so callers must check before binding.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns every APCreditUsed row for the current VendorID, or Nothing if the query fails.
        ''' </summary>
        Public Function GetPreviousCredits() As DataTable

            Dim dt As DataTable
            Dim query As String
            Try
                query = "SELECT * FROM APCreditUsed WHERE VendorID='" & Replace(VendorID, "'", "''") & "'"
                dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.OleDb.OleDbConnection), query, True)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                Return Nothing
            End Try
            Return dt
        End Function

        ''' <summary>
        ''' Records that Amount of credit APTransactionID is applied to bill VendorBillID, under a
        ''' freshly generated CreditID.
        ''' </summary>
        Public Sub InsertCreditUsedEntry()

            Dim guid As Guid
            Dim creditID As String
            Dim creditInsertQuery As String = ""

            Try

                guid = System.Guid.NewGuid()
                creditID = guid.ToString()


                creditInsertQuery = "INSERT INTO APCreditUsed (CreditID, VendorID, BillCreditTransactionID, Amount, " & _
                        " VendorBillID,  PayBillTransactionID, TransactionDate, " & _
                        " CreatedOn, LastUpdated,  LastUpdatedBy) "
                creditInsertQuery &= "VALUES ("
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += " {guid {" & creditID & "}},"
                Else
                    creditInsertQuery += " '{" & creditID & "}',"
                End If

                creditInsertQuery += "'" & Replace(VendorID, "'", "''") & "',"
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += " {guid {" & FormatJetGuid(APTransactionID) & "}},"
                Else
                    creditInsertQuery += " '{" & Replace(APTransactionID, "'", "''") & "}',"
                End If

                creditInsertQuery += gf_ConvertNumToUSDecimal(Amount) & ","

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += " {guid {" & FormatJetGuid(VendorBillID) & "}},"
                Else
                    creditInsertQuery += " '{" & Replace(VendorBillID, "'", "''") & "}',"
                End If

                ' PayBillTransactionID is written as NULL on both providers; UpdateCreditUsedEntry
                ' only matches rows whose PayBillTransactionID is still NULL.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += "NULL" & ","
                Else
                    creditInsertQuery += "NULL" & ","
                End If

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    ' TransactionDate is formatted with MakeUSDATE's second argument False, unlike
                    ' the two timestamps that follow, which pass True.
                    creditInsertQuery += "#" & MakeUSDATE(TransactionDate, False) & "#"
                Else
                    creditInsertQuery += "'" & MakeUSDATE(TransactionDate, False) & "'"
                End If
                creditInsertQuery += ","

                ' CreatedOn and LastUpdated both get the current UTC time, computed separately.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "#"
                Else
                    creditInsertQuery += "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "'"
                End If

                creditInsertQuery += ","

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditInsertQuery += "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "#"
                Else
                    creditInsertQuery += "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "'"

                End If

                creditInsertQuery += "," & "'" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "');"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), creditInsertQuery)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Sub

        ''To update checks that are unmodified in the grid. The amount to pay can change based on the amount left to be paid on the 
        ''bills and the transaction date of the credit
        Public Sub UpdateCreditUsedEntry()
            Dim creditUpdateQuery As String
            Try
                ' The amount is written inside quotes, so it reaches the database as text rather
                ' than as a numeric literal.
                creditUpdateQuery = "UPDATE APCreditUsed SET Amount='" & gf_ConvertNumToUSDecimal(Amount)

                creditUpdateQuery += "', LastUpdated = "

                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditUpdateQuery += "#" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "#"
                Else
                    creditUpdateQuery += "'" & MakeUSDATE(System.TimeZone.CurrentTimeZone.ToUniversalTime(CDate(Now())), True) & "'"
                End If


                creditUpdateQuery += ", LastUpdatedBy = '" & Replace(CStr(HttpContext.Current.Session("gs_UserID")), "'", "''") & "'"
                creditUpdateQuery += " WHERE BillCreditTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditUpdateQuery += " {guid {" & FormatJetGuid(APTransactionID) & "}} "
                Else
                    creditUpdateQuery += " '{" & Replace(APTransactionID, "'", "''") & "}' "
                End If

                creditUpdateQuery += "AND VendorBillID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    creditUpdateQuery += " {guid {" & FormatJetGuid(VendorBillID) & "}} "
                Else
                    creditUpdateQuery += " '{" & Replace(VendorBillID, "'", "''") & "}' "
                End If
                ' Restricting to a NULL PayBillTransactionID leaves rows alone once they carry a
                ' payment id.
                creditUpdateQuery += " AND PayBillTransactionID IS NULL ;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), creditUpdateQuery)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Sub


    End Class

    ''' <summary>
    ''' Collects discounts per bill in a DataTable with one row per entry; the caller sets
    ''' VendorBillID, DiscountAmt and DiscountAccount before each add or edit.
    ''' </summary>
    Public Class APDiscount
        Public VendorBillID As String
        Public DiscountAccount As String
        Public DiscountAmt As Double
        Public DiscountTable As DataTable = Nothing

        ''' <summary>
        ''' Column order matters because AddNewDiscountEntry and EditDiscountEntry write the values
        ''' by position 0, 1 and 2.
        ''' </summary>
        Public Sub DiscountTableStructure()
            DiscountTable = New DataTable
            DiscountTable.Columns.Add("VendorBillID", Type.GetType("System.String"))
            DiscountTable.Columns.Add("DiscountAmount", Type.GetType("System.Double"))
            DiscountTable.Columns.Add("AccountID", Type.GetType("System.String"))

        End Sub

        Public Sub AddNewDiscountEntry()

            Try
                ' The table is created on first use, so adding works without calling
                ' DiscountTableStructure first.
                If DiscountTable Is Nothing Then DiscountTableStructure()

                Dim newDiscountRow As DataRow
                newDiscountRow = DiscountTable.NewRow()

                ' Nothing checks for an existing row with the same VendorBillID, so repeated adds
                ' create duplicates.
                newDiscountRow(0) = VendorBillID
                newDiscountRow(1) = DiscountAmt
                newDiscountRow(2) = DiscountAccount
                DiscountTable.Rows.Add(newDiscountRow)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try

        End Sub

        Public Sub EditDiscountEntry()
            Try
                ' Does nothing before the first add, since the table does not exist yet.
                If DiscountTable Is Nothing Then Exit Sub
                Dim selectDisc As DataRow() = DiscountTable.Select("VendorBillID='" & Replace(VendorBillID, "'", "''") & "'")
                ' Only the first matching row is changed; when none matches, indexing the empty
                ' array throws, and the exception is caught and logged.
                With selectDisc(0)
                    .BeginEdit()
                    .Item(1) = DiscountAmt
                    .Item(2) = DiscountAccount
                    .EndEdit()
                End With
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Declared without a return type, so it returns Object and the caller must cast it to
        ''' DataTable; it is Nothing until a discount has been added or DiscountTableStructure has
        ''' run.
        ''' </summary>
        Public Function GetDiscountTable()

            Return DiscountTable

        End Function

    End Class

    Partial Public Class APWriteChecks

#Region "Property Variables"

        ''' <summary>
        ''' These fields hold check values as text (Amount and the dates are Strings too), with only
        ''' PrintStatus, TaxIncluded and TaxAmountTotal typed numerically.
        ''' </summary>
        Protected CheckID As String
        Protected APTransactionID As String
        Protected CheckNumber As String
        Protected CheckDate As String
        Protected PayeeFullName As String
        Protected PayeeCompany As String
        Protected PayeeStreet1 As String
        Protected PayeeStreet2 As String
        Protected PayeeCity As String
        Protected PayeeState As String
        Protected PayeeZip As String
        Protected PayeeCountry As String
        Protected TransactionDate As String
        Protected Amount As String
        Protected PrintStatus As Short
        Protected TaxIncluded As Short
        Protected TaxAmountTotal As Double
        Protected LastUpdated As String
        Protected LastUpdatedBy As String

        ''' <summary>
        ''' Declared with Dim inside a class, these two fields are Private to APWriteChecks.
        ''' </summary>
        Dim clsAPTransaction As APTransaction
        Dim clsAPTransactionDetail As APTransactionDetails

#End Region

    End Class

End Module
