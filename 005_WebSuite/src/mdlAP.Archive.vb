Imports System.Web
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.Configuration
Imports System.Configuration.ConfigurationManager

Partial Public Module mdlAP

    Partial Public Class APTransactionDetailsArchive
        ''' <summary>
        ''' Guid.TryParse accepts the usual forms, with or without braces or hyphens. Callers run
        ''' this inside their Try blocks, so an invalid ID is logged, no SQL runs, and the caller
        ''' returns normally.
        ''' </summary>
        Private Shared Sub EnsureGuidFormat(ByVal value As String)
            Dim parsed As Guid
            If Not Guid.TryParse(value, parsed) Then
                Throw New ArgumentException("Invalid identifier format.")
            End If
        End Sub
        ''' <summary>
        ''' Copies every detail row of ApTransactionID whose HasTE is NULL or 0 into
        ''' APTransactionDetailsArchive, giving each copy a fresh archive ID. The HasTE = -1 rows
        ''' are handled earlier by InsertApTransactionDetailsArchive, which calls this method last.
        ''' </summary>
        Private Sub InsertBankAccountApTransactionDetailsArchive()
            If APTransDetailArchiveID = "" Then
                APTransDetailArchiveID = Guid.NewGuid.ToString()
            End If
            Dim lsSQL As String = String.Empty
            Try
                ' ApTransactionID is concatenated into every statement below, so it is checked
                ' first. A bad value reaches the Catch before any insert runs.
                EnsureGuidFormat(ApTransactionID)
                ' An INSERT ... SELECT maps columns by position. The 29 columns listed here
                ' therefore must line up with one generated ID followed by SELECT * from
                ' APTransactionDetails, in that table's column order.
                lsSQL = "INSERT INTO APTransactionDetailsArchive (APTransDetailArchiveID,APTransDetailID,ApTransactionID,TransactionDate,TransactionType,Ref,PayeeType,PayeeID,"
                lsSQL &= "isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,LastUpdated,LastUpdatedBy,VendorBillID,ItemRecordID,AccountLineIDType,"
                lsSQL &= "AccountLineID,CreatedOn,ThisAccountID,ReconID,ClassID,HasTE,CashRatio,IsTopRow,IsAdjustment) "
                ' The JET path reads the qualifying detail IDs first and then inserts them one at
                ' a time. Each copy gets its own GUID, built here as a {guid {...}} literal. The
                ' early Return skips the set-based statement below.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    Dim rsBank As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT APTransDetailID FROM APTransactionDetails WHERE ApTransactionID= {guid {" & ApTransactionID & "}} AND (HasTE IS NULL OR HasTE =0)")
                    For Each bankRow As DataRow In rsBank.Rows
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL & "SELECT {guid {" & Guid.NewGuid.ToString() & "}} AS APTransDetailArchiveID, * FROM APTransactionDetails WHERE APTransDetailID= {guid {" & bankRow("APTransDetailID").ToString() & "}}")
                    Next
                    Return
                End If
                ' NEWID() is evaluated once per selected row, so every copied row receives a
                ' distinct archive ID within a single statement.
                lsSQL &= "SELECT NEWID()"
                lsSQL &= " AS APTransDetailArchiveID, * "
                lsSQL &= " FROM APTransactionDetails "
                lsSQL &= " WHERE ApTransactionID="
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    lsSQL &= " {guid {" & ApTransactionID & "}}"
                Else
                    ' The ID goes in quoted and wrapped in braces, for example
                    ' '{3f2504e0-4f89-11d3-9a0c-0305e82c3301}'.
                    lsSQL &= " '{" & ApTransactionID & "}'"
                End If

                ' This filter complements HasTE = -1 in InsertApTransactionDetailsArchive.
                ' Together the two methods cover NULL, 0 and -1, and each of those values is
                ' archived by only one of them.
                lsSQL &= " AND (HasTE IS NULL OR HasTE =0)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
            Catch ex As Exception
                ' The False flag is passed through to gp_LogExceptionHandler, and the Sub then
                ' ends normally with nothing rethrown.
                gp_LogExceptionHandler(ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Archives the detail rows of one AP transaction in two passes. First, each row with HasTE
        ''' = -1 is matched against TimeEntry and ExpenseLog lines and copied once per match. Then
        ''' InsertBankAccountApTransactionDetailsArchive copies the remaining rows. Any exception
        ''' goes to the logger and is not raised, so callers cannot detect a partial archive.
        ''' </summary>
        Public Sub InsertApTransactionDetailsArchive(Optional ByVal DeleteTEEntries As Boolean = False)
            Dim lsSQL As String = String.Empty
            Try
                EnsureGuidFormat(ApTransactionID)
                Dim rsAPDetails As DataTable
                ' These are the rows tied to time or expense entries. Unlike the other queries,
                ' the ID here is quoted without braces.
                rsAPDetails = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM APTransactionDetails WHERE ApTransactionID='" & ApTransactionID & "' AND HasTE =-1")
                If rsAPDetails.Rows.Count > 0 Then
                    Dim lsAssignSQL As String
                    For Each row As DataRow In rsAPDetails.Rows
                        Dim rs As DataTable
                        lsAssignSQL = String.Empty
                        ' The amount is cost rate times hours, cast to DECIMAL(32,4), then rounded
                        ' to the session's DecimalPlacesForAmounts. For example, 12.5 × 3 with 2
                        ' places gives 37.50.
                        lsAssignSQL = "SELECT ROUND(CAST(TECostRate*aHours AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount,TEID AS ID FROM TimeEntry "
                        lsAssignSQL &= "WHERE ApTransactionID = "
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            lsAssignSQL &= " {guid {" & ApTransactionID & "}}"
                        Else
                            lsAssignSQL &= " '{" & ApTransactionID & "}'"
                        End If
                        ' This builds either "ClassID='{X}'" or "ClassID IS NULL". For ClassID ABC
                        ' the text is " AND ClassID='{ABC}'"; for an empty ClassID it is " AND
                        ' ClassID IS NULL". Both provider branches produce identical text.
                        lsAssignSQL &= " AND ClassID"
                        lsAssignSQL &= If(row("ClassID").ToString <> "", "='{", "")
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            lsAssignSQL &= If(row("ClassID").ToString() <> "", row("ClassID").ToString(), " IS NULL") & ""
                        Else
                            lsAssignSQL &= If(row("ClassID").ToString() <> "", row("ClassID").ToString(), " IS NULL") & ""
                        End If
                        lsAssignSQL &= If(row("ClassID").ToString <> "", "}'", "")
                        ' Entries are matched to the detail row by expense account equal to the
                        ' row's DebitAccountID, with quotes doubled.
                        lsAssignSQL += " AND ExpenseAccountID ='" & Replace(row("DebitAccountID").ToString(), "'", "''") & "'"
                        ' UNION merges the time and expense results into one (Amount, ID) list and
                        ' drops any exact duplicate pairs.
                        lsAssignSQL += " UNION "
                        ' Expense lines are priced the same way as time entries, as cost times
                        ' units rounded to the session's decimal places.
                        lsAssignSQL += "SELECT ROUND(CAST(ELCost*ElUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS Amount,ELID AS ID FROM ExpenseLog "
                        lsAssignSQL &= "WHERE ApTransactionID = "
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            lsAssignSQL &= " {guid {" & ApTransactionID & "}}"
                        Else
                            lsAssignSQL &= " '{" & ApTransactionID & "}'"
                        End If
                        lsAssignSQL &= " AND ClassID"
                        lsAssignSQL &= If(row("ClassID").ToString <> "", "='{", "")
                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                            lsAssignSQL &= If(row("ClassID").ToString() <> "", row("ClassID").ToString(), " IS NULL") & ""
                        Else
                            lsAssignSQL &= If(row("ClassID").ToString() <> "", row("ClassID").ToString(), " IS NULL") & ""
                        End If
                        lsAssignSQL &= If(row("ClassID").ToString <> "", "}'", "")
                        lsAssignSQL += " AND ExpenseAccountID ='" & Replace(row("DebitAccountID").ToString(), "'", "''") & "'"
                        rs = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsAssignSQL)

                        ' When no entry matches, nothing is archived for this detail row.
                        If rs.Rows.Count > 0 Then
                            ' With several matches, one archive row is written per match, and
                            ' DebitAmount is replaced by that match's Amount. For example, a
                            ' detail matched by entries of 20 and 30 yields two archive rows with
                            ' DebitAmount 20 and 30.
                            If rs.Rows.Count > 1 Then
                                For Each rw As DataRow In rs.Rows
                                    lsSQL = String.Empty
                                    lsSQL = "INSERT INTO APTransactionDetailsArchive (APTransDetailArchiveID,APTransDetailID,ApTransactionID,TransactionDate,TransactionType,Ref,PayeeType,PayeeID,"
                                    lsSQL &= "isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,LastUpdated,LastUpdatedBy,VendorBillID,ItemRecordID,AccountLineIDType,"
                                    lsSQL &= "AccountLineID,CreatedOn,ThisAccountID,ReconID,ClassID,HasTE,CashRatio,IsTopRow,IsAdjustment) "
                                    lsSQL &= "SELECT NEWID()"
                                    lsSQL &= " AS APTransDetailArchiveID, APTransDetailID,ApTransactionID,TransactionDate,TransactionType,Ref,PayeeType,PayeeID,"
                                    lsSQL &= "isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,"
                                    ' The match's amount is written as a literal in the
                                    ' DebitAmount position. The other columns are still read from
                                    ' the source detail row.
                                    lsSQL &= gf_ConvertNumToUSDecimal(rw("Amount").ToString)
                                    lsSQL &= "AS DebitAmount,CreditAmount,LastUpdated,LastUpdatedBy,VendorBillID,"
                                    ' When DeleteTEEntries is False, ItemRecordID becomes the
                                    ' matched entry's ID, linking the archive row to that time or
                                    ' expense line. When it is True, the source row's ItemRecordID
                                    ' is kept.
                                    If Not DeleteTEEntries Then
                                        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                            lsSQL &= " {guid {" & rw("ID").ToString() & "}}"
                                        Else
                                            lsSQL &= " '{" & rw("ID").ToString() & "}'"
                                        End If
                                        lsSQL &= " AS ItemRecordID,"
                                    Else
                                        lsSQL &= "ItemRecordID,"
                                    End If
                                    lsSQL &= "AccountLineIDType,AccountLineID,CreatedOn,ThisAccountID,ReconID,ClassID,HasTE,CashRatio,IsTopRow,IsAdjustment "
                                    lsSQL &= "FROM APTransactionDetails "
                                    ' The WHERE clause uses the outer detail row's ID, so every
                                    ' inserted copy in this loop comes from the same source row.
                                    lsSQL &= "WHERE APTransDetailID="
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        lsSQL &= " {guid {" & row("APTransDetailID").ToString() & "}}"
                                    Else
                                        lsSQL &= " '{" & row("APTransDetailID").ToString() & "}'"
                                    End If
                                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
                                Next
                            Else
                                lsSQL = String.Empty
                                lsSQL = "INSERT INTO APTransactionDetailsArchive (APTransDetailArchiveID,APTransDetailID,ApTransactionID,TransactionDate,TransactionType,Ref,PayeeType,PayeeID,"
                                lsSQL &= "isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,LastUpdated,LastUpdatedBy,VendorBillID,ItemRecordID,AccountLineIDType,"
                                lsSQL &= "AccountLineID,CreatedOn,ThisAccountID,ReconID,ClassID,HasTE,CashRatio,IsTopRow,IsAdjustment) "
                                lsSQL &= "SELECT NEWID()"
                                lsSQL &= " As APTransDetailArchiveID, APTransDetailID,ApTransactionID,TransactionDate,TransactionType,Ref,PayeeType,PayeeID,"
                                lsSQL &= "isCleared,DebitAccountID,CreditAccountID,TransactionMemo,DueDate,DebitAmount,CreditAmount,LastUpdated,LastUpdatedBy,VendorBillID,"
                                If Not DeleteTEEntries Then
                                    If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                        lsSQL &= " {guid {" & rs.Rows(0)("ID").ToString() & "}}"
                                    Else
                                        lsSQL &= " '{" & rs.Rows(0)("ID").ToString() & "}'"
                                    End If
                                    lsSQL &= " AS ItemRecordID,"
                                Else
                                    lsSQL &= "ItemRecordID,"
                                End If
                                lsSQL &= "AccountLineIDType,AccountLineID,CreatedOn,ThisAccountID,ReconID,ClassID,HasTE,CashRatio,IsTopRow,IsAdjustment "
                                lsSQL &= " FROM APTransactionDetails "
                                lsSQL &= " WHERE APTransDetailID="
                                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                                    lsSQL &= " {guid {" & row("APTransDetailID").ToString() & "}}"
                                Else
                                    lsSQL &= " '{" & row("APTransDetailID").ToString() & "}'"
                                End If
                                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
                            End If
                        End If
                    Next
                End If
                ' This runs even when no HasTE = -1 rows exist. It is skipped if an earlier
                ' statement threw, because control then jumps to the Catch.
                InsertBankAccountApTransactionDetailsArchive()
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            End Try
        End Sub
        ''' <summary>
        ''' Returns this transaction's archive rows, or Nothing when the ID is invalid or the query
        ''' fails. HasTE desc places 0 before -1.
        ''' </summary>
        Public Function GetAPTransactionDetailsArchive() As DataTable
            Try
                EnsureGuidFormat(ApTransactionID)
                Return gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select * FROM APTransactionDetailsArchive WHERE ApTransactionID='" & ApTransactionID & "' order by HasTE desc")
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Removes every archive row of the transaction in one statement. Failures are logged only.
        ''' </summary>
        Public Sub DeleteAPTransactionDetailsArchive()
            Try
                EnsureGuidFormat(ApTransactionID)
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "Delete From APTransactionDetailsArchive Where ApTransactionID='" & ApTransactionID & "'")
            Catch Excep As Exception
                gp_LogExceptionHandler(Excep, False)
            End Try
        End Sub
    End Class
    Partial Public Class BudgetAccount
        Private _BudgetAccountID As String = String.Empty
        Private _Name As String = String.Empty
        Private _Description As String = String.Empty
        ''' <summary>
        ''' Assigning Nothing to a Date gives its default value of 0001-01-01, so StartDate and
        ''' EndDate always carry a value even when never set.
        ''' </summary>
        Private _StartDate As Date = Nothing
        Private _EndDate As Date = Nothing
        Private _BudgetCreatedBy As String = String.Empty
        ''' <summary>
        ''' This stays Nothing until InsertBudgetAccount stamps it.
        ''' </summary>
        Private _CreatedOn As String = Nothing
        Private _CreatedBy As String = String.Empty
        Private _LastUpdated As String = Nothing
        Private _LastUpdatedBy As String = String.Empty

        Public Property BudgetAccountID() As String
            Get
                Return _BudgetAccountID
            End Get
            Set(ByVal value As String)
                _BudgetAccountID = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property
        Public Property BudgetCreatedBy() As String
            Get
                Return _BudgetCreatedBy
            End Get
            Set(ByVal value As String)
                _BudgetCreatedBy = value
            End Set
        End Property
        Public Property CreatedBy() As String
            Get
                Return _CreatedBy
            End Get
            Set(ByVal value As String)
                _CreatedBy = value
            End Set
        End Property
        Public Property LastUpdatedBy() As String
            Get
                Return _LastUpdatedBy
            End Get
            Set(ByVal value As String)
                _LastUpdatedBy = value
            End Set
        End Property
        ''' <summary>
        ''' The Nullable wrapper reads back the plain Date field, so the getter never returns null.
        ''' Setting Nothing throws instead of storing null.
        ''' </summary>
        Public Property StartDate() As Nullable(Of Date)
            Get
                Return _StartDate
            End Get
            Set(ByVal value As Nullable(Of Date))
                _StartDate = value
            End Set
        End Property
        Public Property EndDate() As Nullable(Of Date)
            Get
                Return _EndDate
            End Get
            Set(ByVal value As Nullable(Of Date))
                _EndDate = value
            End Set
        End Property
        Public Property CreatedOn() As String
            Get
                Return _CreatedOn
            End Get
            Set(ByVal value As String)
                _CreatedOn = value
            End Set
        End Property
        Public Property LastUpdated() As String
            Get
                Return _LastUpdated
            End Get
            Set(ByVal value As String)
                _LastUpdated = value
            End Set
        End Property
        ''' <summary>
        ''' Inserts the object as a new BudgetAccount row. It first stamps creation and update
        ''' fields with UTC time and the session user. It returns True only when the insert affects
        ''' at least one row, and False on zero rows or any logged exception.
        ''' </summary>
        Public Function InsertBudgetAccount() As Boolean
            Dim lsSQL As String
            Try
                Dim parsedID As Guid
                ' A non-GUID ID throws into the Catch, so the method returns False without running
                ' SQL.
                If Not Guid.TryParse(_BudgetAccountID, parsedID) Then
                    Throw New ArgumentException("Invalid identifier format.")
                End If
                ' UtcNow is read separately for each stamp, so CreatedOn and LastUpdated can
                ' differ by the time between the two reads.
                CreatedOn = MakeUSDATE(DateTime.UtcNow, True)
                LastUpdated = MakeUSDATE(DateTime.UtcNow, True)
                ' User IDs are stored in upper case, so "jdoe" in the session is saved as "JDOE".
                CreatedBy = UCase(HttpContext.Current.Session("gs_UserID"))
                LastUpdatedBy = UCase(HttpContext.Current.Session("gs_UserID"))
                lsSQL = ""
                lsSQL = "INSERT INTO BudgetAccount(BudgetAccountID,Name,Description,BudgetCreatedBy,StartDate,EndDate,CreatedOn,LastUpdated,CreatedBy,LastUpdatedBy)"
                ' The ID is wrapped in braces, single quotes in the name are doubled, and the
                ' description goes through gf_CleanString.
                lsSQL = lsSQL & " VALUES ('{" & _BudgetAccountID & "}','" & Replace(_Name, "'", "''") & "','" & gf_CleanString(_Description) & "',"

                ' An empty BudgetCreatedBy is stored as NULL rather than as an empty string.
                If _BudgetCreatedBy = "" Then
                    lsSQL = lsSQL & " NULL,"
                Else
                    lsSQL = lsSQL & "'" & Replace(_BudgetCreatedBy, "'", "''") & "',"
                End If
                ' The provider is upper-cased before comparing, so "sql" and "SQL" both take
                ' quoted date strings. Any other provider gets #-delimited Access date literals.
                If HttpContext.Current.Session("gs_DataProvider").ToUpper() = "SQL" Then
                    lsSQL = lsSQL & "'" & MakeUSDATE(_StartDate, True) & "','" & MakeUSDATE(_EndDate, True) & "','" & CreatedOn & "','"
                    lsSQL = lsSQL & LastUpdated & "','" & Replace(CreatedBy, "'", "''") & "','" & Replace(LastUpdatedBy, "'", "''") & "');"
                Else
                    lsSQL = lsSQL & "#" & MakeUSDATE(_StartDate, True) & "#,#" & MakeUSDATE(_EndDate, True) & "#,#" & CreatedOn & "#,#"
                    lsSQL = lsSQL & LastUpdated & "#,'" & Replace(CreatedBy, "'", "''") & "','" & Replace(LastUpdatedBy, "'", "''") & "');"
                End If
                ' gf_ExecuteQuery's result is compared to zero, so zero or a negative count
                ' returns False.
                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False)
            End Try
            Return False
        End Function

    End Class

End Module
