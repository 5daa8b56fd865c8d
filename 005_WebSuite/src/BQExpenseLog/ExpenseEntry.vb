Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Math


Namespace BQExpenseLog
    ''' <summary>
    ''' Represents one ExpenseLog row. Callers set the entry's fields, then call InsertExpenseLog,
    ''' UpdateExpenseEntry or DeleteExpenseEntry. Before writing, those methods take defaults from
    ''' the attached project, expense and employee tables and from the fee schedule. They also work
    ''' out the charge amount, check unit limits and the contract lock, and adjust the project's
    ''' running expense totals so they stay in step with the stored rows. ProjectTable, ExpenseTable
    ''' and EmployeeTable must hold rows before an insert, because their first rows are read without
    ''' further checks.
    ''' </summary>
    Public Class ExpenseEntry
        Private _ELID As String = String.Empty
        ''' <summary>
        ''' InsertExpenseLog passes this to fp_FeeSchedCheck. When True, the cost the caller entered
        ''' is kept instead of being replaced by the expense table cost or the fee schedule cost,
        ''' unless unit mode is on.
        ''' </summary>
        Public _ELNewEntry As Boolean = False
        ''' <summary>
        ''' When True, fp_FeeSchedCheck takes the fee schedule cost even for a new entry, so in unit
        ''' mode a matching schedule line always sets the per-unit rate.
        ''' </summary>
        Public _SELUnitMode As Boolean = False

        Private _EmployeeID As String = String.Empty
        Private _ProjectID As String = String.Empty
        Private _ExpID As String = String.Empty
        Private _ELDescription As String = String.Empty
        Private _ELCost As Double = 0
        Private _ELMarkup As Double = 0
        ''' <summary>
        ''' Integer flags in this class follow the database convention of -1 for yes and 0 for no.
        ''' Assigning True to an Integer stores -1, so the code compares these fields with True, -1
        ''' and 0 interchangeably.
        ''' </summary>
        Private _ELBillable As Integer = True
        Private _ELChgAmt As Double = 0
        Private _ELMemo As String = String.Empty
        Private _ELBilled As String = String.Empty
        ''' <summary>
        ''' CDate(Nothing) is the Date default value. DatePaid is compared against it to tell
        ''' whether a payment date was supplied, and SaveRecord and UpdateExpenseEntry fall back to
        ''' today's date when it was not.
        ''' </summary>
        Private _ELDate As Date = CDate(Nothing)
        Private _ELUnits As Double = 0
        Private _TransNumOld As String = String.Empty
        Private _ELMemoFlag As Integer = True
        Private _ELPosted As Integer = 0
        Private _ELFlag1 As Integer = True
        Private _ELFlag2 As Integer = True
        Private _ELFlag3 As Integer = True
        Private _ELTax1 As Double = 0
        Private _ELTax2 As Double = 0
        Private _ELTax3 As Double = 0
        Private _ELTaxFlag As Integer = True
        Private _Reimbursable As Integer = 0
        Private _ELPaid As Double = 0
        Private _isSub As Integer = 0
        Private _IsProduct As Integer = 0
        Private _LastUpdated As Date = CDate(Nothing)
        Private _QBLinkID As String = String.Empty
        Private _ApprovedBy As String = String.Empty
        Private _ApprovalStatus As Integer = 0
        ''' <summary>
        ''' Written to the WUD column on insert. It stays 1 unless GetExpenseEntryDetails loads a
        ''' stored value, and it becomes 0 when the stored value is null.
        ''' </summary>
        Private _WUD As Double = 1
        Private _SBALinkID As String = String.Empty
        Private _PTLinkID As String = String.Empty
        Private _MYOBLinkID As Integer
        Private _DatePaid As Date = CDate(Nothing)
        ''' <summary>
        ''' 99 means "not set" for both memo switches. SaveRecord leaves the column unassigned while
        ''' the value is still 99. In the journal test, 99 is not equal to False, so an untouched
        ''' switch still counts as on.
        ''' </summary>
        Private _ShowMemoOnInvoice As Integer = 99
        Private _ShowMemoOnJournal As Integer = 99
        Private _VendorBillID As String = String.Empty
        Private _ExpType As String
        Private _Other1 As String = String.Empty
        Private _Other2 As String = String.Empty
        Private _Other3 As String = String.Empty
        Private _Other4 As String = String.Empty
        Private _Other5 As String = String.Empty
        Private _Other6 As String = String.Empty
        Private _CreatedOn As Date = CDate(Nothing)
        Private _LineNumber As Integer = 0
        Private _ELXtra As Integer = 0

        ''' <summary>
        ''' All reads and writes go through this connection. _databaseType picks the literal syntax:
        ''' {guid {...}} and #date# for Access, quoted braced strings and quoted dates for SQL
        ''' Server.
        ''' </summary>
        Private _Connection As OleDbConnection = Nothing
        Private _databaseType As DataBaseType = DataBaseType.MSAccess

        ''' <summary>
        ''' _ds_EL holds only the table that GetExpenseEntryDetails loads. _dt_EL, _da_EL and _cb_EL
        ''' form the editable set: GetELDataTableSchema rebuilds it, and SaveRecord and
        ''' UpdateExpenseEntry write it back through _da_EL.Update.
        ''' </summary>
        Private _ds_EL As DataSet = Nothing
        Private _dt_EL As DataTable = Nothing
        Private _da_EL As OleDbDataAdapter = Nothing
        Private _cb_EL As OleDbCommandBuilder = Nothing
        Private _ProjectTable As DataTable = Nothing
        Private _ExpenseTable As DataTable = Nothing
        Private _EmployeeTable As DataTable = Nothing
        Private _ErrorMessage As String = String.Empty
        Private _ReturnMessage As String = String.Empty
        ''' <summary>
        ''' A comma-separated list of ELIDs created by the last insert. InsertExpenseLog clears it
        ''' on entry and then appends the one GUID it generates.
        ''' </summary>
        Private _InsertedGUIDArray As String = String.Empty
        ''' <summary>
        ''' When True, the contract checks in LockAtContractAmount, fp_OriginalAmount and
        ''' ff_ContractAmountSpentByCurrentEntry count only billable entries.
        ''' </summary>
        Private _EvaluateTEBillableOnly As Boolean = False
        ''' <summary>
        ''' Set to True when the contract lock rejects an insert or an update, so the caller knows
        ''' its displayed project figures should be reloaded.
        ''' </summary>
        Public lb_NeedsRefresh As Boolean = False
        Private _Classification As String = String.Empty

        ''' <summary>
        ''' When True, fp_FeeSchedCheck skips the markup from the expense table row. A markup from a
        ''' matching fee schedule line is still applied.
        ''' </summary>
        Public _EL_FromMobile As Boolean = False
        Private _PurchaseTaxRate As Double = 0
        Private _ELPurchaseTaxFlag As Boolean = False
        Private _ELIncomeAccountID As String = "" ' Defaulting Income A/c to blank.
        Private _ELExpenseAccountID As String = "" ' Defaulting Expense A/c to blank.
        Private _TransactionID As String = ""
        Private _ClassID As String = String.Empty
        Private _ClassName As String = String.Empty
        Private _APTransactionID As String = String.Empty
        Private _CurrencyID As String = String.Empty
        ''' <summary>
        ''' The default of 1 makes the division of ELCost in InsertExpenseLog an identity when the
        ''' employee has no currency.
        ''' </summary>
        Private _CurrencyMultiplier As Double = 1
        Private _ELCostForeign As Double = 0

        Public Property CurrencyID() As String
            Get
                Return _CurrencyID
            End Get
            Set(ByVal Value As String)
                _CurrencyID = Value
            End Set
        End Property

        Public Property CurrencyMultiplier() As String
            Get
                Return _CurrencyMultiplier
            End Get

            Set(ByVal value As String)
                _CurrencyMultiplier = value
            End Set
        End Property

        Public Property ELCostForeign() As String
            Get
                Return _ELCostForeign
            End Get
            Set(ByVal value As String)
                _ELCostForeign = value
            End Set
        End Property

        Public Property TransactionID() As String
            Get
                Return _TransactionID
            End Get
            Set(ByVal value As String)
                _TransactionID = value
            End Set
        End Property

        Public Property Other1() As String
            Get
                Return _Other1
            End Get
            Set(ByVal value As String)
                _Other1 = value
            End Set
        End Property
        Public Property Other2() As String
            Get
                Return _Other2
            End Get
            Set(ByVal value As String)
                _Other2 = value
            End Set
        End Property
        Public Property Other3() As String
            Get
                Return _Other3
            End Get
            Set(ByVal value As String)
                _Other3 = value
            End Set
        End Property
        Public Property Other4() As String
            Get
                Return _Other4
            End Get
            Set(ByVal value As String)
                _Other4 = value
            End Set
        End Property
        Public Property Other5() As String
            Get
                Return _Other5
            End Get
            Set(ByVal value As String)
                _Other5 = value
            End Set
        End Property
        Public Property Other6() As String
            Get
                Return _Other6
            End Get
            Set(ByVal value As String)
                _Other6 = value
            End Set
        End Property


        Public Property Billable() As Integer
            Get
                Return _ELBillable
            End Get
            Set(ByVal value As Integer)
                _ELBillable = value
            End Set
        End Property

        ''' <summary>
        ''' The setter also copies the first row's ProjectID into the entry, so an empty table
        ''' throws. The table is expected to hold the project this entry belongs to, and later code
        ''' reads its first row for rules such as PreventEL, AutoApproveEL and NoTax.
        ''' </summary>
        Public Property ProjectTable() As DataTable
            Get
                Return _ProjectTable
            End Get
            Set(ByVal value As DataTable)
                _ProjectTable = value
                _ProjectID = _ProjectTable.Rows(0).Item("ProjectID")
            End Set
        End Property

        ''' <summary>
        ''' An empty table is ignored, which leaves the previous table and ExpID in place. Otherwise
        ''' the first row's ExpID becomes the entry's expense ID, overriding any ExpenseID set
        ''' earlier.
        ''' </summary>
        Public Property ExpenseTable() As DataTable
            Get
                Return _ExpenseTable
            End Get
            Set(ByVal value As DataTable)
                If value.Rows.Count > 0 Then
                    _ExpenseTable = value
                    _ExpID = _ExpenseTable.Rows(0).Item("ExpID")
                End If

            End Set
        End Property

        ''' <summary>
        ''' Works like ProjectTable: the first row's EmployeeID is copied, and an empty table
        ''' throws. InsertExpenseLog reads AutoApproveExpense from this first row.
        ''' </summary>
        Public Property EmployeeTable() As DataTable
            Get
                Return _EmployeeTable
            End Get
            Set(ByVal value As DataTable)
                _EmployeeTable = value
                _EmployeeID = _EmployeeTable.Rows(0).Item("EmployeeID")
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _ELDescription
            End Get
            Set(ByVal value As String)
                _ELDescription = value
            End Set
        End Property

        Public Property ELID() As String
            Get
                Return _ELID
            End Get
            Set(ByVal value As String)
                _ELID = value
            End Set
        End Property

        Public Property EmployeeID() As String
            Get
                Return _EmployeeID
            End Get
            Set(ByVal value As String)
                _EmployeeID = value
            End Set
        End Property

        Public Property ProjectID() As String
            Get
                Return _ProjectID
            End Get
            Set(ByVal value As String)
                _ProjectID = value
            End Set
        End Property

        Public Property ExpenseID() As String
            Get
                Return _ExpID
            End Get
            Set(ByVal value As String)
                _ExpID = value
            End Set
        End Property

        Public Property ELDate() As Date
            Get
                Return _ELDate
            End Get
            Set(ByVal value As Date)
                _ELDate = value
            End Set
        End Property

        Public Property CreatedOn() As Date
            Get
                Return _CreatedOn
            End Get
            Set(ByVal value As Date)
                _CreatedOn = value
            End Set
        End Property

        Public Property DatePaid() As Date
            Get
                Return _DatePaid
            End Get
            Set(ByVal value As Date)
                _DatePaid = value
            End Set
        End Property

        Public Property Memo() As String
            Get
                Return _ELMemo
            End Get
            Set(ByVal value As String)
                _ELMemo = value
                ' Keeps _ELMemoFlag in step with the text: a non-empty memo gives -1 and an empty
                ' one gives 0. Assigning Nothing throws at the Length check.
                If _ELMemo.Length > 0 Then
                    _ELMemoFlag = True
                Else
                    _ELMemoFlag = False
                End If
            End Set
        End Property

        Public Property Flag1() As Integer
            Get
                Return _ELFlag1
            End Get
            Set(ByVal value As Integer)
                _ELFlag1 = value
            End Set
        End Property

        Public Property Flag2() As Integer
            Get
                Return _ELFlag2
            End Get
            Set(ByVal value As Integer)
                _ELFlag2 = value
            End Set
        End Property

        Public Property Flag3() As Integer
            Get
                Return _ELFlag3
            End Get
            Set(ByVal value As Integer)
                _ELFlag3 = value
            End Set
        End Property

        Public Property Tax1() As Double
            Get
                Return _ELTax1
            End Get
            Set(ByVal value As Double)
                _ELTax1 = value
            End Set
        End Property

        Public Property Tax2() As Double
            Get
                Return _ELTax2
            End Get
            Set(ByVal value As Double)
                _ELTax2 = value
            End Set
        End Property

        Public Property Tax3() As Double
            Get
                Return _ELTax3
            End Get
            Set(ByVal value As Double)
                _ELTax3 = value
            End Set
        End Property

        Public Property ExpenseLogTaxFlag() As Integer
            Get
                Return _ELTaxFlag
            End Get
            Set(ByVal value As Integer)
                _ELTaxFlag = value
            End Set
        End Property

        Public Property ApprovedBy() As String
            Get
                Return _ApprovedBy
            End Get
            Set(ByVal value As String)
                _ApprovedBy = value
            End Set
        End Property

        Public Property ApprovalStatus() As Integer
            Get
                Return _ApprovalStatus
            End Get
            Set(ByVal value As Integer)
                _ApprovalStatus = value
            End Set
        End Property

        Public Property ShowMemoOnInvoice() As Boolean
            Get
                Return _ShowMemoOnInvoice
            End Get
            Set(ByVal value As Boolean)
                _ShowMemoOnInvoice = value
            End Set
        End Property

        Public Property ShowMemoOnJournal() As Boolean
            Get
                Return _ShowMemoOnJournal
            End Get
            Set(ByVal value As Boolean)
                _ShowMemoOnJournal = value
            End Set
        End Property

        Public Property VendorBillID() As String
            Get
                Return _VendorBillID
            End Get
            Set(ByVal value As String)
                _VendorBillID = value
            End Set
        End Property

        Public Property IsSub() As Integer
            Get
                Return _isSub
            End Get
            Set(ByVal value As Integer)
                _isSub = value
            End Set
        End Property

        ReadOnly Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        ReadOnly Property ReturnMessage() As String
            Get
                Return _ReturnMessage
            End Get
        End Property

        Public Property InsertedGUIDArray() As String
            Get
                Return _InsertedGUIDArray
            End Get
            Set(ByVal value As String)
                _InsertedGUIDArray = value
            End Set
        End Property


        Public Property ELCost() As Double
            Get
                Return _ELCost
            End Get
            Set(ByVal value As Double)
                _ELCost = value
            End Set
        End Property

        Public Property Classification() As String
            Get
                Return _Classification
            End Get
            Set(ByVal value As String)
                _Classification = value
            End Set
        End Property

        Public Property ELChargrAmt() As Double
            Get
                Return _ELChgAmt
            End Get
            Set(ByVal value As Double)
                _ELChgAmt = value
            End Set
        End Property

        Public Property Markup() As Double
            Get
                Return _ELMarkup
            End Get
            Set(ByVal value As Double)
                _ELMarkup = value
            End Set
        End Property

        Public Property Units() As Double
            Get
                Return _ELUnits
            End Get
            Set(ByVal value As Double)
                _ELUnits = value
            End Set
        End Property

        Public Property ELBilled() As String
            Get
                Return _ELBilled
            End Get
            Set(ByVal value As String)
                _ELBilled = value
            End Set
        End Property

        Public Property ELPosted() As Integer
            Get
                Return _ELPosted
            End Get
            Set(ByVal value As Integer)
                _ELPosted = value
            End Set
        End Property

        Public Property Reimbursable() As Integer
            Get
                Return _Reimbursable
            End Get
            Set(ByVal value As Integer)
                _Reimbursable = value
            End Set
        End Property

        Public Property ELPaid() As Integer
            Get
                Return _ELPaid
            End Get
            Set(ByVal value As Integer)
                _ELPaid = value
            End Set
        End Property

        Public Property IsProduct() As Integer
            Get
                Return _IsProduct
            End Get
            Set(ByVal value As Integer)
                _IsProduct = value
            End Set
        End Property

        Public Property ExpType() As String
            Get
                Return _ExpType
            End Get
            Set(ByVal value As String)
                _ExpType = value
            End Set
        End Property

        Public Property LineNumber() As Integer
            Get
                Return _LineNumber
            End Get
            Set(ByVal value As Integer)
                _LineNumber = value
            End Set
        End Property

        Public Property ELXtra() As Integer
            Get
                Return _ELXtra
            End Get
            Set(ByVal value As Integer)
                _ELXtra = value
            End Set
        End Property

        Public Property EvaluateTEBillableOnly() As Integer
            Get
                Return _EvaluateTEBillableOnly
            End Get
            Set(ByVal value As Integer)
                _EvaluateTEBillableOnly = value
            End Set
        End Property

        Public Property PurchaseTaxRate() As Double
            Get
                Return _PurchaseTaxRate
            End Get
            Set(ByVal value As Double)
                _PurchaseTaxRate = value
            End Set
        End Property


        Public Property UnitMode() As Boolean
            Get
                Return _SELUnitMode
            End Get
            Set(ByVal value As Boolean)
                _SELUnitMode = value
            End Set
        End Property

        Public Property ELIncomeAccountID() As String
            Get
                Return _ELIncomeAccountID
            End Get
            Set(ByVal value As String)
                _ELIncomeAccountID = value
            End Set
        End Property

        Public Property ELExpenseAccountID() As String
            Get
                Return _ELExpenseAccountID
            End Get
            Set(ByVal value As String)
                _ELExpenseAccountID = value
            End Set
        End Property
        Public Property PurchaseTaxFlag() As Boolean
            Get
                Return _ELPurchaseTaxFlag
            End Get
            Set(ByVal value As Boolean)
                _ELPurchaseTaxFlag = value
            End Set
        End Property
        Public Property ClassID() As String
            Get
                Return _ClassID
            End Get
            Set(ByVal value As String)
                _ClassID = value
            End Set
        End Property
        Public Property APTransactionID() As String
            Get
                Return _APTransactionID
            End Get
            Set(ByVal value As String)
                _APTransactionID = value
            End Set
        End Property

        Public Property ClassName() As String
            Get
                Return _ClassName
            End Get
            Set(ByVal value As String)
                _ClassName = gf_GetClassName(_ClassID)
            End Set
        End Property


        ''' <summary>
        ''' Loads only the ExpenseLog schema. The WHERE 1=2 condition matches no row, so _dt_EL gets
        ''' its columns but no data, and a command builder is ready for later inserts.
        ''' </summary>
        Public Sub New(ByVal Connection As OleDbConnection, ByVal DatabaseType As DataBaseType)
            _Connection = Connection
            _databaseType = DatabaseType
            _ds_EL = New DataSet
            _dt_EL = New DataTable
            GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE 1=2")
        End Sub

        ''' <summary>
        ''' Replaces the adapter with one for the given query and clears _dt_EL, so rows from an
        ''' earlier fill do not stay. It retries the fill once after a one-second pause, then
        ''' attaches a fresh command builder. OverwriteChanges makes the generated UPDATE and DELETE
        ''' match on the key only, so a row changed elsewhere since loading is overwritten instead
        ''' of raising a concurrency error.
        ''' </summary>
        Private Sub GetELDataTableSchema(ByVal sql As String)
            _da_EL = New OleDbDataAdapter((sql), _Connection)
            _dt_EL.Clear()
            Try
                _da_EL.Fill(_dt_EL)
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
                _da_EL.Fill(_dt_EL)
            End Try
            If _cb_EL Is Nothing = False Then _cb_EL = Nothing
            _cb_EL = New OleDbCommandBuilder(_da_EL)
            _cb_EL.ConflictOption = ConflictOption.OverwriteChanges
        End Sub

        ''' <summary>
        ''' Deletes the entry with the given ELID. GetExpenseEntryDetails first loads the stored row
        ''' into the fields and exits, with its "does not exist" message, when there is none.
        ''' fp_RedoProjectAmtsChg(False, True) then subtracts the stored amounts from the project
        ''' totals and adds nothing. It must run before the DELETE, because it reads the row from
        ''' the database to learn what to subtract.
        ''' </summary>
        Public Sub DeleteExpenseEntry(ByVal ELID As Object)
            If GetExpenseEntryDetails((ELID)) = False Then Exit Sub
            _ELID = CStr(ELID)
            fp_RedoProjectAmtsChg(False, True)

            Dim ls_SQL As String = ""
            ' Access takes a {guid {...}} literal and SQL Server a quoted braced string.
            ' fs_SqlGuid normalises the ID and throws on text that is not a GUID.
            If _databaseType = DataBaseType.MSAccess Then
                ls_SQL = "DELETE FROM ExpenseLog WHERE ELID={guid {" & fs_SqlGuid(ELID) & "}};"
            ElseIf _databaseType = DataBaseType.SQL Then
                ls_SQL = "DELETE FROM ExpenseLog WHERE ELID='{" & fs_SqlGuid(ELID) & "}'"
            End If


            ' If anything in the block throws, only the DELETE is retried after one second. A
            ' second failure goes to the caller and skips the success message.
            Try
                Dim ls_ExpArray As New ArrayList
                ls_ExpArray.Add(_ELID.ToString)
                gp_InsertReimbursableVB(ls_ExpArray, True, False) 'Delete the item from expense bill table
                gf_ExecuteQuery(_Connection, ls_SQL)
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
                gf_ExecuteQuery(_Connection, ls_SQL)
            End Try
            _ReturnMessage = "Data deleted successfully."
        End Sub

        ''' <summary>
        ''' Same steps as the other overload, but it uses the ID already in the ELID property. When
        ''' that is empty, GetExpenseEntryDetails falls back to _ELID as well.
        ''' </summary>
        Public Sub DeleteExpenseEntry()
            If GetExpenseEntryDetails((ELID)) = False Then Exit Sub
            fp_RedoProjectAmtsChg(False, True)

            Dim ls_SQL As String = ""
            If _databaseType = DataBaseType.MSAccess Then
                ls_SQL = "DELETE FROM ExpenseLog WHERE ELID={guid {" & fs_SqlGuid(_ELID) & "}};"
            ElseIf _databaseType = DataBaseType.SQL Then
                ls_SQL = "DELETE FROM ExpenseLog WHERE ELID='{" & fs_SqlGuid(_ELID) & "}'"
            End If


            Try
                Dim ls_ExpArray As New ArrayList
                ls_ExpArray.Add(_ELID.ToString)
                gp_InsertReimbursableVB(ls_ExpArray, True, False) 'Delete the item from expense bill table
                gf_ExecuteQuery(_Connection, ls_SQL)
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
                gf_ExecuteQuery(_Connection, ls_SQL)
            End Try
            _ReturnMessage = "Data deleted successfully."
        End Sub
        ''' <summary>
        ''' Gets the properties of the Fee Schedule based on the input values
        ''' and sets the properties on the object. Call after setting the EmployeeID, ProjectID,
        ''' ExpenseID and ELCost properties.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub fp_FeeSchedCheck(Optional ByVal pIsNewEntry As Boolean = False)
            ' Applies two sources in order: the matching _ExpenseTable row first, then the first
            ' fee schedule line. Where both set a field, the schedule wins. Any exception is
            ' logged and swallowed, leaving the fields as far as they had been set, and the
            ' Finally block closes the reader whether or not the reading finished.
            Dim dr_FeeSchedule As IDataReader = Nothing
            Try
                Dim lsEmployeeID, lsProjectID, lsExpenseID, ls_SQL, ls_FSExpID As String
                Dim dr_row() As DataRow
                lsEmployeeID = _EmployeeID
                lsProjectID = _ProjectID
                lsExpenseID = _ExpID
                ls_FSExpID = ""

                ' The schedule comes from the project's FSExpID column. Without a project table
                ' the ID stays empty, and the query then looks for lines whose FSExpID is empty.
                If _ProjectTable Is Nothing = False AndAlso _ProjectTable.Rows.Count > 0 Then
                    ls_FSExpID = _ProjectTable.Rows(0).Item("FSExpID") & ""
                End If

                'Possible Fee Sched ExpIDs. The very first one found is the right one.
                ls_SQL = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable,fsd.Classification,"
                ls_SQL = ls_SQL & "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID, "
                ls_SQL = ls_SQL & "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID "
                ' A line matches either directly, by its ExpID and EmployeeID, or through the
                ' expense group and the employee group it names. The result is ordered by
                ' PriorityNumber, and the loop below reads only the first row.
                ls_SQL = ls_SQL & " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail "
                ls_SQL = ls_SQL & "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON "
                ls_SQL = ls_SQL & "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
                ls_SQL = ls_SQL & "fsd.EmployeeID = Employee_1.EmployeeID) ON "
                ls_SQL = ls_SQL & "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                ls_SQL = ls_SQL & " WHERE ((FSExpID = '" & fs_SqlText(ls_FSExpID) & "') "
                ls_SQL = ls_SQL & " AND ((fsd.ExpID = '" & fs_SqlText(Trim(lsExpenseID)) & "' OR "
                ls_SQL = ls_SQL & "ExpenseGroupDetail.ExpID = '" & fs_SqlText(Trim(lsExpenseID)) & "') AND "
                ls_SQL = ls_SQL & "(fsd.EmployeeID = '" & fs_SqlText(Trim(lsEmployeeID)) & "' OR "
                ls_SQL = ls_SQL & "EmployeeGroupDetail.EmployeeID = '" & fs_SqlText(Trim(lsEmployeeID)) & "'))) Order By PriorityNumber ASC;"
                dr_FeeSchedule = gf_ExecuteReader(ls_SQL, _Connection)

                'See if this expense is specified in the table
                dr_row = Nothing
                If Not _ExpenseTable Is Nothing Then
                    ' The expense ID is escaped and used as a DataTable filter, so this finds the
                    ' cached expense row even when ExpenseTable holds several rows.
                    dr_row = _ExpenseTable.Select("ExpID = '" & fs_SqlText(_ExpID) & "'")
                End If

                If dr_row IsNot Nothing AndAlso dr_row.Length > 0 Then
                    ' This nested single-line If takes the expense markup only for non-mobile
                    ' entries whose ExpMarkup is not null. For an existing entry, the cost is
                    ' reset to the expense's ExpCost, or 0 when that is null.
                    If _EL_FromMobile = False Then If Not IsDBNull(dr_row(0).Item("ExpMarkup")) Then _ELMarkup = dr_row(0).Item("ExpMarkup") & ""
                    If pIsNewEntry = False Then _ELCost = IIf(IsDBNull(dr_row(0).Item("ExpCost")), "0", dr_row(0).Item("ExpCost"))

                    ' gf_IsProjectTaxExempted runs a query on each call. Exempt projects get all
                    ' three rates set to zero. Otherwise the tax flag can only be raised here,
                    ' never cleared, so a flag that was already on stays on.
                    If gf_IsProjectTaxExempted(_ProjectID) Then
                        _ELTax1 = 0
                        _ELTax2 = 0
                        _ELTax3 = 0
                    Else
                        _ELTax1 = IIf(IsDBNull(dr_row(0).Item("Tax1_Rate")), "0", dr_row(0).Item("Tax1_Rate"))
                        _ELTax2 = IIf(IsDBNull(dr_row(0).Item("Tax2_Rate")), "0", dr_row(0).Item("Tax2_Rate"))
                        _ELTax3 = IIf(IsDBNull(dr_row(0).Item("Tax3_Rate")), "0", dr_row(0).Item("Tax3_Rate"))

                        If _ELTax1 > 0 Or _ELTax2 > 0 Or _ELTax3 > 0 Then
                            _ELTaxFlag = True
                        End If
                    End If

                    ' Only a null Reimbursable column resets the field here. A non-null value
                    ' leaves _Reimbursable as it was.
                    If IsDBNull(dr_row(0).Item("Reimbursable")) Then
                        _Reimbursable = 0
                    End If
                    ' The default memo fills only an empty memo. _ELMemoFlag is not updated here;
                    ' the callers set it afterwards.
                    If _ELMemo = "" Then
                        _ELMemo = dr_row(0).Item("Exp_Memo") & ""
                    End If
                End If

                'See if this expense is specified in the fee schedule
                Do While dr_FeeSchedule.Read
                    ' Existing entries, and any entry in unit mode, take the schedule cost. A new
                    ' entry outside unit mode keeps the cost the caller gave.
                    If pIsNewEntry = False Then _ELCost = dr_FeeSchedule("ExpCost") & ""
                    If _SELUnitMode = True Then _ELCost = dr_FeeSchedule("ExpCost") & ""

                    'Check markup
                    If Not dr_FeeSchedule("FSExpMarkup") Is System.DBNull.Value Then
                        _ELMarkup = dr_FeeSchedule("FSExpMarkup")
                    End If

                    'Pick up taxes from fee schedule
                    If gf_IsProjectTaxExempted(_ProjectID) Then
                        _ELTax1 = 0
                        _ELTax2 = 0
                        _ELTax3 = 0
                    Else
                        _ELTax1 = IIf(IsDBNull(dr_FeeSchedule("Tax1_Rate")), "0", dr_FeeSchedule("Tax1_Rate"))
                        _ELTax2 = IIf(IsDBNull(dr_FeeSchedule("Tax2_Rate")), "0", dr_FeeSchedule("Tax2_Rate"))
                        _ELTax3 = IIf(IsDBNull(dr_FeeSchedule("Tax3_Rate")), "0", dr_FeeSchedule("Tax3_Rate"))

                        If _ELTax1 > 0 Or _ELTax2 > 0 Or _ELTax3 > 0 Then
                            _ELTaxFlag = True
                        End If
                    End If

                    ' Maps any non-zero value to -1 and zero to 0. For example, 1 and -1 both
                    ' become -1, which matches the -1/0 flag convention.
                    _Reimbursable = Math.Abs(dr_FeeSchedule("Reimbursable")) * -1 'convert to bool

                    Exit Do 'Exit after the first item.
                Loop
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(dr_FeeSchedule)
            End Try
        End Sub
        ''' <summary>
        ''' Returns True when the project's NoTax value is non-zero and False when it is zero. On
        ''' any exception the function's default False is returned, because no assignment is
        ''' reached.
        ''' </summary>
        Public Function gf_IsProjectTaxExempted(ByVal strProjectID As String) As Boolean

            Try
                Dim strProjectNoTax As String = "SELECT NoTax FROM Project WHERE ProjectID='" & fs_SqlText(strProjectID.Trim) & "';"
                Dim dblNoTax As Double = gf_ExecuteQueryScalar(strProjectNoTax, _Connection)
                If dblNoTax = 0 Then
                    gf_IsProjectTaxExempted = False
                    Exit Try
                End If
                gf_IsProjectTaxExempted = True
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Inserts a new entry after the blocking rules: PreventEL, the unit control limit and the
        ''' contract lock. On a block it returns False with _ReturnMessage set. Otherwise it fills
        ''' defaults (billable, memo, taxes, approval, options, fee schedule, currency), computes
        ''' the charge, saves through SaveRecord and, only on success, adds the entry to the project
        ''' totals. ProjectTable, ExpenseTable and EmployeeTable must have rows.
        ''' </summary>
        Public Function InsertExpenseLog(Optional pMoreOptions As String = "") As Boolean
            Dim strExpenseGuid As String = ""
            _InsertedGUIDArray = ""

            ' Checked first, so a non-zero PreventEL stops the insert before any query or default
            ' is run.
            If Not _ProjectTable Is Nothing AndAlso _
                Not IsDBNull(_ProjectTable.Rows(0).Item("PreventEL")) AndAlso _
                _ProjectTable.Rows(0).Item("PreventEL") <> 0 Then
                _ReturnMessage = "Prevent Expense Entry rule has been set for this project. Expense Entry will not be saved."
                Return False
            End If

            'Check ctrl hrs or units 
            Dim ld_ELUnits As Double = 0
            Dim ld_InputELUnits As Double = _ELUnits
            Dim ld_ControlHours As Double = 0
            Dim lb_UseUnits As Boolean = False

            ' The entry's own ELID and date are passed along. Afterwards ld_ELUnits is used as the
            ' units already recorded and ld_ControlHours as the limit. For example, a limit of 10
            ' with 8 recorded and 3 entered gives 10 - 11 = -1. When the project's StopatCtrlExp
            ' is "-1", the insert is refused with a message saying the limit was exceeded by 1
            ' unit. A limit of 0 skips the test.
            gp_ControlHoursUnits(_ProjectID, _EmployeeID, _ExpID, -1, ld_ELUnits, ld_ControlHours, lb_UseUnits, _ELID, _ELDate)
            If lb_UseUnits = True AndAlso ld_ControlHours > 0 Then
                If ld_ControlHours - (ld_ELUnits + ld_InputELUnits) < 0 Then
                    ' This setting is read through the session's global connection, not
                    ' _Connection.
                    Dim ls_Setting As String = gf_ExecuteQueryScalar("SELECT StopatCtrlExp FROM Project WHERE ProjectID = '" & fs_SqlText(_ProjectID) & "';", Web.HttpContext.Current.Session.Item("cnGlobal"))
                    If ls_Setting = "-1" Then

                        Dim ls_Msg As String
                        ls_Msg = "By recording this expense you have exceeded the assigned " & ld_ControlHours.ToString & " units "
                        ls_Msg = ls_Msg & "by " & ld_ELUnits + ld_InputELUnits - ld_ControlHours & " units.\n"
                        ls_Msg = ls_Msg & "The settings for this " & Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") & " prevent you from recording expenses beyond the "
                        ls_Msg = ls_Msg & "assigned units. Please contact your supervisor.\n"

                        _ReturnMessage = ls_Msg
                        Return False
                    End If
                End If
            End If

            'Check if AutoApproveEL field is true for the project to set the expense to approved.
            If _ProjectTable Is Nothing = False AndAlso _ProjectTable.Rows(0).Item("AutoApproveEL") = -1 Then
                _ELPosted = -1
            End If

            ' Project-level and employee-level auto-approval both set the posted flag to -1. The
            ' security checks below may clear it again, but the auto-approve block just before the
            ' save sets it back.
            If Val(_EmployeeTable.Rows(0).Item("AutoApproveExpense") & "") <> 0 Then
                _ELPosted = -1
            End If

            ' Entries on Marketing or Overhead projects are never billable, whatever the caller
            ' set. The comparison ignores case.
            If _ELBillable = True Then
                Dim ls_ProjectConType As String = _ProjectTable.Rows(0).Item("ProjectConType")
                Select Case ls_ProjectConType.ToUpper
                    Case "MARKETING", "OVERHEAD"
                        _ELBillable = False
                End Select
            End If

            ' An empty memo falls back to the expense's Exp_Memo, or "" when that is null. The
            ' flag then follows the resulting text.
            If _ELMemo.Length > 0 Then
                _ELMemoFlag = True
            Else
                _ELMemo = IIf(Not IsDBNull(_ExpenseTable.Rows(0).Item("Exp_Memo")), _ExpenseTable.Rows(0).Item("Exp_Memo").ToString(), "")
                If _ELMemo.Length > 0 Then
                    _ELMemoFlag = True
                Else
                    _ELMemoFlag = False
                End If
            End If

            ' Each tax rate the caller left at 0 is filled from the expense table when that column
            ' is neither empty nor "0". A non-zero rate supplied by the caller is kept.
            If _ELTax1 = 0 Then
                If Not _ExpenseTable.Rows(0).Item("Tax1_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax1_Rate").ToString = "0" Then
                    _ELTax1 = _ExpenseTable.Rows(0).Item("Tax1_Rate")
                End If
            End If

            If _ELTax2 = 0 Then
                If Not _ExpenseTable.Rows(0).Item("Tax2_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax2_Rate").ToString = "0" Then
                    _ELTax2 = _ExpenseTable.Rows(0).Item("Tax2_Rate")
                End If
            End If

            If _ELTax3 = 0 Then
                If Not _ExpenseTable.Rows(0).Item("Tax3_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax3_Rate").ToString = "0" Then
                    _ELTax3 = _ExpenseTable.Rows(0).Item("Tax3_Rate")
                End If
            End If

            'Set Tax flag
            If Not _ProjectTable Is Nothing AndAlso _
               _ProjectTable.Rows(0).Item("NoTax") = -1 Then
                ' A NoTax value of -1 on the project clears the flag and all three rates.
                ' Otherwise the flag is cleared only when all three rates are zero; it is never
                ' raised here.
                _ELTaxFlag = False
                _ELTax1 = 0
                _ELTax2 = 0
                _ELTax3 = 0
            ElseIf _ELTax1 = 0 And _ELTax2 = 0 And _ELTax3 = 0 Then
                _ELTaxFlag = False
            End If

            'Add approved elements
            If _ELPosted = True Then
                ' Posted entries get status 2 and an upper-cased approver name. Unposted entries
                ' lose the approver name but keep whatever status they had.
                _ApprovedBy = _ApprovedBy.ToUpper
                _ApprovalStatus = 2
            Else
                _ApprovedBy = String.Empty
            End If

            'Check to see that the fee is specified.. 
            If _ELDescription.Length <= 0 Then
                _ELDescription = _ExpenseTable.Rows(0).Item("ExpDescription")
            End If

            'Security check
            If gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityLevel.Insert) = 0 Then
                ' Without Insert permission in the expense log module, the entry is saved
                ' unposted. An employee entering their own expense also needs DontRequireApproval
                ' permission to keep it posted. The ID comparison ignores case.
                _ELPosted = 0
            End If
            If _EmployeeID.ToUpper = Web.HttpContext.Current.Session.Item("gs_UserID").ToString.ToUpper Then
                'Set approval if this is the current user entering the expense
                If gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityLevel.DontRequireApproval) = 0 Then
                    _ELPosted = 0
                End If
            End If

            'Fill in the possible alternatives from other Sources
            'Source: (TP=Time Exp. Params; UP=User Params; PP=Project Params; EP=Exp Params
            '(EP-) Exp billable (PP,EP,UP) posted (PP,EP,UP) markup (EP,UP) return (EP-)
            '(EP-) Tax rates  (EP-) Tax Flag  (EP-) Reimbursable

            If Not pMoreOptions = "" Then
                'Parse parameters
                Dim ls_array As String() = pMoreOptions.Split("|")
                ' pMoreOptions is pipe-separated: position 0 is reimbursable, 1 paid, 2 extra, 3
                ' approval status, 4 billable and 6 the purchase-tax flag. Position 5 is not read.
                ' An empty or "undefined" value becomes 0. The string must have at least seven
                ' fields, or the array index throws.
                _Reimbursable = IIf(ls_array(0) = "" Or ls_array(0) = "undefined", 0, ls_array(0))
                _ELPaid = IIf(ls_array(1) = "" Or ls_array(1) = "undefined", 0, ls_array(1))
                _ELXtra = IIf(ls_array(2) = "" Or ls_array(2) = "undefined", 0, ls_array(2))
                _ApprovalStatus = IIf(ls_array(3) = "" Or ls_array(3) = "undefined", 0, ls_array(3))
                _ELBillable = IIf(ls_array(4) = "" Or ls_array(4) = "undefined", 0, ls_array(4))
                ' A billable value of 1 is turned into -1, so the later "= True" tests, where True
                ' is -1, still match it.
                If _ELBillable = 1 Then _ELBillable = -1
                _ELPurchaseTaxFlag = IIf(ls_array(6) = "" Or ls_array(6) = "undefined", 0, ls_array(6))


                ' When the project does not auto-approve, status 2 posts the entry and records the
                ' current user, upper-cased, as approver. Any other status leaves the entry
                ' unposted. When AutoApproveEL is non-zero, the entry is always posted as
                ' approved.
                If _ProjectTable Is Nothing = False AndAlso _
                   _ProjectTable.Rows(0).Item("AutoApproveEL") = 0 Then
                    If _ApprovalStatus = 2 Then ' ApprovedStatus.Approved
                        ELPosted = True
                        ApprovedBy = UCase(System.Web.HttpContext.Current.Session.Item("gs_UserID"))
                    Else
                        ELPosted = 0
                    End If
                Else
                    ELPosted = True
                    _ApprovalStatus = 2 ' ApprovedStatus.Approved
                End If
                ' Paid entries get the entry date as their payment date. The billable rule for
                ' Marketing and Overhead projects is then applied again, because position 4 may
                ' have made the entry billable.
                If _ELPaid = True Then _DatePaid = "#" & _ELDate & "#"
                If _ELBillable = True Then
                    Dim ls_ProjectConType As String = _ProjectTable.Rows(0).Item("ProjectConType")
                    Select Case ls_ProjectConType.ToUpper
                        Case "MARKETING", "OVERHEAD"
                            _ELBillable = False
                    End Select
                End If
            Else
                ' Without options, reimbursable comes straight from the expense table's
                ' Reimbursable column.
                _ELPurchaseTaxFlag = PurchaseTaxFlag
                _Reimbursable = _ExpenseTable.Rows(0).Item("Reimbursable") & ""
            End If
            'Tax Related
            If _ELPurchaseTaxFlag = True Then
                If _PurchaseTaxRate = 0 Then
                    If _ExpenseTable.Rows(0).Item("PurchaseTaxRate") & "" <> "" And _ExpenseTable.Rows(0).Item("PurchaseTaxRate") & "" <> "0" Then
                        _PurchaseTaxRate = _ExpenseTable.Rows(0).Item("PurchaseTaxRate")
                    End If
                End If
            End If

            'Run the fee schedule check on this entry to pull defaults
            Dim ld_OriginalELCost As Double = _ELCost
            fp_FeeSchedCheck(_ELNewEntry)
            'Forieng Currency changes
            Dim ls_EmpCurrencyID As String = gf_ExecuteQueryScalar("SELECT CurrencyID FROM Employee WHERE EmployeeID='" & fs_SqlText(_EmployeeID) & "'", _Connection) & ""

            Dim ls_CurrentMultiplier As String
            Dim ls_SQL As String
            ' An employee without a currency keeps multiplier 1. A currency with no multiplier row
            ' also falls back to 1, so the division below never divides by an empty value.
            If ls_EmpCurrencyID = "" Then
                _CurrencyMultiplier = 1
            Else
                _CurrencyID = ls_EmpCurrencyID
                ls_SQL = "SELECT CurrentMultiplier From CurrencyMultiplier Where "
                If _databaseType = DataBaseType.MSAccess Then
                    ls_SQL = ls_SQL & "CurrencyID={guid {" & ls_EmpCurrencyID & "}}"
                Else
                    ls_SQL = ls_SQL & "CurrencyID='{" & ls_EmpCurrencyID & "}'"
                End If
                ls_CurrentMultiplier = gf_ExecuteQueryScalar(ls_SQL, _Connection) & ""
                If ls_CurrentMultiplier.Trim = "" Then ls_CurrentMultiplier = 1
                _CurrencyMultiplier = ls_CurrentMultiplier
            End If
            ' ELCostForeign keeps the cost in the employee's currency, and ELCost becomes the base
            ' amount. For example, 110 entered with multiplier 1.1 gives ELCost 100 and
            ' ELCostForeign 110.
            ELCostForeign = ELCost
            ELCost = ELCost / _CurrencyMultiplier

            ' These session flags come from AP screens. Write-checks restores the original cost
            ' and marks the entry reimbursable. Credit-card restores the cost, marks it unpaid and
            ' not reimbursable. The credit-card block runs second, so its values win when both
            ' flags are True.
            If Not Web.HttpContext.Current.Session.Item("FromAPWriteChecks") Is Nothing Then
                If Web.HttpContext.Current.Session.Item("FromAPWriteChecks") = True Then
                    ELCost = ld_OriginalELCost
                    _Reimbursable = True
                End If
            End If
            'Added CreditCardImport also to check with the FromAPCreditCard session
            If Not Web.HttpContext.Current.Session.Item("FromAPCreditCard") Is Nothing Then
                If Web.HttpContext.Current.Session.Item("FromAPCreditCard") = True Then
                    ELPaid = 0
                    ELCost = ld_OriginalELCost
                    _Reimbursable = False
                End If
            End If

            ' The charge must be computed before the contract check, because LockAtContractAmount
            ' measures the current entry from its final cost, units, markup and taxes. When the
            ' project allows going over budget, the check can also mark the entry billable and
            ' extra instead of rejecting it.
            fp_CalcELChgAmt()
            If LockAtContractAmount() = True Then
                _ReturnMessage = "Settings for this project prevents Expense entries when over-budget."
                lb_NeedsRefresh = True
                Return False
            End If


            ' The GUID is generated here and passed to SaveRecord, which uses it as the ELID, so
            ' _InsertedGUIDArray names the saved row.
            strExpenseGuid = Guid.NewGuid.ToString
            'Build insert and perform needed actions.

            If _InsertedGUIDArray = "" Then
                _InsertedGUIDArray = strExpenseGuid
            Else
                _InsertedGUIDArray &= "," & strExpenseGuid
            End If

            'Mark as approved when the project or the employee is set to auto approve
            If Val(_ProjectTable.Rows(0).Item("AutoApproveEL") & "") <> 0 Or Val(_EmployeeTable.Rows(0).Item("AutoApproveExpense") & "") <> 0 Then
                _ELPosted = -1
                _ApprovedBy = System.Web.HttpContext.Current.Session.Item("gs_UserID").ToString.ToUpper
                _ApprovalStatus = "2"
            End If


            ' Project totals change only after the row was saved. fp_RedoProjectAmtsChg with
            ' default arguments treats the entry as new: it adds its amounts and subtracts
            ' nothing.
            If SaveRecord(strExpenseGuid) = True Then
                fp_RedoProjectAmtsChg()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Loads the stored row for ELID into _dt_EL through a command-built adapter. It re-derives
        ''' defaults only where the project or expense item changed, copies every field into the row
        ''' and adjusts project totals from old to new. It then rewrites the memo journal note and
        ''' saves. On a blocking rule it returns False with _ReturnMessage; on an exception it
        ''' returns False with _ErrorMessage.
        ''' </summary>
        Public Function UpdateExpenseEntry() As Boolean

            Try

                If _databaseType = DataBaseType.MSAccess Then
                    GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE ELID = {guid {" & fs_SqlGuid(ELID) & "}};")
                ElseIf _databaseType = DataBaseType.SQL Then
                    GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE ELID = '{" & fs_SqlGuid(ELID) & "}';")
                End If

                ' An unknown ELID returns False without setting any message.
                If _dt_EL.Rows.Count <= 0 Then Return False
                Dim dr_EL As DataRow = _dt_EL.Rows(0)

                ' PreventEL blocks only moving an entry to another project. Editing an entry that
                ' stays in the same project is allowed even when the rule is set.
                If Not dr_EL.Item("ProjectID") = _ProjectID AndAlso _
                    Not _ProjectTable Is Nothing AndAlso _
                    Not IsDBNull(_ProjectTable.Rows(0).Item("PreventEL")) AndAlso _
                    _ProjectTable.Rows(0).Item("PreventEL") <> 0 Then
                    _ReturnMessage = "Prevent Expense Entry rule has been set for this project. Expense Entry will not be saved."
                    Return False
                End If



                'Check ctrl hrs or units 

                Dim ld_ELUnits As Double = 0
                Dim ld_InputELUnits As Double = _ELUnits
                Dim ld_ControlHours As Double = 0
                Dim lb_UseUnits As Boolean = False
                ' The unit-limit test matches the one in InsertExpenseLog, but it takes the date
                ' from the ELDate property.
                gp_ControlHoursUnits(_ProjectID, _EmployeeID, _ExpID, -1, ld_ELUnits, ld_ControlHours, lb_UseUnits, _ELID, ELDate)
                If lb_UseUnits = True AndAlso ld_ControlHours > 0 Then
                    If ld_ControlHours - (ld_ELUnits + ld_InputELUnits) < 0 Then
                        Dim ls_Setting As String = gf_ExecuteQueryScalar("SELECT StopatCtrlExp FROM Project WHERE ProjectID = '" & fs_SqlText(_ProjectID) & "';", Web.HttpContext.Current.Session.Item("cnGlobal"))
                        If ls_Setting = "-1" Then
                            Dim ls_Msg As String
                            ls_Msg = "By recording this expense you have exceeded the assigned " & ld_ControlHours.ToString & " units "
                            ls_Msg = ls_Msg & "by " & ld_ELUnits + ld_InputELUnits - ld_ControlHours & " units.\n"
                            ls_Msg = ls_Msg & "The settings for this " & Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") & " prevent you from recording expenses beyond the "
                            ls_Msg = ls_Msg & "assigned units. Please contact your supervisor.\n"

                            _ReturnMessage = ls_Msg
                            Return False
                        End If
                    End If
                End If

                If _ELBillable = True AndAlso Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 Then
                    Dim ls_ProjectConType As String = _ProjectTable.Rows(0).Item("ProjectConType") & ""
                    Select Case ls_ProjectConType.ToUpper
                        Case "MARKETING", "OVERHEAD"
                            _ELBillable = False
                    End Select
                End If

                ' When the expense item changes, billable, tax and account defaults are re-derived
                ' from the new expense row. When it stays the same, the caller's values are kept.
                If Not _ExpID = dr_EL.Item("ExpID") & "" Then
                    If Not _ExpenseTable Is Nothing AndAlso _ExpenseTable.Rows.Count > 0 Then
                        'Check control billable field
                        Billable = _ExpenseTable.Rows(0).Item("ExpBillable")
                        Dim ls_SkipBillAmtCalc As String = ""
                        Dim lrSetting As String = ""
                        Dim ls_BillableSetting As String = String.Empty

                        If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 Then
                            ' The Select(...)(0) needs a row for the current ProjectID in
                            ' _ProjectTable, or it throws.
                            ls_BillableSetting = _ProjectTable.Select("ProjectID='" & fs_SqlText(_ProjectID) & "'")(0).Item("ProjectControlOff") & ""
                        End If

                        If Web.HttpContext.Current.Session.Item("giEL_SkipEmployeeControl") = False Then
                            ls_SkipBillAmtCalc = "SELECT Billable FROM EmployeeControl WHERE ControlType=3 AND EmployeeID ='" & fs_SqlText(Web.HttpContext.Current.Session.Item("gs_UserID")) & "' AND ControlID = '" & fs_SqlText(_ExpID) & "';"
                            lrSetting = gf_ExecuteQueryScalar(ls_SkipBillAmtCalc, Web.HttpContext.Current.Session.Item("cnGlobal"))
                        Else
                            If Not ls_BillableSetting = "-1" Then
                                ls_SkipBillAmtCalc = "SELECT Billable FROM ProjectControl WHERE ControlType=3 AND ProjectID ='" & fs_SqlText(_ProjectID) & "' AND ControlID = '" & fs_SqlText(_ExpID) & "';"
                                lrSetting = gf_ExecuteQueryScalar(ls_SkipBillAmtCalc, Web.HttpContext.Current.Session.Item("cnGlobal"))
                            End If
                        End If


                        If Not lrSetting = "" Then
                            If lrSetting = "0" Then
                                Billable = "0"
                            Else
                                Billable = "-1"
                            End If

                        End If

                        If _ELTax1 = 0 Then
                            If Not _ExpenseTable.Rows(0).Item("Tax1_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax1_Rate").ToString = "0" Then
                                _ELTax1 = _ExpenseTable.Rows(0).Item("Tax1_Rate")
                            End If
                        End If


                            If _ELTax2 = 0 Then
                                If Not _ExpenseTable.Rows(0).Item("Tax2_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax2_Rate").ToString = "0" Then
                                    _ELTax2 = _ExpenseTable.Rows(0).Item("Tax2_Rate")
                                End If
                            End If

                            If _ELTax3 = 0 Then
                                If Not _ExpenseTable.Rows(0).Item("Tax3_Rate").ToString = "" And Not _ExpenseTable.Rows(0).Item("Tax3_Rate").ToString = "0" Then
                                    _ELTax3 = _ExpenseTable.Rows(0).Item("Tax3_Rate")
                                End If
                            End If

                            ' The project's account is preferred over the expense's. When both
                            ' income accounts are null, the income account keeps its previous
                            ' value, while the expense account is blanked.
                            If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 Then
                                If Not IsDBNull(_ProjectTable.Rows(0).Item("IncomeAccountID")) Then
                                    _ELIncomeAccountID = _ProjectTable.Rows(0).Item("IncomeAccountID")
                                ElseIf Not IsDBNull(_ExpenseTable.Rows(0).Item("IncomeAccountID")) Then
                                    _ELIncomeAccountID = _ExpenseTable.Rows(0).Item("IncomeAccountID")
                                End If

                                If Not IsDBNull(_ProjectTable.Rows(0).Item("ExpenseAccountID")) Then
                                    _ELExpenseAccountID = _ProjectTable.Rows(0).Item("ExpenseAccountID")
                                ElseIf Not IsDBNull(_ExpenseTable.Rows(0).Item("ExpenseAccountID")) Then
                                    _ELExpenseAccountID = _ExpenseTable.Rows(0).Item("ExpenseAccountID")
                                Else
                                    _ELExpenseAccountID = "" ' Defaulting Expense A/c (blank) when there is no value in Project and Expense Master for Expense A/c
                                End If

                            End If

                    Else
                        'Do not default in the Projects Expense A/C or Income A/c
                    End If
                End If
                ' The rate is zero when purchase tax is off. When it is on and the rate is zero,
                ' the expense's PurchaseTaxRate is used, or 0 when that is null. Because of Abs, a
                ' negative rate counts as set and is kept unchanged.
                If PurchaseTaxFlag = False Then
                    PurchaseTaxRate = 0
                Else
                    Dim dbl_TaxRate As Double = _PurchaseTaxRate
                    dbl_TaxRate = Abs(dbl_TaxRate)
                    If dbl_TaxRate = 0 Then
                        If Not IsDBNull(_ExpenseTable.Rows(0).Item("PurchaseTaxRate")) Then
                            PurchaseTaxRate = _ExpenseTable.Rows(0).Item("PurchaseTaxRate")
                        Else
                            PurchaseTaxRate = 0
                        End If
                    End If
                End If
                ' The project's NoTax rule is applied again only when the entry moves to another
                ' project.
                If Not dr_EL.Item("ProjectID") = _ProjectID Then
                    If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 Then
                        'Set Tax flag
                        If _ProjectTable.Rows(0).Item("NoTax") = -1 Then
                            _ELTaxFlag = False
                            _ELTax1 = 0
                            _ELTax2 = 0
                            _ELTax3 = 0
                        ElseIf _ELTax1 = 0 And _ELTax2 = 0 And _ELTax3 = 0 Then
                            _ELTaxFlag = False
                        End If
                    End If
                End If
                'Run the fee schedule check on this entry to pull defaults
                If Not dr_EL.Item("ProjectID") = _ProjectID Or Not _ExpID = dr_EL.Item("ExpID") & "" Then fp_FeeSchedCheck()

                ' The fee schedule check just above runs only when the project or expense changed.
                ' It uses pIsNewEntry False, so a matching expense or schedule row replaces the
                ' cost. A project with AutoApproveEL -1 then forces the entry posted.
                If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 _
                AndAlso _ProjectTable.Rows(0).Item("AutoApproveEL") = -1 Then
                    _ELPosted = -1
                End If

                ' Unposting an entry that had status 2 drops it back to 0, so it does not stay
                ' marked approved. Other statuses are kept.
                If _ELPosted = True Then
                    _ApprovedBy = _ApprovedBy.ToUpper
                    _ApprovalStatus = 2 '"Approved"
                Else
                    _ApprovedBy = String.Empty
                    If _ApprovalStatus = 2 Then
                        _ApprovalStatus = 0 ' Initialized
                    End If
                End If

                ' Memo defaults apply only when the text differs from the stored memo. Clearing a
                ' memo therefore pulls in the expense's default memo when there is one.
                If Not dr_EL.Item("ELMemo") & "" = _ELMemo Then
                    If _ELMemo.Length > 0 Then
                        _ELMemoFlag = True
                    Else
                        If Not _ExpenseTable Is Nothing AndAlso _ExpenseTable.Rows.Count > 0 Then
                            If _ExpenseTable.Rows(0).Item("Exp_Memo") IsNot System.DBNull.Value Then
                                _ELMemo = _ExpenseTable.Rows(0).Item("Exp_Memo").ToString
                            Else
                                _ELMemo = ""
                            End If
                        End If

                        If _ELMemo.Length > 0 Then
                            _ELMemoFlag = True
                        Else
                            _ELMemoFlag = False
                        End If
                    End If
                End If

                ' The charge is recomputed from the final cost, units, markup and taxes before the
                ' values are copied into the row.
                fp_CalcELChgAmt()

                dr_EL.BeginEdit()
                dr_EL.Item("ProjectID") = _ProjectID
                dr_EL.Item("ExpID") = _ExpID
                dr_EL.Item("ELDescription") = _ELDescription
                dr_EL.Item("ELCost") = _ELCost
                dr_EL.Item("ELMarkup") = _ELMarkup
                dr_EL.Item("ELBillable") = _ELBillable
                dr_EL.Item("ELChgAmt") = _ELChgAmt
                dr_EL.Item("ELMemo") = _ELMemo
                dr_EL.Item("ELUnits") = _ELUnits
                dr_EL.Item("ELMemoFlag") = _ELMemoFlag
                dr_EL.Item("ELTax1") = _ELTax1
                dr_EL.Item("ELTax2") = _ELTax2
                dr_EL.Item("ELTax3") = _ELTax3
                dr_EL.Item("ELTaxFlag") = _ELTaxFlag
                dr_EL.Item("Reimbursable") = _Reimbursable
                dr_EL.Item("IsProduct") = _IsProduct
                dr_EL.Item("EmployeeID") = _EmployeeID
                dr_EL.Item("ELDate") = _ELDate
                ' An empty billed marker is written as "N", the same default
                ' GetExpenseEntryDetails uses for null.
                If _ELBilled = "" Then
                    _ELBilled = "N"
                End If
                dr_EL.Item("ELBilled") = _ELBilled
                dr_EL.Item("ELPaid") = _ELPaid

                ' Paid entries, with value 1 or -1, get the supplied DatePaid, or today's short
                ' date string when none was set. Unpaid entries have the date cleared.
                If _ELPaid = 1 OrElse _ELPaid = -1 Then
                    If _DatePaid = CDate(Nothing) Then
                        dr_EL.Item("DatePaid") = Date.Now.ToShortDateString
                    Else
                        dr_EL.Item("DatePaid") = _DatePaid
                    End If
                Else
                    dr_EL.Item("DatePaid") = DBNull.Value
                End If

                dr_EL.Item("ELXtra") = _ELXtra
                dr_EL.Item("ApprovalStatus") = _ApprovalStatus

                If Not _ExpType = "" Then
                    dr_EL.Item("ExpType") = _ExpType
                Else
                    dr_EL.Item("ExpType") = DBNull.Value
                End If
                dr_EL.Item("ELFlag1") = _ELFlag1
                dr_EL.Item("ELFlag2") = _ELFlag2
                dr_EL.Item("ELFlag3") = _ELFlag3
                dr_EL.Item("Other1") = _Other1
                dr_EL.Item("Other2") = _Other2
                dr_EL.Item("Other3") = _Other3
                dr_EL.Item("Other4") = _Other4
                dr_EL.Item("Other5") = _Other5
                dr_EL.Item("Other6") = _Other6

                ' Empty Other fields are stored as null, so blank and missing values look the same
                ' in the database.
                If dr_EL.Item("Other1") = "" Then dr_EL.Item("Other1") = DBNull.Value
                If dr_EL.Item("Other2") = "" Then dr_EL.Item("Other2") = DBNull.Value
                If dr_EL.Item("Other3") = "" Then dr_EL.Item("Other3") = DBNull.Value
                If dr_EL.Item("Other4") = "" Then dr_EL.Item("Other4") = DBNull.Value
                If dr_EL.Item("Other5") = "" Then dr_EL.Item("Other5") = DBNull.Value
                If dr_EL.Item("Other6") = "" Then dr_EL.Item("Other6") = DBNull.Value
                If Not Classification = "" Then
                    dr_EL.Item("Classification") = _Classification
                Else
                    dr_EL.Item("Classification") = DBNull.Value
                End If
                ' Account IDs that are empty, or equal to the undeposited-funds account from the
                ' settings, are stored as null.
                Dim ls_undinfds_AccountID As String = gf_GetSettings(CType(Web.HttpContext.Current.Session.Item("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS", Web.HttpContext.Current.Session.Item("ccUnDepositedFundAccount"), False, "", False)
                If Not _ELIncomeAccountID = "" AndAlso Not _ELIncomeAccountID = ls_undinfds_AccountID Then
                    dr_EL.Item("IncomeAccountID") = _ELIncomeAccountID
                Else
                    dr_EL.Item("IncomeAccountID") = DBNull.Value
                End If
                If Not _ELExpenseAccountID = "" AndAlso Not _ELExpenseAccountID = ls_undinfds_AccountID Then
                    dr_EL.Item("ExpenseAccountID") = _ELExpenseAccountID
                Else
                    dr_EL.Item("ExpenseAccountID") = DBNull.Value
                End If

                ' Guid.Parse throws on a ClassID that is not a GUID, and the Catch turns that into
                ' _ErrorMessage.
                If Not _ClassID = "" Then
                    dr_EL.Item("ClassID") = Guid.Parse(_ClassID)
                Else
                    dr_EL.Item("ClassID") = DBNull.Value
                End If

                ' Forieng Currency
                Dim lf_ELCostForeign

                ' The foreign cost comes from the multiplier already stored on the row and the
                ' ELCost just written, so the multiplier of the original insert is kept. For
                ' example, multiplier 1.1 and ELCost 100 give 110.
                lf_ELCostForeign = dr_EL.Item("CurrencyMultiplier") * dr_EL.Item("ELCost")
                lf_ELCostForeign = CDbl(lf_ELCostForeign) ' Changed for issue #3942.
                dr_EL.Item("ELCostForeign") = lf_ELCostForeign
                dr_EL.Item("ELPosted") = _ELPosted
                dr_EL.Item("ShowMemoOnInvoice") = _ShowMemoOnInvoice
                dr_EL.Item("ShowMemoOnJournal") = _ShowMemoOnJournal
                If Not _ApprovedBy = "" Then dr_EL.Item("ApprovedBy") = _ApprovedBy
                dr_EL.Item("ApprovalStatus") = _ApprovalStatus
                dr_EL.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                dr_EL.Item("PurchaseTaxRate") = _PurchaseTaxRate
                If TransactionID = "" Then
                    dr_EL.Item("TransactionID") = DBNull.Value
                Else
                    dr_EL.Item("TransactionID") = Guid.Parse(TransactionID)
                End If

                ' The lock is checked after the row was edited in memory but before any database
                ' write, so a rejection leaves the stored row, the totals and the journal
                ' unchanged.
                If LockAtContractAmount() = True Then
                    _ReturnMessage = "You cannot update Expense Entry to this Project.Lock at contract amount Rule has been set to this Project."
                    lb_NeedsRefresh = True
                    Return False
                End If
                ' Totals are adjusted before _da_EL.Update. With isNewEntry False, the method
                ' reads the still-unchanged stored row to subtract its old amounts, then adds the
                ' new ones. Running it after the update would subtract the new amounts instead of
                ' the old.
                fp_RedoProjectAmtsChg(False)

                Dim ls_ProjectJournalID As String = "", ls_JournalID As String = ""
                ' Any journal note of type 8 linked to this entry is deleted. Its JournalID is
                ' kept, so the note written below reuses the same ID.
                If Not _ELID.Trim() = "" Then
                    'get journal id before deleting
                    ls_ProjectJournalID = "SELECT JournalID FROM ProjectJournal WHERE JType = 8 AND LinkID= '" & fs_SqlText(_ELID) & "';"
                    ls_JournalID = gf_ExecuteQueryScalar(ls_ProjectJournalID, Web.HttpContext.Current.Session.Item("cnGlobal"))

                    ls_ProjectJournalID = "DELETE FROM ProjectJournal WHERE JType = 8 AND LinkID= '" & fs_SqlText(_ELID) & "';"
                    gf_ExecuteQuery(_Connection, ls_ProjectJournalID)
                End If


                ' A new note is written only when both the memo flag and ShowMemoOnJournal are
                ' non-zero. It has status -1, type 8 and the ELID as LinkID. Dates use US format,
                ' wrapped in # for Access and in quotes for SQL Server.
                If Not (_ELMemoFlag = False) And Not (_ShowMemoOnJournal = False) Then

                    If ls_JournalID = "" Then
                        ls_JournalID = Guid.NewGuid.ToString
                    End If

                    ls_ProjectJournalID = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType," &
                            "LinkID,LastUpdated) VALUES ("
                    If _databaseType = DataBaseType.MSAccess Then
                        ls_ProjectJournalID = ls_ProjectJournalID & " {guid {" & ls_JournalID & "}},'"
                    Else
                        ls_ProjectJournalID = ls_ProjectJournalID & " '{" & ls_JournalID & "}','"
                    End If

                    ls_ProjectJournalID = ls_ProjectJournalID & fs_SqlText(_ProjectID) & "',"
                    If _databaseType = DataBaseType.SQL Then
                        ls_ProjectJournalID = ls_ProjectJournalID & "'" & MakeUSDATE(_ELDate, False) & "','"
                    Else
                        ls_ProjectJournalID = ls_ProjectJournalID & "#" & MakeUSDATE(_ELDate, False) & "#,'"
                    End If
                    ls_ProjectJournalID = ls_ProjectJournalID & fs_SqlText(_EmployeeID) & "','"
                    ls_ProjectJournalID = ls_ProjectJournalID & _ELMemo.Replace("'", "''") & "',-1,8,'"
                    ls_ProjectJournalID = ls_ProjectJournalID & fs_SqlText(_ELID) & "',"
                    If _databaseType = DataBaseType.SQL Then
                        ls_ProjectJournalID = ls_ProjectJournalID & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "')"
                    Else
                        ls_ProjectJournalID = ls_ProjectJournalID & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#)"
                    End If

                    gf_ExecuteQuery(_Connection, ls_ProjectJournalID)
                End If
                dr_EL.EndEdit()
                ' The command builder's UPDATE writes the edited row. Reimbursable records are
                ' then refreshed with both flags False, whereas the delete passes True as the
                ' second argument.
                _da_EL.Update(_dt_EL)
                Dim lsELACAArray As New ArrayList
                lsELACAArray.Add(ELID.ToString)
                gp_InsertReimbursableVB(lsELACAArray, False, False)
                _ReturnMessage = "Data updated successfully."
                Return True
            Catch ex As Exception
                ' The message is either the custom text extracted from the exception or the raw
                ' exception text, encoded for use inside a JavaScript string.
                Dim ls_Msg As String = gf_ExtractCustomExceptionMessage(ex)
                If Not ls_Msg = "" Then
                    _ErrorMessage = ls_Msg
                Else
                    _ErrorMessage = System.Web.HttpUtility.JavaScriptStringEncode(ex.Message.ToString)
                End If

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads the entry for the ELID argument, or for _ELID when the argument is empty, into the
        ''' fields. Each null column gets a fixed default. It returns False with a message when no
        ''' row exists. It does not set _ELID from the argument, which is why DeleteExpenseEntry
        ''' assigns it afterwards. The adapter it creates replaces _da_EL.
        ''' </summary>
        Public Function GetExpenseEntryDetails(Optional ByVal ELID As String = "") As Boolean
            'This function retrieves entry data from the database 
            'for use in an Insert Mode or an Update Mode.

            If ELID = "" Then
                If _databaseType = DataBaseType.SQL Then
                    _da_EL = New OleDbDataAdapter("SELECT * FROM ExpenseLog WHERE ELID='{" & fs_SqlGuid(_ELID) & "}'", _Connection)
                Else
                    _da_EL = New OleDbDataAdapter("SELECT * FROM ExpenseLog WHERE ELID={guid {" & fs_SqlGuid(_ELID) & "}}", _Connection)
                End If

            Else
                If _databaseType = DataBaseType.SQL Then
                    _da_EL = New OleDbDataAdapter("SELECT * FROM ExpenseLog WHERE ELID='{" & fs_SqlGuid(ELID) & "}'", _Connection)
                Else
                    _da_EL = New OleDbDataAdapter("SELECT * FROM ExpenseLog WHERE ELID={guid {" & fs_SqlGuid(ELID) & "}}", _Connection)
                End If
            End If


            Dim lr_EL As DataRow
            Dim ldt_EL As New DataTable
            ' Constraints are turned off and the earlier result is cleared, so repeated calls
            ' neither pile up rows nor fail on keys. The fill is retried once after a one-second
            ' pause.
            _ds_EL.EnforceConstraints = False
            If _ds_EL.Tables.Contains("ExpenseEntryDetails") Then _ds_EL.Tables("ExpenseEntryDetails").Clear()
            Try
                _da_EL.Fill(_ds_EL, "ExpenseEntryDetails")
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
                _da_EL.Fill(_ds_EL, "ExpenseEntryDetails")
            End Try
            ldt_EL = _ds_EL.Tables("ExpenseEntryDetails")
            If ldt_EL.Rows.Count <= 0 Then
                _ReturnMessage = "This Expense Entry does not exist."
                Return False
            End If

            lr_EL = ldt_EL.Rows(0)

            'rev 1.1
            _EmployeeID = lr_EL.Item("EmployeeID") & ""
            _ProjectID = lr_EL.Item("ProjectID") & ""
            _ExpID = lr_EL.Item("ExpID") & ""

            If Not IsDBNull(lr_EL.Item("ELCost")) Then
                _ELCost = lr_EL.Item("ELCost")
            Else
                _ELCost = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELUnits")) Then
                _ELUnits = lr_EL.Item("ELUnits")
            Else
                _ELUnits = 0
            End If

            _ELDescription = lr_EL.Item("ELDescription") & ""
            ' ELDate is read without a null check, so a null date throws here.
            _ELDate = lr_EL.Item("ELDate")
            If Not IsDBNull(lr_EL.Item("ELBilled")) Then
                _ELBilled = lr_EL.Item("ELBilled")
            Else
                _ELBilled = "N"
            End If
            If Not IsDBNull(lr_EL.Item("ELBillable")) Then
                _ELBillable = lr_EL.Item("ELBillable")
            Else
                _ELBillable = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELChgAmt")) Then
                _ELChgAmt = lr_EL.Item("ELChgAmt")
            Else
                _ELChgAmt = 0
            End If
            ' A stored memo is passed through CRTF2Text before use. A null memo gives "" and a
            ' null markup gives 0.
            _ELMemo = IIf(IsDBNull(lr_EL.Item("ELMemo")), "", CRTF2Text(lr_EL.Item("ELMemo") & ""))
            _ELMarkup = IIf(IsDBNull(lr_EL.Item("ELMarkup")), 0, lr_EL.Item("ELMarkup"))
            If Not IsDBNull(lr_EL.Item("ELMemoFlag")) Then
                _ELMemoFlag = lr_EL.Item("ELMemoFlag")
            Else
                _ELMemoFlag = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELTax1")) Then
                _ELTax1 = lr_EL.Item("ELTax1")
            Else
                _ELTax1 = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELTax2")) Then
                _ELTax2 = lr_EL.Item("ELTax2")
            Else
                _ELTax2 = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELTax3")) Then
                _ELTax3 = lr_EL.Item("ELTax3")
            Else
                _ELTax3 = 0
            End If

            If Not IsDBNull(lr_EL.Item("ELFlag1")) Then
                _ELFlag1 = lr_EL.Item("ELFlag1")
            Else
                _ELFlag1 = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELFlag2")) Then
                _ELFlag2 = lr_EL.Item("ELFlag2")
            Else
                _ELFlag2 = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELFlag3")) Then
                _ELFlag3 = lr_EL.Item("ELFlag3")
            Else
                _ELFlag3 = 0
            End If
            If Not IsDBNull(lr_EL.Item("ELPosted")) Then
                _ELPosted = lr_EL.Item("ELPosted")
            Else
                _ELPosted = 0
            End If
            If Not IsDBNull(lr_EL.Item("IsSub")) Then
                _isSub = lr_EL.Item("IsSub")
            Else
                _isSub = 0
            End If

            _Other1 = lr_EL.Item("Other1") & ""
            _Other2 = lr_EL.Item("Other2") & ""
            _Other3 = lr_EL.Item("Other3") & ""
            _Other4 = lr_EL.Item("Other4") & ""
            _Other5 = lr_EL.Item("Other5") & ""
            _Other6 = lr_EL.Item("Other6") & ""
            _Classification = lr_EL.Item("Classification") & ""


            If Not IsDBNull(lr_EL.Item("ELPaid")) Then
                _ELPaid = lr_EL.Item("ELPaid")
            Else
                _ELPaid = 0
            End If

            If Not IsDBNull(lr_EL.Item("DatePaid")) Then
                _DatePaid = lr_EL.Item("DatePaid")
            Else
                _DatePaid = CDate(Nothing)
            End If


            ' A missing CreatedOn falls back to the entry date, and a missing LastUpdated to the
            ' current UTC time.
            If Not IsDBNull(lr_EL.Item("CreatedOn")) Then
                _CreatedOn = lr_EL.Item("CreatedOn")
            Else
                _CreatedOn = ELDate
            End If

            If Not IsDBNull(lr_EL.Item("LastUpdated")) Then
                _LastUpdated = lr_EL.Item("LastUpdated")
            Else
                _LastUpdated = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            End If

            ' A null LineNumber gives Nothing, which converts to 0 in the Integer field.
            _LineNumber = IIf(IsDBNull(lr_EL.Item("LineNumber")), Nothing, lr_EL.Item("LineNumber"))

            ' A null ELXtra becomes True, which is -1 in the Integer field.
            If Not IsDBNull(lr_EL.Item("ELXtra")) Then
                _ELXtra = lr_EL.Item("ELXtra")
            Else
                _ELXtra = True
            End If

            _ApprovedBy = IIf(IsDBNull(lr_EL.Item("ApprovedBy")), "", lr_EL.Item("ApprovedBy"))

            If Not IsDBNull(lr_EL.Item("ApprovalStatus")) Then
                _ApprovalStatus = lr_EL.Item("ApprovalStatus")
            Else
                _ApprovalStatus = 0
            End If

            _ExpType = IIf(IsDBNull(lr_EL.Item("ExpType")), Nothing, lr_EL.Item("ExpType"))
            ' Null memo switches become True (-1) for the invoice and False (0) for the journal,
            ' replacing the 99 "not set" value.
            If Not IsDBNull(lr_EL.Item("ShowMemoOnInvoice")) Then
                _ShowMemoOnInvoice = lr_EL.Item("ShowMemoOnInvoice")
            Else
                _ShowMemoOnInvoice = True
            End If
            If Not IsDBNull(lr_EL.Item("ShowMemoOnJournal")) Then
                _ShowMemoOnJournal = lr_EL.Item("ShowMemoOnJournal")
            Else
                _ShowMemoOnJournal = False
            End If
            If Not IsDBNull(lr_EL.Item("ELTaxFlag")) Then
                _ELTaxFlag = lr_EL.Item("ELTaxFlag")
            Else
                _ELTaxFlag = 0
            End If
            ' A null WUD becomes 0, not the field's starting value of 1.
            If Not IsDBNull(lr_EL.Item("WUD")) Then
                _WUD = lr_EL.Item("WUD")
            Else
                _WUD = 0
            End If

            If Not IsDBNull(lr_EL.Item("IsProduct")) Then
                _IsProduct = lr_EL.Item("IsProduct")
            Else
                _IsProduct = 0
            End If
            If Not IsDBNull(lr_EL.Item("Reimbursable")) Then
                _Reimbursable = lr_EL.Item("Reimbursable")
            Else
                _Reimbursable = 0
            End If

            If Not IsDBNull(lr_EL.Item("IncomeAccountID")) Then
                _ELIncomeAccountID = lr_EL.Item("IncomeAccountID")
            Else
                _ELIncomeAccountID = "" ' Defaulting Income A/c to blank.
            End If

            If Not IsDBNull(lr_EL.Item("ExpenseAccountID")) Then
                _ELExpenseAccountID = lr_EL.Item("ExpenseAccountID")
            Else
                _ELExpenseAccountID = "" ' Defaulting Expense A/c to blank.
            End If
            If Not IsDBNull(lr_EL.Item("ClassID").ToString) Then
                ClassID = lr_EL.Item("ClassID").ToString ' Defaulting ClassID.
            Else
                ClassID = ""
            End If
            If Not _ClassName = String.Empty Then
                ClassName = lr_EL.Item("ClassID").ToString ' Defaulting ClassName.
            Else
                ClassName = ""
            End If

            If Not IsDBNull(lr_EL.Item("PurchaseTaxRate")) Then
                _PurchaseTaxRate = lr_EL.Item("PurchaseTaxRate")
            Else
                _PurchaseTaxRate = 0
            End If

            If Not IsDBNull(lr_EL.Item("TransactionID")) Then
                TransactionID = lr_EL.Item("TransactionID").ToString
            Else
                TransactionID = ""
            End If

            Return True
        End Function

        ''' <summary>
        ''' The charge is round(cost × units ÷ purchase-tax factor), times the markup factor, times
        ''' the sales-tax factor, rounded again. Rounding uses the session's decimal places and
        ''' rounds halves away from zero. For example, cost 50, 2 units, no purchase tax, 10% markup
        ''' and 5% tax give 100 × 1.1 × 1.05 = 115.5. For a tax-exempt project the tax factor is
        ''' left out. Errors are logged and the charge is left unchanged.
        ''' </summary>
        Private Sub fp_CalcELChgAmt()
            Try
                'This procedure automatically evaluates the expense rates (tax, markups,...)
                'and sets the ELChgAmt property on the object.

                Dim ld_VatRateCalc As Decimal
                Dim ld_ChgAmt As Decimal
                Dim ELUnits As Double
                Dim ld_ELCostToUse As Double
                Dim ld_ELMarkupToUse As Double
                Dim ELBillableToUse As Boolean
                Dim ELTax1ToUse, ELTax2ToUse, ELTax3ToUse As Double

                ELUnits = _ELUnits

                'Define various factors
                ld_ELCostToUse = _ELCost
                ' The markup percent becomes a multiplier, so 10 becomes 1.1.
                ld_ELMarkupToUse = 1 + (_ELMarkup / 100)
                ELBillableToUse = _ELBillable

                ' Negative tax rates count as zero in the charge, though the stored rates
                ' themselves are not changed.
                If _ELTax1 > 0 Then
                    ELTax1ToUse = _ELTax1
                Else
                    ELTax1ToUse = 0
                End If

                If _ELTax2 > 0 Then
                    ELTax2ToUse = _ELTax2
                Else
                    ELTax2ToUse = 0
                End If
                If _ELTax3 > 0 Then
                    ELTax3ToUse = _ELTax3
                Else
                    ELTax3ToUse = 0
                End If
                ' The purchase tax is divided out of the cost. At rate 10, a cost of 110 for 1
                ' unit gives a base of 110 / 1.1 = 100.
                Dim ld_PurchaseTaxRate As Double = (1 + (PurchaseTaxRate / 100))
                If gf_IsProjectTaxExempted(_ProjectID) Then
                    ld_VatRateCalc = 0
                    Dim dbl As Double = CDbl(Decimal.Round(CDec(ld_ELCostToUse * ELUnits / ld_PurchaseTaxRate), CInt(System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)) * ld_ELMarkupToUse
                    dbl = CDbl(Decimal.Round(CDec(dbl), CInt(System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero))
                    ld_ChgAmt = CDec(dbl)
                Else
                    ld_VatRateCalc = CDec(ELTax1ToUse + ELTax2ToUse + ELTax3ToUse)
                    ld_VatRateCalc = 1 + (ld_VatRateCalc / 100)
                    Dim dbl As Double = CDbl(Decimal.Round(CDec(ld_ELCostToUse * ELUnits / ld_PurchaseTaxRate), CInt(System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)) * ld_ELMarkupToUse * CDbl(ld_VatRateCalc)
                    dbl = CDbl(Decimal.Round(CDec(dbl), CInt(System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero))
                    ld_ChgAmt = CDec(dbl)
                End If
                ELChargrAmt = CDbl(ld_ChgAmt)
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Builds and inserts one new ExpenseLog row from the fields. The ELID is taken from pGUID
        ''' when given, otherwise it is new, and it is copied back into _ELID. A memo journal note
        ''' is written before the row, then the row is inserted and the reimbursable records are
        ''' refreshed. On an exception it returns False with _ErrorMessage set.
        ''' </summary>
        Private Function SaveRecord(Optional ByVal pGUID As String = "") As Boolean
            Dim lr_EL As DataRow
            Dim ls_CurrentMultiplier As String
            Dim ls_SQL As String

            Try

                ' Reloading the schema empties _dt_EL, so the adapter's Update inserts only the
                ' row added below.
                GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE 1=2;")
                lr_EL = _dt_EL.NewRow

                If Not pGUID = "" Then
                    lr_EL.Item("ELID") = New Guid(pGUID)
                Else
                    lr_EL.Item("ELID") = Guid.NewGuid
                End If
                _ELID = lr_EL.Item("ELID").ToString

                lr_EL.Item("EmployeeID") = _EmployeeID
                lr_EL.Item("ProjectID") = _ProjectID
                lr_EL.Item("ExpID") = _ExpID
                If Not _ELDescription = "" Then lr_EL.Item("ELDescription") = _ELDescription
                lr_EL.Item("ELDate") = _ELDate
                lr_EL.Item("ELTax1") = _ELTax1
                lr_EL.Item("ELTax2") = _ELTax2
                lr_EL.Item("ELTax3") = _ELTax3
                lr_EL.Item("ELTaxFlag") = _ELTaxFlag

                lr_EL.Item("IsSub") = _isSub
                If _ELBilled = "" Then
                    _ELBilled = "N"
                End If
                lr_EL.Item("ELBilled") = _ELBilled
                lr_EL.Item("ELBillable") = _ELBillable
                lr_EL.Item("ELPosted") = _ELPosted
                lr_EL.Item("ELCost") = _ELCost
                lr_EL.Item("ELChgAmt") = _ELChgAmt
                lr_EL.Item("ELUnits") = _ELUnits
                lr_EL.Item("ELMarkup") = _ELMarkup
                lr_EL.Item("ELMemoFlag") = _ELMemoFlag
                lr_EL.Item("HasLinkedFiles") = 0

                ' While the value is still 99, the column is left out and keeps the database
                ' default.
                If Not _ShowMemoOnInvoice = 99 Then lr_EL.Item("ShowMemoOnInvoice") = _ShowMemoOnInvoice
                If Not _ShowMemoOnJournal = 99 Then lr_EL.Item("ShowMemoOnJournal") = _ShowMemoOnJournal

                If _ELMemo <> "" Then
                    lr_EL.Item("ELMemo") = _ELMemo


                    ' The note is written when the memo is non-empty and ShowMemoOnJournal is
                    ' anything but 0. The 99 "not set" value counts too, so an entry that never
                    ' set the switch still gets a journal note. The note is inserted before the
                    ' expense row itself.
                    If Not _ShowMemoOnJournal = False Then 'If consolidated=0(tick mark is not disabled) and showmemojournal=-1(checked) then save it in journal 
                        Dim ls_journalID As String = Guid.NewGuid.ToString()

                        Dim ls_ProjectJournalID As String = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType," &
                                "LinkID,LastUpdated) VALUES("
                        If _databaseType = DataBaseType.MSAccess Then
                            ls_ProjectJournalID = ls_ProjectJournalID & " {guid {" & ls_journalID & "}},'"
                        Else
                            ls_ProjectJournalID = ls_ProjectJournalID & " '{" & ls_journalID & "}','"
                        End If

                        ls_ProjectJournalID = ls_ProjectJournalID & fs_SqlText(_ProjectID) & "',"
                        If _databaseType = DataBaseType.SQL Then
                            ls_ProjectJournalID = ls_ProjectJournalID & "'" & MakeUSDATE(_ELDate, False) & "','"
                        Else
                            ls_ProjectJournalID = ls_ProjectJournalID & "#" & MakeUSDATE(_ELDate, False) & "#,'"
                        End If
                        ls_ProjectJournalID = ls_ProjectJournalID & fs_SqlText(_EmployeeID) & "','"
                        ls_ProjectJournalID = ls_ProjectJournalID & _ELMemo.Replace("'", "''") & "',-1,8,'"
                        ls_ProjectJournalID = ls_ProjectJournalID & _ELID & "',"
                        If _databaseType = DataBaseType.MSAccess Then
                            ls_ProjectJournalID = ls_ProjectJournalID & "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#)"
                        Else
                            ls_ProjectJournalID = ls_ProjectJournalID & "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "')"
                        End If

                        gf_ExecuteQuery(_Connection, ls_ProjectJournalID)
                    End If
                End If

                ' New Guid throws on a VendorBillID that is not a GUID, and the Catch turns that
                ' into _ErrorMessage.
                If Not _VendorBillID = "" Then lr_EL.Item("VendorBillID") = New Guid(_VendorBillID)

                lr_EL.Item("WUD") = _WUD
                lr_EL.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

                If Not _ApprovedBy = "" Then lr_EL.Item("ApprovedBy") = _ApprovedBy
                lr_EL.Item("ApprovalStatus") = _ApprovalStatus
                lr_EL.Item("ELFlag1") = _ELFlag1
                lr_EL.Item("ELFlag2") = _ELFlag2
                lr_EL.Item("ELFlag3") = _ELFlag3
                lr_EL.Item("ELPaid") = _ELPaid
                ' Paid entries get the supplied DatePaid, or today's short date string when none
                ' was set.
                If _ELPaid = True Then lr_EL.Item("DatePaid") = IIf(_DatePaid = CDate(Nothing), Date.Now.ToShortDateString, _DatePaid)
                lr_EL.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

                If Not _ExpType Is Nothing Then lr_EL.Item("ExpType") = _ExpType

                lr_EL.Item("Other1") = _Other1
                lr_EL.Item("Other2") = _Other2
                lr_EL.Item("Other3") = _Other3
                lr_EL.Item("Other4") = _Other4
                lr_EL.Item("Other5") = _Other5
                lr_EL.Item("Other6") = _Other6
                If Not Classification = "" Then
                    lr_EL.Item("Classification") = _Classification
                Else
                    lr_EL.Item("Classification") = ""
                End If

                If lr_EL.Item("Other1") = "" Then lr_EL.Item("Other1") = DBNull.Value
                If lr_EL.Item("Other2") = "" Then lr_EL.Item("Other2") = DBNull.Value
                If lr_EL.Item("Other3") = "" Then lr_EL.Item("Other3") = DBNull.Value
                If lr_EL.Item("Other4") = "" Then lr_EL.Item("Other4") = DBNull.Value
                If lr_EL.Item("Other5") = "" Then lr_EL.Item("Other5") = DBNull.Value
                If lr_EL.Item("Other6") = "" Then lr_EL.Item("Other6") = DBNull.Value

                lr_EL.Item("IsProduct") = _IsProduct
                lr_EL.Item("Reimbursable") = _Reimbursable
                lr_EL.Item("ELXtra") = _ELXtra
                lr_EL.Item("PurchaseTaxRate") = _PurchaseTaxRate
                ' The row's currency and multiplier are looked up again here, so the stored
                ' multiplier is the current one for the employee's currency, or 1 when the
                ' employee has none.
                Dim ls_EmpCurrencyID As String = gf_ExecuteQueryScalar("SELECT CurrencyID From Employee Where EmployeeID='" & fs_SqlText(_EmployeeID) & "'", _Connection) & ""
                If ls_EmpCurrencyID = "" Then
                    lr_EL.Item("CurrencyMultiplier") = 1
                Else
                    lr_EL.Item("CurrencyID") = ls_EmpCurrencyID
                    ls_SQL = "SELECT CurrentMultiplier From CurrencyMultiplier Where "
                    If _databaseType = DataBaseType.MSAccess Then
                        ls_SQL = ls_SQL & "CurrencyID={guid {" & ls_EmpCurrencyID & "}}"
                    Else
                        ls_SQL = ls_SQL & "CurrencyID='{" & ls_EmpCurrencyID & "}'"
                    End If
                    ls_CurrentMultiplier = gf_ExecuteQueryScalar(ls_SQL, _Connection) & ""
                    If ls_CurrentMultiplier.Trim = "" Then ls_CurrentMultiplier = 1
                    lr_EL.Item("CurrencyMultiplier") = CDbl(ls_CurrentMultiplier)
                End If
                lr_EL.Item("ELCostForeign") = _ELCostForeign

                ' An empty account ID, or the literal value tested here, is stored as null.
                If Not _ELIncomeAccountID = "" AndAlso Not _ELIncomeAccountID = "12000" Then
                    lr_EL.Item("IncomeAccountID") = _ELIncomeAccountID
                Else
                    lr_EL.Item("IncomeAccountID") = DBNull.Value
                End If

                If Not _ELExpenseAccountID = "" AndAlso Not _ELExpenseAccountID = "12000" Then
                    lr_EL.Item("ExpenseAccountID") = _ELExpenseAccountID
                Else
                    lr_EL.Item("ExpenseAccountID") = DBNull.Value
                End If
                If Not _ClassID = "" Then
                    lr_EL.Item("ClassID") = Guid.Parse(_ClassID)
                Else
                    lr_EL.Item("ClassID") = DBNull.Value
                End If

                If Not _APTransactionID = "" Then
                    lr_EL.Item("APTransactionID") = Guid.Parse(_APTransactionID)
                Else
                    lr_EL.Item("APTransactionID") = DBNull.Value
                End If

                ' After the row is added, Update runs the builder's INSERT. Reimbursable records
                ' are then refreshed for the new ELID.
                _dt_EL.Rows.Add(lr_EL)
                _da_EL.Update(_dt_EL)
                Dim lsELACAArray As New ArrayList
                lsELACAArray.Add(lr_EL.Item("ELID").ToString)
                gp_InsertReimbursableVB(lsELACAArray, False, False)
                _ReturnMessage = "Data saved successfully."

                Return True
            Catch ex As Exception
                Dim ls_Msg As String = gf_ExtractCustomExceptionMessage(ex)
                If Not ls_Msg = "" Then
                    _ErrorMessage = ls_Msg
                Else
                    _ErrorMessage = System.Web.HttpUtility.JavaScriptStringEncode(ex.Message.ToString)
                End If

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Keeps the project's cached expense totals in step. With isNewEntry False it first reads
        ''' the stored row and subtracts its old amounts. Unless lb_Delete is True, it then adds the
        ''' entry's current amounts. Insert uses (True, False), update (False, False) and delete
        ''' (False, True). Errors are logged, not raised, so a failed total update does not undo the
        ''' entry's own write.
        ''' </summary>
        Private Sub fp_RedoProjectAmtsChg(Optional ByVal isNewEntry As Boolean = True, Optional ByVal lb_Delete As Boolean = False)
            Dim ls_TotReimbursableExpenseCostAmt As String
            Dim ls_TotNonReimbursableExpenseCostAmt As String
            Dim ls_TotalExpenseCostAmt As String
            Dim ls_EstimatedCost As String
            Dim ls_TotalExpenseBillAmt As String
            Dim ls_TotalAmountBillable As String
            Dim lb_OldBillable As Boolean
            Dim OriginalAmount As Double
            Dim OriginalChgAmt As Double
            Dim bTrueIsEmployeeValue As Boolean = True
            Dim ls_ExpCost As Decimal
            Dim ls_ExpBillAmt As Decimal


            Dim Datalb_ELBillable As Int16 = _ELBillable
            Dim Dataldbl_ELUnits As Double = _ELUnits
            Dim ls_ELUnits As String
            Dim dbl_Current As Double = 0

            Dim dblCalcamount As Double

            ' The current cost and charge are the new figures to add.
            ls_ExpCost = _ELCost
            ls_ExpBillAmt = _ELChgAmt

            'Now calculate and assign project amts
            Dim da_project As OleDbDataAdapter, cb_project As OleDbCommandBuilder, dsProj As DataSet
            Dim dt As DataRow()

            Dim ProjectSQL As String = "SELECT ProjectID,calc_TotNonReimbExpCost,calc_TotReimbExpCost," _
                            & "calc_TotalExpCostAmt,calc_TotalExpBillAmt,ProjectCost,calc_TotalAmtBillable FROM PROJECT WHERE " _
                            & "ProjectID = '" & fs_SqlText(_ProjectID) & "';"
            da_project = New OleDbDataAdapter(ProjectSQL, _Connection)
            cb_project = New OleDbCommandBuilder(da_project)
            dsProj = New DataSet
            Try
                da_project.Fill(dsProj, "Proj")
            Catch ex As Exception
                Threading.Thread.Sleep(1000)
                da_project.Fill(dsProj, "Proj")
            End Try
            Try


                ' The starting totals come from the cached _ProjectTable, not from the row just
                ' filled into dsProj. They are then written into the dsProj row, so a stale cache
                ' overwrites newer database values. Without a project table the totals start
                ' empty.
                If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 Then

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost")) Then
                        ls_TotNonReimbursableExpenseCostAmt = CDbl(_ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotReimbExpCost")) Then
                        ls_TotReimbursableExpenseCostAmt = CDbl(_ProjectTable.Rows(0).Item("calc_TotReimbExpCost"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotalExpCostAmt")) Then
                        ls_TotalExpenseCostAmt = CDbl(_ProjectTable.Rows(0).Item("calc_TotalExpCostAmt"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("ProjectCost")) Then
                        ls_EstimatedCost = CDbl(_ProjectTable.Rows(0).Item("ProjectCost"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotalExpBillAmt")) Then
                        ls_TotalExpenseBillAmt = CDbl(_ProjectTable.Rows(0).Item("calc_TotalExpBillAmt"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotalAmtBillable")) Then
                        ls_TotalAmountBillable = CDbl(_ProjectTable.Rows(0).Item("calc_TotalAmtBillable"))
                    End If
                End If


                Dim b_NewBillable As Boolean = Datalb_ELBillable
                ls_ELUnits = Dataldbl_ELUnits
                If ls_ELUnits = "" Then
                    dbl_Current = "1"
                Else
                    dbl_Current = Dataldbl_ELUnits
                End If
                ' The amount added is units × cost, formatted to the session's decimal places. For
                ' example, 2 × 50 gives 100.
                dblCalcamount = FormatNumber(dbl_Current * ls_ExpCost, Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts"))

                'Remove the previously saved amount
                If isNewEntry = False Then

                    ' The session number format, with commas turned into periods, serves as the
                    ' Access FORMAT pattern for the stored amount.
                    Dim ls_US_NumberFormat As String = CType(System.Web.HttpContext.Current.Session.Item("NumberFormat"), String).Replace(",", ".")
                    'change code as per timesheet changes for changing decimal precision
                    Dim dr_ELRec As IDataReader = Nothing
                    Dim strSQL As String
                    If _databaseType = DataBaseType.SQL Then
                        ' On SQL Server the stored cost × units is cast and rounded to the
                        ' session's decimal places. On Access it is formatted with the pattern
                        ' above.
                        strSQL = "SELECT ELBillable,ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ") AS OrginalAmount,ELChgAmt FROM ExpenseLog WHERE "
                    Else 'MS Access
                        strSQL = "SELECT ELBillable,(FORMAT(ELCOST*ELUnits,'" & ls_US_NumberFormat & "')) AS OrginalAmount,ELChgAmt FROM ExpenseLog WHERE "
                    End If
                    If _databaseType = DataBaseType.MSAccess Then
                        strSQL = strSQL & "ELID={guid {" & fs_SqlGuid(_ELID) & "}};"
                    ElseIf _databaseType = DataBaseType.SQL Then
                        strSQL = strSQL & "ELID='{" & fs_SqlGuid(_ELID) & "}';"
                    End If

                    dr_ELRec = Nothing
                    Try
                        dr_ELRec = gf_ExecuteReader(strSQL, _Connection)
                        While dr_ELRec.Read()
                            lb_OldBillable = dr_ELRec(0)
                            OriginalAmount = FormatCurrency(CDbl(dr_ELRec(1)), System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts"))
                            If Not IsDBNull(dr_ELRec(2)) Then OriginalChgAmt = CDbl(dr_ELRec(2))
                        End While
                    Catch ex As Exception
                        Throw
                    Finally
                        gp_CloseReader(dr_ELRec)
                    End Try

                    ' Non-billable entries count in calc_TotNonReimbExpCost, and billable ones in
                    ' calc_TotReimbExpCost and in both bill totals. Both kinds count in the total
                    ' cost and ProjectCost. For example, an old billable entry with cost 100 and
                    ' charge 115.5 takes 100 off the cost totals and 115.5 off the bill totals.
                    Select Case lb_OldBillable
                        Case False 'Was not billable
                            ls_TotNonReimbursableExpenseCostAmt -= OriginalAmount
                            ls_TotReimbursableExpenseCostAmt = ls_TotReimbursableExpenseCostAmt
                            ls_TotalExpenseCostAmt -= OriginalAmount
                            ls_EstimatedCost -= OriginalAmount
                            ls_TotalExpenseBillAmt = ls_TotalExpenseBillAmt
                            ls_TotalAmountBillable = ls_TotalAmountBillable
                        Case bTrueIsEmployeeValue 'Was billable
                            ls_TotNonReimbursableExpenseCostAmt = ls_TotNonReimbursableExpenseCostAmt
                            ls_TotReimbursableExpenseCostAmt -= OriginalAmount
                            ls_TotalExpenseCostAmt -= OriginalAmount
                            ls_EstimatedCost -= OriginalAmount
                            ls_TotalExpenseBillAmt -= OriginalChgAmt
                            ls_TotalAmountBillable -= OriginalChgAmt
                    End Select
                End If

                'Add in the new calculated amount
                If lb_Delete = False Then
                    ' The current amounts are added with the same mapping. Changing the same
                    ' billable entry to cost 120 and charge 138.6 results in a net +20 on the cost
                    ' totals and +23.1 on the bill totals.
                    Select Case b_NewBillable
                        Case False 'Not billable
                            ls_TotNonReimbursableExpenseCostAmt += dblCalcamount
                            ls_TotReimbursableExpenseCostAmt = ls_TotReimbursableExpenseCostAmt
                            ls_TotalExpenseCostAmt += dblCalcamount
                            ls_EstimatedCost += dblCalcamount
                            ls_TotalExpenseBillAmt = ls_TotalExpenseBillAmt
                            ls_TotalAmountBillable = ls_TotalAmountBillable
                        Case bTrueIsEmployeeValue 'Billable
                            ls_TotNonReimbursableExpenseCostAmt = ls_TotNonReimbursableExpenseCostAmt
                            ls_TotReimbursableExpenseCostAmt += dblCalcamount
                            ls_TotalExpenseCostAmt += dblCalcamount
                            ls_EstimatedCost += dblCalcamount
                            ls_TotalExpenseBillAmt += ls_ExpBillAmt
                            ls_TotalAmountBillable += ls_ExpBillAmt
                    End Select
                End If

                dt = dsProj.Tables("Proj").Select("ProjectID = '" & fs_SqlText(_ProjectID) & "'")

                If Not dt Is Nothing AndAlso dt.Length > 0 Then

                    dt(0).BeginEdit()
                    ' An empty total is written as null. Update failures are only logged.
                    dt(0).Item("calc_TotNonReimbExpCost") = IIf(Not ls_TotNonReimbursableExpenseCostAmt = "", ls_TotNonReimbursableExpenseCostAmt, DBNull.Value)
                    dt(0).Item("calc_TotReimbExpCost") = IIf(Not ls_TotReimbursableExpenseCostAmt = "", ls_TotReimbursableExpenseCostAmt, DBNull.Value)
                    dt(0).Item("calc_TotalExpCostAmt") = IIf(Not ls_TotalExpenseCostAmt = "", ls_TotalExpenseCostAmt, DBNull.Value)
                    dt(0).Item("ProjectCost") = IIf(Not ls_EstimatedCost = "", ls_EstimatedCost, DBNull.Value)
                    dt(0).Item("calc_TotalExpBillAmt") = IIf(Not ls_TotalExpenseBillAmt = "", ls_TotalExpenseBillAmt, DBNull.Value)
                    dt(0).Item("calc_TotalAmtBillable") = IIf(Not ls_TotalAmountBillable = "", ls_TotalAmountBillable, DBNull.Value)
                    dt(0).EndEdit()
                    Try
                        da_project.Update(dsProj.Tables("Proj"))
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                dt = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the entry must be rejected, with _ReturnMessage saying why: PreventEL
        ''' is set, or the budget would pass the contract amount and StopatLimit is set. When the
        ''' project allows going over and SkipELEVal is 0, an entry whose expenses are outside the
        ''' contract is made billable and marked extra instead. A zero contract amount, no project
        ''' table or an exception all give False.
        ''' </summary>
        Public Function LockAtContractAmount() As Boolean
            Try

                If Not _ProjectTable Is Nothing AndAlso _
                    _ProjectTable.Rows.Count > 0 Then

                    Dim ldbl_TotTimeBillAmtWOExtra As Double
                    Dim ldbl_ContractAmt As Double
                    Dim ldbl_TotNonReimbExpAmt As Double
                    Dim ldbl_TotReimbExpAmt As Double
                    Dim ld_SpentAmt As Double
                    Dim ld_BudgetAmt As Double

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotalLaborBillAmtWOExtra")) Then
                        ldbl_TotTimeBillAmtWOExtra = _ProjectTable.Rows(0).Item("calc_TotalLaborBillAmtWOExtra")
                    Else
                        ldbl_TotTimeBillAmtWOExtra = 0
                    End If

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost")) Then
                        ldbl_TotNonReimbExpAmt = _ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost")
                    Else
                        ldbl_TotNonReimbExpAmt = 0
                    End If

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("ProjectConAmt")) Then
                        ldbl_ContractAmt = _ProjectTable.Rows(0).Item("ProjectConAmt")
                    Else
                        ldbl_ContractAmt = 0
                    End If

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotReimbExpCost")) Then
                        ldbl_TotReimbExpAmt = _ProjectTable.Rows(0).Item("calc_TotReimbExpCost")
                    Else
                        ldbl_TotReimbExpAmt = 0
                    End If

                    ' PreventEL blocks here too, so callers that reach the lock without the
                    ' earlier check still reject the entry.
                    If Not _ProjectTable Is Nothing AndAlso _
                        Not IsDBNull(_ProjectTable.Rows(0).Item("PreventEL")) AndAlso _
                        _ProjectTable.Rows(0).Item("PreventEL") <> 0 Then
                        _ReturnMessage = "You cannot record entries, because Prevent EL rule is set ON for the selected project."
                        Return True
                    End If

                    ' A contract amount of 0 means there is no contract, so no budget check is
                    ' made.
                    If Not ldbl_ContractAmt = 0 Then


                        gp_ContractAmountSpent( _
                            _ProjectTable.Rows(0).Item("ProjectID"), _
                            _EvaluateTEBillableOnly, _
                            _ProjectTable.Rows(0).Item("ExpPartofContract"), _
                            ld_BudgetAmt, ld_SpentAmt)

                        ' The amount this entry now spends is added, and its amount as stored is
                        ' subtracted, so an edited entry is not counted twice. For example,
                        ' contract 1000, spent 950, current entry 80 and stored amount 30 give
                        ' 1000. Since 1000 < 1000 is false, the entry passes.
                        ld_BudgetAmt += ff_ContractAmountSpentByCurrentEntry(CBool(_ProjectTable.Rows(0).Item("ExpPartofContract")))
                        ld_BudgetAmt -= fp_OriginalAmount(CStr(_ProjectTable.Rows(0).Item("ProjectID")), CBool(_ProjectTable.Rows(0).Item("ExpPartofContract")), _ELID)


                        If ldbl_ContractAmt < ld_BudgetAmt Then
                            ' When StopatLimit is non-zero, going over budget blocks the entry.
                            If Not _ProjectTable.Rows(0).Item("StopatLimit") = 0 Then
                                _ReturnMessage = "Settings for this project prevent entries when over-budget."
                                Return True
                            Else

                                If _ProjectTable.Rows(0).Item("StopatLimit") = 0 And _
                                    _ProjectTable.Rows(0).Item("SkipELEVal") = 0 Then
                                    ' When expenses are not part of the contract, the entry
                                    ' becomes billable (-1) and extra (-1). fp_OriginalAmount and
                                    ' ff_ContractAmountSpentByCurrentEntry count only entries
                                    ' whose ELXtra is 0 in that case.
                                    If _ProjectTable.Rows(0).Item("ExpPartofContract") = 0 Then
                                        If _ELBillable = 0 Then _ELBillable = -1
                                        If _ELBillable = -1 Then _ELXtra = -1
                                    End If
                                    Return False
                                ElseIf _ProjectTable.Rows(0).Item("StopatLimit") = 0 And _
                                    _ProjectTable.Rows(0).Item("SkipELEVal") <> 0 Then
                                    Return False
                                End If
                            End If


                        End If
                    End If
                    Return False
                End If
            Catch ex As Exception
                _ErrorMessage = ex.Message
                Return False
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Returns the stored contract amount of one entry, using the same counting rules as
        ''' ff_ContractAmountSpentByCurrentEntry. Outside the contract it is cost × units of entries
        ''' that are not extra, billable only when required. Inside the contract, non-billable
        ''' entries count cost × units and billable non-extra ones the marked-up, taxed amount. An
        ''' empty ELID, as for a new entry, or an empty result returns 0.
        ''' </summary>
        Public Function fp_OriginalAmount(ls_ProjectID As String, lb_ExpPartOfContractAmt As Boolean, ls_CurELID As String) As Double
            fp_OriginalAmount = 0
            If Not ls_CurELID = "" Then
                Dim strSQL As String
                Dim ReturnAmt As String
                Dim ls_US_NumberFormat As String = CType(System.Web.HttpContext.Current.Session.Item("NumberFormat"), String).Replace(",", ".")

                'change code as per timesheet changes for changing decimal precision
                If _databaseType = DataBaseType.SQL Then
                    strSQL = " SELECT SUM(ROUND(CAST(ELCOST*ELUnits AS DECIMAL(32,4))," & System.Web.HttpContext.Current.Session.Item("DecimalPlacesForAmounts") & ")) as Amount"
                Else 'MS Access
                    strSQL = " SELECT SUM(FORMAT(ELCOST*ELUnits,'" & ls_US_NumberFormat & "')) as Amount"
                End If
                strSQL = strSQL & " FROM ExpenseLog"

                If lb_ExpPartOfContractAmt = False Then
                    If _EvaluateTEBillableOnly = False Then
                        strSQL = strSQL & " WHERE ELXtra=0 AND ProjectID='" & fs_SqlText(ls_ProjectID) & "'"
                    Else
                        strSQL = strSQL & " WHERE ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fs_SqlText(ls_ProjectID) & "'"
                    End If
                Else 'ExpPartOfContract=true
                    If _EvaluateTEBillableOnly = False Then
                        strSQL = strSQL & " WHERE ELBillable=0 AND ProjectID='" & fs_SqlText(ls_ProjectID) & "'"

                        If _databaseType = DataBaseType.MSAccess Then
                            strSQL = strSQL & " AND ELID={guid {" & fs_SqlGuid(ls_CurELID) & "}}"
                        Else
                            strSQL = strSQL & " AND ELID='{" & fs_SqlGuid(ls_CurELID) & "}'"
                        End If

                        strSQL = strSQL & " UNION ALL"

                        ' The billable amount is cost × units, plus markup, plus the three taxes
                        ' applied to the marked-up amount. For example, 100 with 10% markup and 5%
                        ' tax gives 110 + 5.5 = 115.5.
                        strSQL = strSQL & " SELECT SUM((ELCost*ELUnits) + (ELCost*ELUnits*(ELMarkup/100)) + (((ELCost*ELUnits)+ (ELCost*ELUnits*(ELMarkup/100)))*((ELTax1+ELTax2+ELTax3)/100))  )  as Amount"
                        strSQL = strSQL & " FROM ExpenseLog"
                        strSQL = strSQL & " WHERE ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fs_SqlText(ls_ProjectID) & "'"
                    Else
                        strSQL = " SELECT SUM((ELCost*ELUnits) + (ELCost*ELUnits*(ELMarkup/100)) + (((ELCost*ELUnits)+ (ELCost*ELUnits*(ELMarkup/100)))*((ELTax1+ELTax2+ELTax3)/100))  )  as Amount"
                        strSQL = strSQL & " FROM ExpenseLog"
                        strSQL = strSQL & " WHERE ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fs_SqlText(ls_ProjectID) & "'"
                    End If
                End If
                ' Every variant is limited to the one entry being evaluated.
                If _databaseType = DataBaseType.MSAccess Then
                    strSQL = strSQL & " AND ELID={guid {" & fs_SqlGuid(ls_CurELID) & "}};"
                Else
                    strSQL = strSQL & " AND ELID='{" & fs_SqlGuid(ls_CurELID) & "}';"
                End If

                ReturnAmt = gf_ExecuteQueryScalar(strSQL, _Connection)
                If Not ReturnAmt = "" Then fp_OriginalAmount = ReturnAmt & ""
            End If
        End Function

        ''' <summary>
        ''' Computes the current entry's contract amount from its fields. Outside the contract it is
        ''' cost × units, when the entry is not extra and, if only billable entries count, billable.
        ''' Inside the contract, a non-billable entry counts cost × units, and a billable non-extra
        ''' one counts cost × units × markup factor × tax factor. For example, cost 50, 2 units, 10%
        ''' markup and 5% tax give 115.5. Any other case gives 0.
        ''' </summary>
        Private Function ff_ContractAmountSpentByCurrentEntry(ByVal lb_ExpPartOfContractAmt As Boolean) As Double
            ff_ContractAmountSpentByCurrentEntry = 0

            If lb_ExpPartOfContractAmt = False Then
                If _EvaluateTEBillableOnly = False Then
                    If _ELXtra = 0 Then
                        ff_ContractAmountSpentByCurrentEntry = (_ELCost * _ELUnits)
                    End If
                Else 'EvaluateTEBillabeOnly = true
                    If _ELBillable = True And _ELXtra = 0 Then
                        ff_ContractAmountSpentByCurrentEntry = (_ELCost * _ELUnits)
                    End If
                End If
            Else 'ExpPartOfContract = true
                If Not _EvaluateTEBillableOnly = True Then
                    If _ELBillable = False Then
                        ff_ContractAmountSpentByCurrentEntry = (_ELCost * _ELUnits)
                    ElseIf _ELBillable = True And _ELXtra = False Then
                        ff_ContractAmountSpentByCurrentEntry = (_ELCost * _ELUnits) * (1 + (_ELMarkup / 100)) * (1 + ((_ELTax1 + _ELTax2 + _ELTax3) / 100))
                    End If
                Else 'EvaluateTEBillable = True
                    If _ELBillable = True And _ELXtra = False Then
                        ff_ContractAmountSpentByCurrentEntry = (_ELCost * _ELUnits) * (1 + (_ELMarkup / 100)) * (1 + ((_ELTax1 + _ELTax2 + _ELTax3) / 100))
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the employee's currency as "CurrencyID|multiplier|symbol", or "" when the
        ''' employee has no currency. When the currency query finds no row, indexing throws. The
        ''' exception is logged and "" is returned.
        ''' </summary>
        Private Function ff_GetEmployeeVendorCurrency(pEmpVenID As String) As String
            Dim ls_SQL As String = String.Empty
            Dim ls_CurrencyID As String = String.Empty
            Dim ls_Multiplier As String = String.Empty
            Dim ls_CurrencySymbol As String = String.Empty
            Dim drCurrencyCollection As DataRowCollection = Nothing
            Dim ls_ReturnQueue As String = ""
            Try
                ls_SQL = "SELECT CurrencyID FROM Employee WHERE EmployeeID='" & fs_SqlText(pEmpVenID) & "';"
                ls_CurrencyID = gf_ExecuteQueryScalar(ls_SQL, _Connection)
                If Not ls_CurrencyID = "" Then

                    ls_SQL = "SELECT CurrencyID,CurrentMultiplier,CurrencySymbol FROM CurrencyMultiplier WHERE "

                    If _databaseType = DataBaseType.SQL Then
                        ls_SQL = ls_SQL & " CurrencyID = '{" & ls_CurrencyID & "}';"
                    Else
                        ls_SQL = ls_SQL & " CurrencyID = {guid {" & ls_CurrencyID & "}};"
                    End If

                    drCurrencyCollection = gf_GetDataRows(ls_SQL)
                    ls_CurrencyID = drCurrencyCollection(0).Item("CurrencyID").ToString
                    ls_Multiplier = drCurrencyCollection(0).Item("CurrentMultiplier") & ""
                    ls_CurrencySymbol = drCurrencyCollection(0).Item("CurrencySymbol") & ""
                    drCurrencyCollection = Nothing

                    ls_ReturnQueue = ls_CurrencyID & "|" & ls_Multiplier & "|" & ls_CurrencySymbol
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            End Try
            Return ls_ReturnQueue
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value can sit inside a quoted SQL string. Nothing becomes
        ''' "".
        ''' </summary>
        Private Shared Function fs_SqlText(ByVal value As Object) As String
            Return (CStr(value) & "").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Parses the value as a GUID and returns it in hyphenated form without braces, which
        ''' callers wrap in their own braces. Text that is not a GUID throws a FormatException.
        ''' </summary>
        Private Shared Function fs_SqlGuid(ByVal value As Object) As String
            Return New Guid(CStr(value)).ToString()
        End Function
    End Class
End Namespace
