' Stores budget accounts and their detail lines in the database by building SQL strings and
' running them on the connection held in the web session under "cnGlobal". BudgetAccount loads one
' row into its fields, writes the fields back, checks whether a name is already taken, returns
' rows as a DataTable, and deletes itself after first asking a BudgetAccountDetail to remove its
' child lines. BudgetAccountDetail holds the fields of one line and writes them with INSERT or
' UPDATE statements. IDs are wrapped in braces, and most text values are quoted by doubling single
' quotes. The session values "gs_DataProvider" and "gs_UserID" choose the literal syntax and fill
' the audit fields that inserts and updates stamp with the current UTC time.
Imports System.Data.SqlClient
Imports System.Math
Imports System
Imports System.Web

Partial Public Module mdlAP

#Region " Classes "

    Partial Public Class BudgetAccount

        ''' <summary>
        ''' Writes the current fields back to the row whose ID is _BudgetAccountID. It returns True
        ''' only when gf_ExecuteQuery reports a positive result, so an ID that matches no row gives
        ''' False. Any exception is logged and the method falls through to False. No return type is
        ''' declared, so callers receive a Boolean boxed as Object.
        ''' </summary>
        Public Function UpdateBudgetAccount()

            Try
                ' The audit fields are set before the SQL is built so that the statement carries
                ' the new values.
                LastUpdated = MakeUSDATE(System.DateTime.UtcNow, True)
                LastUpdatedBy = UCase(HttpContext.Current.Session("gs_UserID"))
                Dim strSQL As String = ""

                strSQL = "UPDATE BudgetAccount SET " & _
                         "Name='" & Replace(_Name, "'", "''") & "'," & _
                         "Description='" & gf_CleanString(_Description) & "', " & _
                         "BudgetCreatedBy='" & Replace(_BudgetCreatedBy, "'", "''") & "'," & _
                         "StartDate='" & MakeUSDATE(_StartDate, True) & "'," & _
                         "EndDate='" & MakeUSDATE(_EndDate, True) & "'," & _
                         " LastUpdated ='" & _LastUpdated & "', " & _
                         "LastUpdatedBy='" & Replace(_LastUpdatedBy, "'", "''") & "'"

                ' The braces around the ID match the GUID literal form that the other statements
                ' on this table use.
                strSQL += " WHERE BudgetAccountID='{" & Replace(_BudgetAccountID, "'", "''") & "}';"

                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL) > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Copies name, creator, description and dates from the first matching row into the fields.
        ''' An empty ID runs no query, and when no row matches, every field keeps its previous
        ''' value.
        ''' </summary>
        Public Sub GetBudgetAccount(ByVal BudgetAccountID As String)

            Dim dr As IDataReader = Nothing
            Dim strSQL As String
            Dim strLocalVar As String

            Try
                If BudgetAccountID = "" Then

                Else
                    strSQL = "SELECT * FROM BudgetAccount WHERE BudgetAccountID='{" & Replace(BudgetAccountID, "'", "''") & "}';"

                    dr = gf_ExecuteReader(strSQL, HttpContext.Current.Session("cnGlobal"))

                    If dr.Read Then
                        ' Concatenating with "" turns a DBNull column into an empty string, so a
                        ' NULL name does not throw.
                        _Name = dr("Name") & ""

                        _BudgetCreatedBy = dr("BudgetCreatedBy") & ""

                        strLocalVar = dr("Description") & ""

                        ' Only a non-empty description goes through CRTF2Text; an empty one is
                        ' stored as String.Empty without the call.
                        If strLocalVar.Length > 0 Then
                            _Description = CRTF2Text(strLocalVar)
                        Else
                            _Description = String.Empty
                        End If

                        ' Each date field is left unchanged when its column is NULL, so a value
                        ' from an earlier load can remain.
                        If Not IsDBNull(dr("StartDate")) Then
                            _StartDate = dr("StartDate")
                        End If
                        If Not IsDBNull(dr("EndDate")) Then
                            _EndDate = dr("EndDate")
                        End If

                    End If
                    ' Finally calls gp_CloseReader again, which also covers exceptions thrown
                    ' after the reader was opened.
                    gp_CloseReader(dr)

                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            Finally
                gp_CloseReader(dr)
            End Try

        End Sub

        ''' <summary>
        ''' Deletes the child detail lines first, and then the parent row. The result of the child
        ''' delete is not checked. A history record is added only when the parent delete affects a
        ''' row. There is no Try block, so database errors reach the caller.
        ''' </summary>
        Public Function DeleteBudgetAccount() As Boolean
            Dim strSQL As String
            Dim BAD As New BudgetAccountDetail

            BAD.BudgetAccountID = _BudgetAccountID
            BAD.DeleteBudgetAccountDetails()

            strSQL = "DELETE From BudgetAccount WHERE BudgetAccountID='{" & Replace(_BudgetAccountID, "'", "''") & "}';"

            If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL) > 0 Then
                ' Passes the constant 1, the table name, the ID twice and the session user to
                ' gp_ChangeIDHistoryAddRecord.
                gp_ChangeIDHistoryAddRecord(1, "BudgetAccount", _BudgetAccountID, _BudgetAccountID, HttpContext.Current.Session("gs_UserID").ToString)
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Returns every row when _BudgetAccountID is empty; otherwise it returns only the matching
        ''' row.
        ''' </summary>
        Public Function GetBudgetAccountTable() As DataTable
            Dim sql As String
            sql = "SELECT * FROM BudgetAccount"

            If _BudgetAccountID <> "" Then
                sql += " WHERE BudgetAccount.BudgetAccountID ="
                ' The provider value is tested here for exactly "SQL", while IsNameExistsAlready
                ' upper-cases it and tests for "JET". A value such as "sql" therefore gets the
                ' Access literal here and the braced string literal there.
                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    sql += "'{" & Replace(_BudgetAccountID, "'", "''") & "}'; "
                Else 'Access
                    sql += "{guid {" & AccessGuidText(_BudgetAccountID) & "}}; "
                End If
            End If

            ' The session connection is converted to OleDbConnection; a connection of another type
            ' makes this assignment throw.
            Dim cn As OleDb.OleDbConnection = HttpContext.Current.Session("cnGlobal")
            Return gf_GetDataTable2(cn, sql, True)

        End Function


        ''' <summary>
        ''' Counts rows that share _Name. When isNewMode is False, the account's own row is
        ''' excluded, so saving an existing account under its unchanged name does not count as a
        ''' duplicate. Returns True for any count above zero.
        ''' </summary>
        Public Function IsNameExistsAlready(Optional ByVal isNewMode As Boolean = True) As Boolean
            Dim strSQL As String = ""
            ' The count is narrowed into Int16, so a count above 32767 throws OverflowException.
            Dim iExit As Int16


            If isNewMode Then
                strSQL = "SELECT count(BudgetAccountID) FROM BudgetAccount WHERE Name = '" & Replace(_Name, "'", "''") & "' "

            Else

                strSQL = "SELECT count(BudgetAccountID) FROM BudgetAccount WHERE Name = '" & Replace(_Name, "'", "''") & "' AND BudgetAccountID <> "

                ' Jet takes the {guid {...}} literal; any other provider gets the braced string
                ' form.
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    strSQL += " {guid {" & AccessGuidText(_BudgetAccountID) & "}}"
                Else
                    strSQL += " '{" & Replace(_BudgetAccountID, "'", "''") & "}'"
                End If

                strSQL += ";"

            End If


            iExit = CInt(gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal")))

            If iExit > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Normalises an ID into Guid "D" format (lowercase, hyphenated, no braces) for the Access
        ''' guid literal. For example, "A1B2C3D4E5F60718293A4B5C6D7E8F90" becomes
        ''' "a1b2c3d4-e5f6-0718-293a-4b5c6d7e8f90". Text that does not parse becomes Guid.Empty.
        ''' </summary>
        Private Shared Function AccessGuidText(ByVal value As String) As String
            Dim parsed As Guid
            If Not Guid.TryParse(value, parsed) Then
                parsed = Guid.Empty
            End If
            Return parsed.ToString("D")
        End Function
    End Class

    Partial Public Class BudgetAccountDetail

        Private _BudgetAccountDetailID As String = String.Empty
        Private _BudgetAccountID As String = String.Empty
        Private _AccountID As String = String.Empty
        Private _ClassID As String = String.Empty
        Private _Memo As String = String.Empty
        Private _Amount As Double = 0.0
        Private _CreatedOn As Date = New Date
        Private _CreatedBy As String = String.Empty
        Private _LastUpdated As Date = New Date
        Private _LastUpdatedBy As String = String.Empty

        ''' <summary>
        ''' These objects are filled by GetBudgetDetailDataTableSchema and shared by later calls on
        ''' the same instance.
        ''' </summary>
        Private _ds_BD As DataSet = Nothing
        Private _dt_BD As DataTable = Nothing
        Private _da_BD As OleDb.OleDbDataAdapter = Nothing
        Private _cb_BD As OleDb.OleDbCommandBuilder = Nothing

        Public Property BudgetAccountDetailID() As String
            Get
                Return _BudgetAccountDetailID
            End Get
            Set(ByVal Value As String)
                _BudgetAccountDetailID = Value
            End Set
        End Property

        Public Property BudgetAccountID() As String
            Get
                Return _BudgetAccountID
            End Get
            Set(ByVal Value As String)
                _BudgetAccountID = Value
            End Set
        End Property

        Public Property AccountID() As String
            Get
                Return _AccountID
            End Get
            Set(ByVal Value As String)
                _AccountID = Value
            End Set
        End Property


        Public Property ClassID() As String
            Get
                Return _ClassID
            End Get
            Set(ByVal Value As String)
                _ClassID = Value
            End Set
        End Property


        Public Property Memo() As String
            Get
                Return _Memo
            End Get
            Set(ByVal Value As String)
                _Memo = Value
            End Set
        End Property

        Public Property Amount() As Double
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Double)
                _Amount = Value
            End Set
        End Property


        ''' <summary>
        ''' The property is nullable but the field is a plain Date, so the getter always returns a
        ''' value, and setting Nothing throws on conversion.
        ''' </summary>
        Public Property CreatedOn() As Nullable(Of Date)
            Get
                Return _CreatedOn
            End Get
            Set(ByVal value As Nullable(Of Date))
                _CreatedOn = value
            End Set
        End Property

        Public Property CreatedBy() As String
            Get
                Return _CreatedBy
            End Get
            Set(ByVal Value As String)
                _CreatedBy = Value
            End Set
        End Property

        Public Property LastUpdatedBy() As String
            Get
                Return _LastUpdatedBy
            End Get
            Set(ByVal Value As String)
                _LastUpdatedBy = Value
            End Set
        End Property

        Public Property LastUpdated() As Nullable(Of Date)
            Get
                Return _LastUpdated
            End Get
            Set(ByVal value As Nullable(Of Date))
                _LastUpdated = value
            End Set
        End Property

        ''' <summary>
        ''' Loads the result of sql into _dt_BD on the session connection. If the first Fill throws,
        ''' it waits one second and tries once more; a second failure propagates. It then binds a
        ''' new command builder to the adapter. OverwriteChanges makes the generated UPDATE and
        ''' DELETE commands match rows on the primary key alone.
        ''' </summary>
        Private Sub GetBudgetDetailDataTableSchema(ByVal sql As String)
            _ds_BD = New DataSet
            _dt_BD = New DataTable

            _da_BD = New OleDb.OleDbDataAdapter(sql, CType(HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection))
            Try
                _da_BD.Fill(_dt_BD)
            Catch ex As Exception
                Threading.Thread.Sleep(1000)
                _da_BD.Fill(_dt_BD)
            End Try

            If Not _cb_BD Is Nothing Then
                _cb_BD = Nothing
            End If
            _cb_BD = New OleDb.OleDbCommandBuilder(_da_BD)

            _cb_BD.ConflictOption = ConflictOption.OverwriteChanges

        End Sub

        ''' <summary>
        ''' Stamps the created and updated audit fields and inserts one line. _BudgetAccountDetailID
        ''' must already be set by the caller, because no ID is generated here. The memo goes to the
        ''' BudgetAccountMemo column, and _Amount is concatenated through its default string
        ''' conversion. The method returns True only on a positive result from gf_ExecuteQuery, and
        ''' logs any exception before returning False.
        ''' </summary>
        Public Function InsertBudgetAccountDetail()

            Dim strSQL As String
            Try
                ' The text from MakeUSDATE is converted back with CDate because the property is
                ' typed as a date.
                CreatedOn = CDate(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True))
                LastUpdated = CDate(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True))
                CreatedBy = UCase(HttpContext.Current.Session("gs_UserID"))
                LastUpdatedBy = UCase(HttpContext.Current.Session("gs_UserID"))

                strSQL = ""

                strSQL = "INSERT INTO BudgetAccountDetail(BudgetAccountDetailID,BudgetAccountID,AccountID,ClassID,BudgetAccountMemo,Amount,CreatedOn,LastUpdated,CreatedBy,LastUpdatedBy)" & _
                         " VALUES ('{" & Replace(_BudgetAccountDetailID, "'", "''") & "}','{" & Replace(_BudgetAccountID, "'", "''") & "}','" & Replace(_AccountID, "'", "''") & "','" & Replace(_ClassID, "'", "''") & "','" & Replace(_Memo, "'", "''") & "'," & _Amount & ","

                ' The SQL provider gets quoted date strings; every other provider gets #-delimited
                ' dates, as Access expects.
                If HttpContext.Current.Session("gs_DataProvider").ToUpper = "SQL" Then
                    strSQL += "'" & MakeUSDATE(_CreatedOn, True) & "','" & MakeUSDATE(_LastUpdated, True) & "','"
                Else
                    strSQL += "#" & MakeUSDATE(_CreatedOn, True) & "#,#" & MakeUSDATE(_LastUpdated, True) & "#,'"
                End If

                strSQL += Replace(_CreatedBy, "'", "''") & "','" & Replace(_LastUpdatedBy, "'", "''") & "');"

                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL) > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' With a BudgetAccountDetailID argument, only that line is updated. Without one, every
        ''' line under _BudgetAccountID gets the same values; for example, three lines under one
        ''' account would all receive the same AccountID, class, memo and amount. The parameter
        ''' shadows the property, so _BudgetAccountDetailID is never read here.
        ''' </summary>
        Public Function UpdateBudgetAccountDetail(Optional ByVal BudgetAccountDetailID As String = "")
            Dim strSQL As String
            Try
                LastUpdated = CDate(MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True))
                LastUpdatedBy = UCase(HttpContext.Current.Session("gs_UserID"))

                strSQL = ""

                ' LastUpdated is wrapped in single quotes for every provider and uses the Date's
                ' default string conversion, unlike the insert, which uses MakeUSDATE and #
                ' delimiters.
                strSQL = "UPDATE BudgetAccountDetail SET AccountID='" & Replace(_AccountID, "'", "''") & "'," & _
                                                      "BudgetAccountMemo='" & Replace(_Memo, "'", "''") & "', " & _
                                                      "ClassID='" & Replace(_ClassID, "'", "''") & "', " & _
                                                      "Amount=" & _Amount & "," & _
                         " LastUpdated ='" & _LastUpdated & "', " & _
                         "LastUpdatedBy='" & Replace(_LastUpdatedBy, "'", "''") & "'"

                If BudgetAccountDetailID <> "" Then
                    strSQL += " WHERE BudgetAccountDetailID='{" & Replace(BudgetAccountDetailID, "'", "''") & "}';"
                Else
                    strSQL += " WHERE BudgetAccountID='{" & Replace(_BudgetAccountID, "'", "''") & "}';"
                End If

                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strSQL) > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            Return False

        End Function
    End Class

#End Region

End Module
