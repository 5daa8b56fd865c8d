' Represents one time entry and carries it through insert, update, delete and load against the
' TimeEntry table, while enforcing project rules and keeping the Project row's stored labor totals
' in step. Callers fill the properties, usually by handing in one-row project, activity and
' employee tables, then call InsertTimeEntry, UpdateTimeEntry or DeleteTimeEntry and read
' ReturnMessage or ErrorMessage afterwards. Inserts pass date, prevent-entry, contract-amount and
' control-hours checks, take rates from RatesForTimeEntry, and may be saved as two rows when the
' contract amount or the overtime/comp-time calculation leaves extra hours. The private fields are
' the state shared between these steps, so each step sees the hours, bill flag, rates and ids that
' earlier steps rewrote. Rows are written through a SqlDataAdapter whose INSERT and UPDATE
' commands a SqlCommandBuilder generates from the loaded TimeEntry schema.
Option Explicit On 
Imports System.Data.OleDb
Imports BQWCFAPIClass.BQTimeEntry
Imports BQAccounting2017

Namespace BQTimeEntry
Public Class TimeEntry

#Region "Variable Declaration"
    ''' <summary>
    ''' Held as the text form of a Guid; queries wrap it in braces, and SaveRecord replaces it with
    ''' the id the row was actually saved under.
    ''' </summary>
    Private _TEID As String = String.Empty          'TimeEntry Identifier
    Private _EmployeeID As String = String.Empty    'Employee Identifier
    Private _ProjectID As String = String.Empty     'Project Identifier
    Private _ActivityID As String = String.Empty    'Activity Identifier
    Private _TEDescription As String = String.Empty 'Description
    Private _IncomeAccountID As String = String.Empty
    Private _ExpenseAccountID As String = String.Empty
    Private _TEDate As Date = Date.MinValue           'Date of the Entry
    ''' <summary>
    ''' -1 marks billable and 0 non-billable. Several rules (marketing or overhead projects, a
    ''' passed contract amount) turn -1 into 0, and GetTimeEntryDetails uses -1 when the column is
    ''' null.
    ''' </summary>
    Private _TEBill As Integer = -1                 'Billable?
    Private _TEBillRate As Double = 0.0             'BillRate
    ''' <summary>
    ''' Saved as "N" when empty; DeleteTimeEntry refuses entries whose status is "P" or "B".
    ''' </summary>
    Private _TEBillStatus As String = String.Empty   'Billed?
    Private _TEMemo As String = String.Empty        'Brief Description of the Entry
    Private _Classification As String = String.Empty
    Private _TransactionID As String = String.Empty
    ''' <summary>Set by the time card page, whose open tax boxes carry 1234567890.</summary>
    Public UpdateTaxes As Boolean
    Private _TECostRate As Double = 0.0             'CostRate
    ''' <summary>
    ''' -1 marks extra work. Only entries with 0 count toward the contract amount, and
    ''' UpdateProjectTable posts -1 entries to the Extra labor totals instead of the non-extra ones.
    ''' </summary>
    Private _TEXtraWork As Integer = 0
    ''' <summary>
    ''' Set by UpdateProjectTable to the hours that did not fit in the remaining contract amount;
    ''' when above zero InsertTimeEntry saves them as a second, non-billable row.
    ''' </summary>
    Private _ExtraHours As Double = 0.0         'ExtraHours for LockAtContractAmount Rule
    Private _TransNumOld As Integer = 0
    Private _ProjectName As String                  'ProjectName
    ''' <summary>
    ''' Integer behind the Boolean IsOverTime property, so True is stored as -1. SaveRecord refuses
    ''' to save while it is set and AllowOverTime was turned off.
    ''' </summary>
    Private _TEOT As Integer = 0                    'OverTime or Not.
    ''' <summary>
    ''' Kept in step with the memo: -1 when the memo has text, 0 when it is empty.
    ''' </summary>
    Private _TEMemoExists As Integer = 0
    Private _TEFlag1 As Integer = 0                 'Reserved for future use
    Private _TEFlag2 As Integer = 0                 'Reserved for future use
    Private _TEFlag3 As Integer = 0                 'Reserved for future use
    ''' <summary>
    ''' Exposed as IsApproved. InsertTimeEntry sets it to -1 for auto-approval, which also makes the
    ''' employee the approver and the approval status 2.
    ''' </summary>
    Private _TEPosted As Integer = 0                'Posted 
    Private _TETax1 As Double = 0.0                 'Tax Amount For Tax1
    Private _TETax2 As Double = 0.0                 'Tax Amount For Tax2
    Private _TETax3 As Double = 0.0                 'Tax Amount For Tax3
    ''' <summary>
    ''' InsertTimeEntry resets it to 0 when the project is tax-free or all three tax amounts are
    ''' zero; otherwise the -1 default is what gets saved.
    ''' </summary>
    Private _TETaxFlag As Integer = -1              'This determines whether the time is billed Tax1, Tax2, Tax3
    ''' <summary>
    ''' 99 means "not set": SaveRecord and UpdateTimeEntry leave the column alone while it holds 99.
    ''' The Boolean property stores True as -1 and False as 0.
    ''' </summary>
    Private _ShowMemoOnInvoice As Integer = 99        'Check to display the Time Entry Note on invoices
    ''' <summary>
    ''' Same 99 sentinel as above. In addition any nonzero value, 99 included, makes a non-empty
    ''' memo get copied into ProjectJournal on save and update.
    ''' </summary>
    Private _ShowMemoOnJournal As Integer = 99        'Check to display the Time Entry Note on Journal
    Private _VendorBillID As String = String.Empty        ' Vendor Bill that this Timeentry is linked to
    ''' <summary>
    ''' Second hour figure saved next to TEHours. The comp/overtime calculation works on it, and the
    ''' router flag decides whether it is passed through RedoHours before saving.
    ''' </summary>
    Private _aHours As Double = 0.0                 'aHours
    ''' <summary>
    ''' Hours used for amounts: contract checks and project totals multiply it by the rates, and
    ''' UpdateProjectTable may cut it down to what fits the contract.
    ''' </summary>
    Private _TEHours As Double = 0.0                    'Time Entered
    ''' <summary>
    ''' Refreshed from the Employee table's IsSub column before every insert and update, so a value
    ''' set by the caller is replaced unless that lookup fails.
    ''' </summary>
    Private _isSub As Integer = 0
    ''' <summary>
    ''' Time slots as integers for the StartTime and StopTime columns; a null slot leaves the column
    ''' empty on insert.
    ''' </summary>
    Private _StartTime As Nullable(Of Integer)
    Private _StopTime As Nullable(Of Integer)
    Private _TECompTime As Integer = 0      'Comp Time?
    Private _LastUpdated As DateTime = Date.MinValue
    Private _ApprovedBy As String = String.Empty 'ApprovedBy for WebSuite
    Private _QBLinkID As String = String.Empty
    Private _ApprovalStatus As Integer = 0
    ''' <summary>
    ''' Written unchanged to the WUD column of every new row.
    ''' </summary>
    Private _WUD As Double = 1.0
    Private _SBALinkID As String = String.Empty
    Private _PTLinkID As String = String.Empty

    Private _MYOBLinkID As Integer

    ''' <summary>
    ''' Shared by every query and adapter in the class, and also the source of the connection string
    ''' for the separate OLE DB connection in ff_IsLinkedToPaidAP.
    ''' </summary>
    Private _Connection As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Chooses the TEID literal in UpdateTimeEntry: a {guid {...}} literal for MSAccess, a quoted
    ''' braced string for SQL.
    ''' </summary>
    Private _databaseType As DataBaseType = DataBaseType.MSAccess
    ''' <summary>
    ''' Holds the TimeEntryDetails table that GetTimeEntryDetails clears and refills on each call.
    ''' </summary>
    Private _ds_TE As DataSet = Nothing         'My DataSet
    ''' <summary>
    ''' Receives the TimeEntry schema, and in UpdateTimeEntry the one row being edited; rows added
    ''' or changed here are what _da_TE.Update writes.
    ''' </summary>
    Private _dt_TE As DataTable = Nothing       'Data Table
    ''' <summary>
    ''' Replaced by every GetTEDataTableSchema and GetTimeEntryDetails call, so its generated
    ''' commands always belong to the last SELECT it was built from.
    ''' </summary>
    Private _da_TE As SqlClient.SqlDataAdapter = Nothing 'DataAdapter
    Private _cb_TE As SqlClient.SqlCommandBuilder = Nothing 'Connection Between The DAta Adapter and the Data Table
    ''' <summary>
    ''' Callers give one-row tables; only Rows(0) is read, and insert and update read many of its
    ''' columns without null checks.
    ''' </summary>
    Private _ProjectTable As DataTable = Nothing
    Private _ActivityTable As DataTable = Nothing
    Private _EmployeeTable As DataTable = Nothing
    ''' <summary>
    ''' Set by caught exceptions in LockAtContractAmount and SaveRecord and never cleared, so it may
    ''' still hold an earlier call's error.
    ''' </summary>
    Private _ErrorMessage As String = String.Empty
    ''' <summary>
    ''' Holds the last rule message or success text; rule checks set it and return False, so callers
    ''' read it to learn why a call stopped.
    ''' </summary>
    Private _ReturnMessage As String = String.Empty
    Private _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL As Boolean = False
    Private _GeneralTEFunction As GeneralTimeEntry = Nothing
    ''' <summary>
    ''' Clock times for the entry; insert and update turn them into integer slots with
    ''' GetTimeSlotValue, using the minimum increment and _SSTimeIncr.
    ''' </summary>
    Private _sstartTime As DateTime = Now
    Private _sstopTime As DateTime = Now
    ''' <summary>
    ''' Minimum hour increment handed to GeneralTimeEntry.RedoHours and GetTimeSlotValue; 0.25
    ''' unless MinimumTimeIncrement is set.
    ''' </summary>
    Private _minTimeIncr As Double = 0.25
    Private _allowOTEntry As Boolean = True
    ''' <summary>
    ''' When False, fp_CheckTimeEntryPriorPastDateRule enforces the backward and forward day limits
    ''' read from settings.
    ''' </summary>
    Private _allowTimeEntryOverPriorPastDate As Boolean = True
    ''' <summary>
    ''' Helpers created by the constructor; insert and update recreate _calCompTimeOtime and
    ''' _objEmpProjData if a caller set them to Nothing, but _objCorrectrates is used as it stands.
    ''' </summary>
    Private _calCompTimeOtime As CalculateCompTimeOverTime = Nothing
    Private _objCorrectrates As RatesForTimeEntry = Nothing
    Private _objEmpProjData As EmployeeProjectData = Nothing
    Private _TEOther1 As String = String.Empty
    Private _SSTimeIncr As String = "15"
    ''' <summary>
    ''' Set by UpdateProjectTable when its over-budget stop fires; InsertTimeEntry reads it, clears
    ''' it and returns False.
    ''' </summary>
    Private _IsContractAmountExceeding As Boolean = False
    ''' <summary>
    ''' Comma-separated ids of the rows one InsertTimeEntry call saved, in save order; cleared at
    ''' the start of each insert.
    ''' </summary>
    Private _InsertedGUIDArray As String = String.Empty
    '<-- Added (2011.06.10) For WebSuite Bug Nos. 1980
    Private _Other1 As String = String.Empty
    Private _Other2 As String = String.Empty
    Private _Other3 As String = String.Empty
    Private _Other4 As String = String.Empty
    Private _Other5 As String = String.Empty
    Private _Other6 As String = String.Empty
    '-->
    Private _CreatedOn As Date = Date.MinValue
    ''' <summary>
    ''' When True, only billable (TEBill = -1) entries count toward the contract amount, both for
    ''' this entry and for stored ones.
    ''' </summary>
    Private _EvaluateTEBillableOnly As Boolean = False
    'For router code
    Private _ApplyTimeIncrToBHrsOnly As Boolean = False

    ''' <summary>
    ''' Schema level of the database: above 12 adds IncomeAccountID and ExpenseAccountID, above 14
    ''' adds Other4 to Other6, 16 and up adds ClassID and the vendor-bill and paid-bill checks,
    ''' above 16 adds the project start date rule.
    ''' </summary>
    Private _WebSuiteVersion As Integer = 14

    ''' <summary>
    ''' Public slot values that InsertTimeEntry copies into the saved StartTime and StopTime, taking
    ''' precedence over slots computed from the StartTime and StopTime properties.
    ''' </summary>
    Public TEStartTime As Nullable(Of Integer)
    Public TEStopTime As Nullable(Of Integer)

#End Region

#Region "Public Methods"

#Region "Constructors"

    ''' <summary>
    ''' Builds the helpers on the same connection and loads the TimeEntry schema at once, so the
    ''' connection must be usable when the object is created; the version stays 14.
    ''' </summary>
    Public Sub New(ByVal Connection As SqlClient.SqlConnection, ByVal DatabaseType As DataBaseType)
        _Connection = Connection
        _databaseType = DatabaseType
        _ds_TE = New DataSet
        _dt_TE = New DataTable
        _GeneralTEFunction = New GeneralTimeEntry(Connection)
        _calCompTimeOtime = New CalculateCompTimeOverTime(Connection, DatabaseType)
        _objCorrectrates = New RatesForTimeEntry(Connection)
        _objEmpProjData = New EmployeeProjectData(Connection, DatabaseType)
        ' WHERE 1=2 returns no rows, so only the column layout reaches _dt_TE.
        GetTEDataTableSchema("SELECT * FROM TimeEntry WHERE 1=2")
    End Sub

    Public Sub New(ByVal Connection As SqlClient.SqlConnection, ByVal DatabaseType As DataBaseType, ByVal WebSuiteVersion As Integer)
        ' Chains to the main constructor, then overrides the version that gates optional columns
        ' and rules.
        Me.New(Connection, DatabaseType)
        _WebSuiteVersion = WebSuiteVersion
    End Sub

#End Region

#Region "Properties"

    'For router code
    Public WriteOnly Property ApplyTimeIncrToBHrsOnly() As Boolean
        Set(ByVal pApplyTimeIncrToBHrsOnly As Boolean)
            ' When True, aHours is saved as given and only TEHours passes through RedoHours, on
            ' both insert and update.
            _ApplyTimeIncrToBHrsOnly = pApplyTimeIncrToBHrsOnly
        End Set
    End Property

    Public WriteOnly Property MinimumTimeIncrement() As Double
        Set(ByVal Value As Double)
            _minTimeIncr = Value
        End Set
    End Property
    Public Property AllowTimeEntryOverPriorPastDate() As Boolean
        Set(ByVal Value As Boolean)
            _allowTimeEntryOverPriorPastDate = Value
        End Set
        Get
            Return _allowTimeEntryOverPriorPastDate
        End Get
    End Property
    Public WriteOnly Property AllowOverTime() As Boolean
        Set(ByVal Value As Boolean)
            _allowOTEntry = Value
        End Set
    End Property
    Public Property SSTimeIncr() As String
        Set(ByVal Value As String)
            ' Passed as text to GetTimeSlotValue next to the minimum increment when start and stop
            ' times are turned into slots.
            _SSTimeIncr = Value
        End Set
        Get
            Return _SSTimeIncr
        End Get
    End Property
    Public Property StartTime() As DateTime
        Set(ByVal Value As DateTime)
            _sstartTime = Value
        End Set
        Get
            Return _sstartTime
        End Get
    End Property
    Public Property StopTime() As DateTime
        Set(ByVal Value As DateTime)
            _sstopTime = Value
        End Set
        Get
            Return _sstopTime
        End Get
    End Property
    Public Property ProjectTable() As DataTable
        Get
            Return _ProjectTable
        End Get
        Set(ByVal Value As DataTable)
            ' A null or empty table is ignored and the previous table, ProjectID and ProjectName
            ' stay; otherwise the first row supplies ProjectID and ProjectName, which are then
            ' saved with the entry.
            If Not (Value Is Nothing) Then
                If (Value.Rows.Count > 0) Then
                    _ProjectTable = Value
                    _ProjectID = _ProjectTable.Rows(0).Item("ProjectID")
                    _ProjectName = CType(_ProjectTable.Rows(0).Item("ProjectName"), String)
                End If
            End If
        End Set
    End Property
    Public Property ActivityTable() As DataTable
        Get
            Return _ActivityTable
        End Get
        Set(ByVal Value As DataTable)
            ' Same rule as ProjectTable: a null or empty table is ignored, otherwise the first row
            ' supplies ActivityID.
            If Not (Value Is Nothing) Then
                If (Value.Rows.Count > 0) Then
                    _ActivityTable = Value
                    _ActivityID = _ActivityTable.Rows(0).Item("ActivityID")
                End If
            End If
        End Set
    End Property
    Public Property EmployeeTable() As DataTable
        Get
            Return _EmployeeTable
        End Get
        Set(ByVal Value As DataTable)
            ' Same rule as ProjectTable: a null or empty table is ignored, otherwise the first row
            ' supplies EmployeeID.
            If Not (Value Is Nothing) Then
                If (Value.Rows.Count > 0) Then
                    _EmployeeTable = Value
                    _EmployeeID = _EmployeeTable.Rows(0).Item("EmployeeID")
                End If
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _TEDescription
        End Get
        Set(ByVal Value As String)
            _TEDescription = Value
        End Set
    End Property
    Public Property IncomeAccountID() As String
        Get
            Return _IncomeAccountID
        End Get
        Set(ByVal Value As String)
            _IncomeAccountID = Value
        End Set
    End Property
    Public Property ExpenseAccountID() As String
        Get
            Return _ExpenseAccountID
        End Get
        Set(ByVal Value As String)
            _ExpenseAccountID = Value
        End Set
    End Property
    Public Property TEOther1() As String
        Get
            Return _TEOther1
        End Get
        Set(ByVal pTEOther1 As String)
            _TEOther1 = pTEOther1
        End Set
    End Property
    Public Property TEID() As String
        Get
            Return _TEID
        End Get
        Set(ByVal Value As String)
            _TEID = Value
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return _EmployeeID
        End Get
        Set(ByVal Value As String)
            _EmployeeID = Value
        End Set
    End Property
    Public Property ProjectID() As String
        Get
            Return _ProjectID
        End Get
        Set(ByVal Value As String)
            _ProjectID = Value
        End Set
    End Property
    Public Property ActivityID() As String
        Get
            Return _ActivityID
        End Get
        Set(ByVal Value As String)
            _ActivityID = Value
        End Set
    End Property
    Public ReadOnly Property ProjectName() As String
        Get
            Return _ProjectName
        End Get
    End Property
    Public Property TEDate() As Date
        Get
            Return _TEDate
        End Get
        Set(ByVal Value As Date)
            _TEDate = Value
        End Set
    End Property
    Public Property Billable() As Integer
        Get
            Return _TEBill
        End Get
        Set(ByVal Value As Integer)
            _TEBill = Value
        End Set
    End Property
    Public Property BillRate() As Double
        Get
            Return _TEBillRate
        End Get
        Set(ByVal Value As Double)
            _TEBillRate = Value
        End Set
    End Property
    Public Property CostRate() As Double
        Get
            Return _TECostRate
        End Get
        Set(ByVal Value As Double)
            _TECostRate = Value
        End Set
    End Property
    Public Property BillStatus() As String
        Get
            Return _TEBillStatus
        End Get
        Set(ByVal Value As String)
            _TEBillStatus = Value
        End Set
    End Property
    Public Property Memo() As String
        Get
            Return _TEMemo
        End Get
        Set(ByVal Value As String)
            ' The value must not be Nothing, since its Length is read. "abc" sets the memo flag to
            ' -1, an empty string sets it to 0.
            _TEMemo = Value
            If (_TEMemo.Length > 0) Then
                _TEMemoExists = -1
            Else
                _TEMemoExists = 0
            End If
        End Set
    End Property
    Public Property ExtraWork() As Integer
        Get
            Return _TEXtraWork
        End Get
        Set(ByVal Value As Integer)
            _TEXtraWork = Value
        End Set
    End Property
    ''' <summary>
    ''' The Boolean is stored in an Integer field, so True becomes -1, and the getter turns any
    ''' nonzero value back into True.
    ''' </summary>
    Public Property IsOverTime() As Boolean
        Get
            Return _TEOT
        End Get
        Set(ByVal Value As Boolean)
            _TEOT = Value
        End Set
    End Property
    Public Property Flag1() As Integer
        Get
            Return _TEFlag1
        End Get
        Set(ByVal Value As Integer)
            _TEFlag1 = Value
        End Set
    End Property
    Public Property Flag2() As Integer
        Get
            Return _TEFlag2
        End Get
        Set(ByVal Value As Integer)
            _TEFlag2 = Value
        End Set
    End Property
    Public Property Flag3() As Integer
        Get
            Return _TEFlag3
        End Get
        Set(ByVal Value As Integer)
            _TEFlag3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the TEPosted flag, which SaveRecord and UpdateTimeEntry store as the posted
    ''' column.
    ''' </summary>
    Public Property IsApproved() As Integer
        Get
            Return _TEPosted
        End Get
        Set(ByVal Value As Integer)
            _TEPosted = Value
        End Set
    End Property
    Public Property ApprovedBy() As String
        Get
            Return _ApprovedBy
        End Get
        Set(ByVal Value As String)
            _ApprovedBy = Value
        End Set
    End Property
    Public Property ApprovalStatus() As Integer
        Get
            Return _ApprovalStatus
        End Get
        Set(ByVal Value As Integer)
            _ApprovalStatus = Value
        End Set
    End Property
    Public Property Tax1() As Double
        Get
            Return _TETax1
        End Get
        Set(ByVal Value As Double)
            _TETax1 = Value
        End Set
    End Property
    Public Property Tax2() As Double
        Get
            Return _TETax2
        End Get
        Set(ByVal Value As Double)
            _TETax2 = Value
        End Set
    End Property
    Public Property Tax3() As Double
        Get
            Return _TETax3
        End Get
        Set(ByVal Value As Double)
            _TETax3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Boolean over an Integer field: True stores -1, False 0, and reading the untouched 99 default
    ''' returns True.
    ''' </summary>
    Public Property ShowMemoOnInvoice() As Boolean
        Get
            Return _ShowMemoOnInvoice
        End Get
        Set(ByVal Value As Boolean)
            _ShowMemoOnInvoice = Value
        End Set
    End Property
    Public Property ShowMemoOnJournal() As Boolean
        Get
            Return _ShowMemoOnJournal
        End Get
        Set(ByVal Value As Boolean)
            _ShowMemoOnJournal = Value
        End Set
    End Property
    Public Property VendorBillID() As String
        Get
            Return _VendorBillID
        End Get
        Set(ByVal pVendorBillID As String)
            _VendorBillID = pVendorBillID
        End Set
    End Property

    '<-- Added (2011.06.10) For WebSuite Bug Nos. 1980
    Public Property Other1() As String
        Get
            Return _Other1
        End Get
        Set(ByVal Value As String)
            _Other1 = Value
        End Set
    End Property
    Public Property Other2() As String
        Get
            Return _Other2
        End Get
        Set(ByVal Value As String)
            _Other2 = Value
        End Set
    End Property
    Public Property Other3() As String
        Get
            Return _Other3
        End Get
        Set(ByVal Value As String)
            _Other3 = Value
        End Set
    End Property
    Public Property Other4() As String
        Get
            Return _Other4
        End Get
        Set(ByVal Value As String)
            _Other4 = Value
        End Set
    End Property
    Public Property Other5() As String
        Get
            Return _Other5
        End Get
        Set(ByVal Value As String)
            _Other5 = Value
        End Set
    End Property
    Public Property Other6() As String
        Get
            Return _Other6
        End Get
        Set(ByVal Value As String)
            _Other6 = Value
        End Set
    End Property
    '-->
    Public Property CreatedOn() As Date
        Get
            Return _CreatedOn
        End Get
        Set(ByVal pCreatedOn As Date)
            _CreatedOn = pCreatedOn
        End Set
    End Property
    ''' <summary>
    ''' Declared as String over a Boolean field, so the setter converts the text; "True" and "False"
    ''' work, and text that does not convert to Boolean raises an error.
    ''' </summary>
    Public Property EvaluateTEBillableOnly() As String
        Get
            Return _EvaluateTEBillableOnly
        End Get
        Set(ByVal Value As String)
            _EvaluateTEBillableOnly = Value
        End Set
    End Property
    Public Property aHours() As Double
        Get
            Return _aHours
        End Get
        Set(ByVal Value As Double)
            _aHours = Value
        End Set
    End Property
    Public Property TEHours() As Double
        Get
            Return _TEHours
        End Get
        Set(ByVal Value As Double)
            _TEHours = Value
        End Set
    End Property
    Public Property IsSub() As Integer
        Get
            Return _isSub
        End Get
        Set(ByVal pisSub As Integer)
            _isSub = pisSub
        End Set
    End Property
    Public Property IsCompTime() As Integer
        Get
            Return _TECompTime
        End Get
        Set(ByVal Value As Integer)
            _TECompTime = Value
        End Set
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property
    ''' <summary>The journal transaction a billed entry belongs to (empty while unbilled), as GetTimeEntryDetails loads it.</summary>
    Public ReadOnly Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
    End Property
    ''' <summary>
    ''' Not cleared between calls; a rule that returns True or False without setting it leaves the
    ''' previous text in place.
    ''' </summary>
    Public ReadOnly Property ReturnMessage() As String
        Get
            Return _ReturnMessage
        End Get
    End Property
    Public WriteOnly Property IGNORE_OTRatesFor_COMP_VAC_SICK_HOL() As Boolean
        Set(ByVal Value As Boolean)
            _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = Value
        End Set
    End Property
    ''' <summary>
    ''' Lets a caller swap in a prepared helper; GetTimeEntryDetails uses whatever object is set
    ''' here to turn stored slots back into clock times.
    ''' </summary>
    Public WriteOnly Property GeneralTimeEntry() As GeneralTimeEntry
        Set(ByVal Value As GeneralTimeEntry)
            _GeneralTEFunction = Value
        End Set
    End Property
    ''' <summary>
    ''' Lets a caller supply the comp/overtime calculator; InsertTimeEntry feeds it the activity,
    ''' employee table, hours and date before running it.
    ''' </summary>
    Public Property ComputeCompTime() As CalculateCompTimeOverTime
        Set(ByVal objSetCalcCompTimeOverTime As CalculateCompTimeOverTime)
            _calCompTimeOtime = objSetCalcCompTimeOverTime
        End Set
        Get
            Return _calCompTimeOtime
        End Get
    End Property
    ''' <summary>
    ''' Lets a caller supply the rates helper; insert and update set its tables and overtime flag
    ''' before each GetRates call.
    ''' </summary>
    Public Property GetCorrectRates() As RatesForTimeEntry
        Get
            Return _objCorrectrates
        End Get
        Set(ByVal objSetCorrectrates As RatesForTimeEntry)
            _objCorrectrates = objSetCorrectrates
        End Set
    End Property
    Public Property InsertedGUIDArray() As String
        Get
            Return _InsertedGUIDArray
        End Get
        Set(ByVal pInsertedGUIDArray As String)
            _InsertedGUIDArray = pInsertedGUIDArray
        End Set
    End Property

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Builds a new adapter for the given SELECT, fills _dt_TE through it and rebuilds the command
    ''' builder, so the INSERT and UPDATE commands match that query. Fill adds to whatever _dt_TE
    ''' already holds, so callers that need only the target row clear the table first.
    ''' </summary>
    Private Sub GetTEDataTableSchema(ByVal sql As String)
        'Get the strucure of the data table to add records.
        _da_TE = New SqlClient.SqlDataAdapter(sql, _Connection)
        _da_TE.Fill(_dt_TE)
        If Not _cb_TE Is Nothing Then
            _cb_TE = Nothing
        End If
        _cb_TE = New SqlClient.SqlCommandBuilder(_da_TE)
        ' With OverwriteChanges the generated UPDATE and DELETE match on the primary key only, so
        ' an update writes the row even if it changed in the database since it was read.
        _cb_TE.ConflictOption = ConflictOption.OverwriteChanges
    End Sub
    ''' <summary>
    ''' Whether the entry is linked to a paid vendor bill or was created from a check, read on a
    ''' connection of its own that is let go afterwards; the bill's provider type or the check's
    ''' payee comes back in the arguments.
    ''' </summary>
    Private Function ff_IsLinkedToPaidAP(ByRef pProviderType As String, ByRef pProviderName As String) As Boolean
        ' Prefixes the SQL Server connection string with the SQLOLEDB provider, giving the
        ' accounting component an OLE DB connection to the same database.
        Dim connBills As New OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)
        connBills.Open()
        Dim accTransaction As New BQAccounting.BQAccounting("SQL", connBills, "C:\VelroVioData\AppLog\" & connBills.Database)
        accTransaction.Connection = connBills
        accTransaction.DataProvider = "SQL"
        Try
            ' Uses the TEID property, so the entry id must be set or loaded first; Finally
            ' disposes the extra connection even when the check throws.
            Return accTransaction.IsLinkedToPaidAP(TEID, pProviderType, pProviderName)
        Finally
            connBills.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the entry must be blocked: the project forbids entries (PreventTEEL = -1),
    ''' or the contract amount is reached and StopatLimit is -1. When it is reached but entries are
    ''' allowed with SkipTEEVal 0, it returns False and, for types other than Hourly, Cost +
    ''' Percentage and Cost + Fixed Fee, turns a billable entry non-billable. Exceptions go to
    ''' ErrorMessage and give False.
    ''' </summary>
    Public Function LockAtContractAmount() As Boolean
        Dim ldbl_ProjCalcLaborBillAmt As Double
        Dim ldbl_ProjCalcNonReimbAmt As Double
        Dim ldbl_ProjContractAmt As Double
        Dim ldbl_ContractAmountSpentByOtherEntries As Double
        Dim ldbl_ContractAmountSpent As Double
        Dim ls_ProjConType As String
        ' Only a present table with a missing first row returns early; a null table reaches the
        ' Try, where the first lookup throws and the catch records the error.
        If Not (_ProjectTable Is Nothing) Then
            If _ProjectTable.Rows(0) Is Nothing Then
                Return False
            End If
        End If
        Try
            If Not (IsDBNull(_ProjectTable.Rows(0)("calc_TotalLaborBillAmtWOExtra"))) Then
                ldbl_ProjCalcLaborBillAmt = CDbl(_ProjectTable.Rows(0)("calc_TotalLaborBillAmtWOExtra"))
            End If
            If Not (IsDBNull(_ProjectTable.Rows(0)("calc_TotNonReimbExpCost"))) Then
                ldbl_ProjCalcNonReimbAmt = CDbl(_ProjectTable.Rows(0)("calc_TotNonReimbExpCost"))
            End If
            ' A null contract amount counts as 0, and 0 skips the budget check entirely.
            If Not (IsDBNull(_ProjectTable.Rows(0)("ProjectConAmt"))) Then
                ldbl_ProjContractAmt = CDbl(_ProjectTable.Rows(0)("ProjectConAmt"))
            Else
                ldbl_ProjContractAmt = 0
            End If
            If Not (IsDBNull(_ProjectTable.Rows(0)("ProjectConType"))) Then
                ls_ProjConType = CStr(_ProjectTable.Rows(0)("ProjectConType"))
            End If
            If _ProjectTable.Rows(0)("PreventTEEL") = -1 Then
                _ReturnMessage = "You cannot record entries, because Prevent TE/EL rule is set ON for the selected project."
                Return True
            Else
                'Consider when Contract Amount Exist only
                If (ldbl_ProjContractAmt <> 0) Then
                    ' The fourth argument is what the check below treats as the amount other
                    ' entries have already spent.
                    gp_ContractAmountSpent(_ProjectTable.Rows(0)("ProjectID"), _EvaluateTEBillableOnly, _
                                       _ProjectTable.Rows(0)("ExpPartofContract"), _
                                       ldbl_ContractAmountSpentByOtherEntries, ldbl_ContractAmountSpent, _Connection)

                    ' Adds this entry's amount and takes off what the stored copy of this entry
                    ' already contributes, so an edit is not counted twice. Example: others 900,
                    ' current 10 h at 12 with no tax = 120, stored copy 0 for a new entry: 900 +
                    ' 120 - 0 = 1020, which reaches a 1000 contract.
                    ldbl_ContractAmountSpentByOtherEntries = ldbl_ContractAmountSpentByOtherEntries + ff_ContractAmountSpentByCurrentEntry(_ProjectTable.Rows(0)("ExpPartofContract")) _
                    - fp_OriginalAmount(_ProjectTable.Rows(0)("ProjectID"), _EvaluateTEBillableOnly, _TEID)
                    If (ldbl_ProjContractAmt <= ldbl_ContractAmountSpentByOtherEntries) Then
                        ' StopatLimit -1 blocks outright; with 0 the entry goes through, and
                        ' SkipTEEVal then decides whether the type-based switch to non-billable
                        ' runs.
                        If _ProjectTable.Rows(0)("StopatLimit") = -1 Then
                            _ReturnMessage = "Settings for this project prevent entries when over-budget."
                            Return True
                        ElseIf (_ProjectTable.Rows(0)("StopatLimit") = 0 And _ProjectTable.Rows(0)("SkipTEEVal") = 0) Then
                            If (_ProjectTable.Rows(0)("ProjectConType") <> "Hourly" And _ProjectTable.Rows(0)("ProjectConType") <> "Cost + Percentage" And _
                              _ProjectTable.Rows(0)("ProjectConType") <> "Cost + Fixed Fee") Then
                                ' Only the bill flag changes here; UpdateProjectTable does the
                                ' actual hour split for these project types.
                                If (_TEBill = -1) Then
                                    _TEBill = 0
                                End If
                                _ReturnMessage = "You have exceeded the contract amount. Hours will be adjusted to fit within the contract amount. If applicable a Non-Billable time entry will be added for the remaining time."
                            End If

                            Return False
                        ElseIf (_ProjectTable.Rows(0)("StopatLimit") = 0 And _ProjectTable.Rows(0)("SkipTEEVal") = -1) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The function then ends without a Return, which gives False, so an error here does
            ' not block the entry.
            _ErrorMessage = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the contract amount the stored row with ls_CurTEID already counts for: hours × bill
    ''' rate plus the three tax percentages, for non-extra rows of the project, and only billable
    ''' rows when lb_EvaluateTEBillableOnly is True. An empty id or no matching row gives 0.
    ''' Example: 4 h at 50 with taxes 5, 0, 0 gives 200 + 10 = 210.
    ''' </summary>
    Public Function fp_OriginalAmount(ByVal ls_ProjectID As String, ByVal lb_EvaluateTEBillableOnly As Boolean, ByVal ls_CurTEID As String) As Double
        Dim ls_SQL As String
        Dim ls_Result As String
        Dim ldbl_Amount As Double = 0
        If (ls_CurTEID = "") Then
            Return ldbl_Amount
        End If
        If Not (lb_EvaluateTEBillableOnly) Then
            ls_SQL = " SELECT SUM((TEHours*TEBillRate) +  (TEHours*TEBillRate*((TETax1+TETax2+TETax3)/100))) as Amount"
            ls_SQL = ls_SQL & " From TimeEntry Where TEXtraWork=0 AND ProjectID='" & Replace(ls_ProjectID, "'", "''") & "'"
            ' gs_DataProvider, not the constructor's database type, chooses the literal: JET takes
            ' a {guid {...}} literal, other providers a quoted braced string. New Guid throws on
            ' text that is not a Guid.
            If gs_DataProvider = "JET" Then
                ls_SQL = ls_SQL & " AND TEID={guid {" & (New Guid(ls_CurTEID)).ToString & "}};"
            Else
                ls_SQL = ls_SQL & " AND TEID='{" & Replace(ls_CurTEID, "'", "''") & "}';"
            End If
            ' An empty result, from no row or a null sum, leaves the amount at 0.
            ls_Result = gf_ExecuteQueryScalar(ls_SQL, _Connection, True)
            If Not ls_Result = "" Then
                ldbl_Amount = CDbl(ls_Result)
            End If
        Else
            ls_SQL = " SELECT SUM((TEHours*TEBillRate) +  (TEHours*TEBillRate*((TETax1+TETax2+TETax3)/100))) as Amount"
            ls_SQL = ls_SQL & " From TimeEntry Where TEXtraWork=0 AND TEBill=-1 AND ProjectID='" & Replace(ls_ProjectID, "'", "''") & "'"
            If gs_DataProvider = "JET" Then
                ls_SQL = ls_SQL & " AND TEID={guid {" & (New Guid(ls_CurTEID)).ToString & "}};"
            Else
                ls_SQL = ls_SQL & " AND TEID='{" & Replace(ls_CurTEID, "'", "''") & "}';"
            End If
            ls_Result = gf_ExecuteQueryScalar(ls_SQL, _Connection, True)
            If Not ls_Result = "" Then
                ldbl_Amount = CDbl(ls_Result)
            End If
        End If
        Return ldbl_Amount

    End Function
    ''' <summary>
    ''' Amount this entry adds to the contract, from the in-memory fields: hours × bill rate plus
    ''' the three tax percentages, counted only for non-extra work and, with
    ''' _EvaluateTEBillableOnly, only when billable. Both values of lb_ExpPartOfContractAmt lead to
    ''' the same formula. Example: 8 h at 100 with taxes 5, 2, 0 gives 800 + 56 = 856.
    ''' </summary>
    Private Function ff_ContractAmountSpentByCurrentEntry(ByVal lb_ExpPartOfContractAmt As Boolean) As Double
        Dim ldbl_ContractAmountSpentByCurTE As Double = 0
        Dim ls_StopatLimit As String = ""
        ' A missing project table or a null StopatLimit counts as "0".
        If (_ProjectTable Is Nothing) Then
            ls_StopatLimit = "0"
        Else
            ls_StopatLimit = _ProjectTable.Rows(0)("StopatLimit") & ""
        End If
        If ls_StopatLimit = "" Then
            ls_StopatLimit = "0"
        End If
        ' An entry with no TEID yet counts as 0 unless StopatLimit is set, so unsaved entries
        ' weigh in only on projects that stop at the limit.
        If (_TEID = "" And ls_StopatLimit = "0") Then
            Return ldbl_ContractAmountSpentByCurTE
        End If
        If Not (lb_ExpPartOfContractAmt) Then
            If Not (_EvaluateTEBillableOnly) Then
                If (_TEXtraWork = 0) Then
                    Try
                        ldbl_ContractAmountSpentByCurTE = ((_TEHours * _TEBillRate) + (_TEHours * _TEBillRate * ((_TETax1 + _TETax2 + _TETax3) / 100)))
                    Catch ex As Exception
                    End Try
                End If
            Else
                If (_TEXtraWork = 0 And _TEBill = -1) Then
                    Try
                        ldbl_ContractAmountSpentByCurTE = ((_TEHours * _TEBillRate) + (_TEHours * _TEBillRate * ((_TETax1 + _TETax2 + _TETax3) / 100)))
                    Catch ex As Exception
                    End Try
                End If

            End If
        Else
            If Not (_EvaluateTEBillableOnly) Then
                If (_TEXtraWork = 0) Then
                    Try
                        ldbl_ContractAmountSpentByCurTE = ((_TEHours * _TEBillRate) + (_TEHours * _TEBillRate * ((_TETax1 + _TETax2 + _TETax3) / 100)))
                    Catch ex As Exception
                    End Try
                End If
            Else
                If (_TEXtraWork = 0 And _TEBill = -1) Then
                    Try
                        ldbl_ContractAmountSpentByCurTE = ((_TEHours * _TEBillRate) + (_TEHours * _TEBillRate * ((_TETax1 + _TETax2 + _TETax3) / 100)))
                    Catch ex As Exception
                    End Try
                End If
            End If

        End If
        Return ldbl_ContractAmountSpentByCurTE
    End Function
    ''' <summary>
    ''' Inserts one new TimeEntry row from the current fields through the generated INSERT, writing
    ''' a ProjectJournal note first when the memo goes to the journal and a workflow record
    ''' afterwards for approved rows. It sets _TEID to the saved id; any exception gives False with
    ''' ErrorMessage, and an overtime entry while overtime is off gives False with no message.
    ''' </summary>
    Private Function SaveRecord(ByVal Optional pGUID As String = "") As Boolean
        'Save the record to the database

        If Not (_allowOTEntry) And _TEOT Then
            Return False
        End If

        Try
            ' Reloads the empty schema so a fresh adapter and command builder back this insert.
            GetTEDataTableSchema("SELECT * FROM TimeEntry WHERE 1=2;")
            'look for the schema
            Dim dr_TE As DataRow = _dt_TE.NewRow()
            ' A given id is parsed and reformatted, so a malformed one throws and the save fails;
            ' without one a new Guid is made.
            If (pGUID <> "") Then
                _TEID = (New Guid(pGUID)).ToString
            Else
                _TEID = System.Guid.NewGuid.ToString
            End If
            dr_TE("TEID") = _TEID
            dr_TE("EmployeeID") = _EmployeeID
            dr_TE("ProjectID") = _ProjectID
            dr_TE("ActivityID") = _ActivityID
            ' TEHours always passes through RedoHours with the minimum increment; aHours does too
            ' unless the router flag is set.
            dr_TE("TEHours") = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.RedoHours(_TEHours, _minTimeIncr)
            'For router code
            If Not _ApplyTimeIncrToBHrsOnly Then
                dr_TE("aHours") = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.RedoHours(_aHours, _minTimeIncr)
            Else
                dr_TE("aHours") = _aHours
            End If

            If (_TEDescription <> "") Then
                dr_TE("TEDescription") = _TEDescription
            End If
            dr_TE("TEDate") = _TEDate
            dr_TE("TEBill") = _TEBill
            dr_TE("TEBillRate") = _TEBillRate
            ' An empty status is stored as "N", and the field keeps that value afterwards.
            If (_TEBillStatus = "") Then
                _TEBillStatus = "N"
            End If
            dr_TE("TEBillStatus") = _TEBillStatus
            If (_TEMemo <> "") Then
                dr_TE("TEMemo") = _TEMemo
                ' Any nonzero ShowMemoOnJournal, the 99 default included, adds a journal row with
                ' status -1 and type 7 linked to this entry's TEID. It runs as its own statement
                ' before the TimeEntry row is added, so it remains even if that insert fails.
                If Not (_ShowMemoOnJournal = 0) Then

                    Dim ls_SQL As String
                    Dim ls_JournalID As String
                    Dim ls_UCaseDataProvider As String
                    ls_JournalID = System.Guid.NewGuid.ToString
                    ls_SQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
                    ls_SQL = ls_SQL & "LinkID,LastUpdated) VALUES("
                    ls_UCaseDataProvider = UCase(gs_DataProvider)
                    ' Providers other than JET get a quoted braced GUID; only SQL gets quoted
                    ' dates and an ISO LastUpdated, every other provider #date# delimiters and a
                    ' decimal date.
                    If ls_UCaseDataProvider = "JET" Then
                        ls_SQL = ls_SQL & " {guid {" & ls_JournalID & "}},'"
                    Else
                        ls_SQL = ls_SQL & " '{" & ls_JournalID & "}','"
                    End If
                    ls_SQL = ls_SQL & Replace(_ProjectID, "'", "''") & "',"
                    If ls_UCaseDataProvider = "SQL" Then
                        ls_SQL = ls_SQL & "'" & MakeUSDATE(_TEDate) & "','"
                    Else
                        ls_SQL = ls_SQL & "#" & MakeUSDATE(_TEDate) & "#,'"
                    End If
                    ls_SQL = ls_SQL & Replace(_EmployeeID, "'", "''") & "','"
                    ls_SQL = ls_SQL & Replace(_TEMemo, "'", "''") & "',-1,7,'"
                    ls_SQL = ls_SQL & dr_TE("TEID").ToString & "',"
                    If ls_UCaseDataProvider = "SQL" Then
                        ls_SQL = ls_SQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "')"
                    Else
                        ls_SQL = ls_SQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ")"
                    End If
                    gf_ExecuteQuery(ls_SQL, _Connection, True, False)
                End If
            End If
            dr_TE("TECostRate") = _TECostRate
            dr_TE("TEXtraWork") = _TEXtraWork
            If (_ProjectName <> "") Then
                dr_TE("ProjectName") = _ProjectName
            End If
            dr_TE("TEOT") = _TEOT
            dr_TE("TECompTime") = _TECompTime
            dr_TE("TEMemoExists") = _TEMemoExists
            dr_TE("TEFlag1") = _TEFlag1
            dr_TE("TEFlag2") = _TEFlag2
            dr_TE("TEFlag3") = _TEFlag3
            dr_TE("TEPosted") = _TEPosted
            dr_TE("TETax1") = _TETax1
            dr_TE("TETax2") = _TETax2
            dr_TE("TETax3") = _TETax3
            dr_TE("TETaxFlag") = _TETaxFlag
            dr_TE("IsSub") = _isSub

            If (_StartTime.HasValue) Then
                dr_TE("StartTime") = _StartTime
            End If
            If (_StopTime.HasValue) Then
                dr_TE("StopTime") = _StopTime
            End If

            If Not (_ShowMemoOnInvoice = 99) Then
                dr_TE("ShowMemoOnInvoice") = _ShowMemoOnInvoice
            End If

            If Not (_ShowMemoOnJournal = 99) Then
                dr_TE("ShowMemoOnJournal") = _ShowMemoOnJournal
            End If
            If (_VendorBillID <> "") Then
                ' Stored as a Guid, so the text must parse as one or the save fails.
                dr_TE("VendorBillID") = New GUID(_VendorBillID)
            End If
            '<-- Added (2011.06.10) For WebSuite Bug Nos. 1980
            dr_TE("Other1") = _Other1
            dr_TE("Other2") = _Other2
            dr_TE("Other3") = _Other3
            ' Other4 to Other6 columns are written only above version 14.
            If _WebSuiteVersion > 14 Then
                dr_TE("Other4") = _Other4
                dr_TE("Other5") = _Other5
                dr_TE("Other6") = _Other6
            End If
            '-->
            dr_TE("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            If _WebSuiteVersion > 12 Then
                If (_IncomeAccountID <> "") Then
                    dr_TE("IncomeAccountID") = _IncomeAccountID
                End If

                If (_ExpenseAccountID <> "") Then
                    dr_TE("ExpenseAccountID") = _ExpenseAccountID
                End If
            End If
            dr_TE("WUD") = _WUD
            dr_TE("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            If (_ApprovedBy <> "") Then
                dr_TE("ApprovedBy") = _ApprovedBy
            End If
            dr_TE("ApprovalStatus") = _ApprovalStatus
            ' Empty Other values are stored as null rather than empty text.
            If (dr_TE("Other1") = "") Then
                dr_TE("Other1") = System.DBNull.Value
            End If
            If (dr_TE("Other2") = "") Then
                dr_TE("Other2") = System.DBNull.Value
            End If
            If (dr_TE("Other3") = "") Then
                dr_TE("Other3") = System.DBNull.Value
            End If
            If _WebSuiteVersion > 14 Then
                If (dr_TE("Other4") = "") Then
                    dr_TE("Other4") = System.DBNull.Value
                End If
                If (dr_TE("Other5") = "") Then
                    dr_TE("Other5") = System.DBNull.Value
                End If
                If (dr_TE("Other6") = "") Then
                    dr_TE("Other6") = System.DBNull.Value
                End If
            End If
            '<-- Added (2011.12.26)
            If (_Classification <> "") Then
                dr_TE("Classification") = _Classification
            Else
                dr_TE("Classification") = ""
            End If
            '-->
            'Added 2016/11/17
            If _WebSuiteVersion >= 16 Then
                ' From version 16 the class comes from the project first and falls back to the
                ' activity; with neither, ClassID stays null.
                If (Not _ProjectTable Is Nothing) AndAlso (_ProjectTable.Rows.Count > 0) AndAlso (Not IsDBNull(_ProjectTable.Rows(0).Item("ClassID"))) Then
                    dr_TE("ClassID") = _ProjectTable.Rows(0).Item("ClassID")
                ElseIf (Not ActivityTable Is Nothing) AndAlso (ActivityTable.Rows.Count > 0) AndAlso (Not IsDBNull(ActivityTable.Rows(0).Item("ClassID"))) Then
                    dr_TE("ClassID") = ActivityTable.Rows(0).Item("ClassID")
                End If
            End If
            'Added 2016/11/17 end
            _dt_TE.Rows.Add(dr_TE)
            'Add row to TE Data Table
            _da_TE.Update(_dt_TE)
            'Update the TimeEntry Table
            'Start 20130131 for workflow
            Try
                ' Rows saved with ApprovalStatus 2, as InsertTimeEntry sets for auto-approved
                ' entries, are written to the workflow with date, employee, project, activity and
                ' aHours; a failure there is ignored and the save still counts as successful.
                If (CType(dr_TE("ApprovalStatus").ToString(), String) = "2") Then
                    Dim strArr(4) As String
                    strArr(0) = dr_TE("TEDate")
                    strArr(1) = dr_TE("EmployeeID")
                    strArr(2) = dr_TE("ProjectID")
                    strArr(3) = dr_TE("ActivityID")
                    strArr(4) = dr_TE("aHours")

                    gf_WriteToWorkFlow(dr_TE("TEID").ToString(), enTables.TimeEntries, 2, _EmployeeID, dr_TE("EmployeeID") & "",
                                            "", "Billing and Payroll", Nothing, Nothing,
                                            "", -1, strArr, _Connection)
                End If
            Catch ex As Exception
            End Try
            'End 20130131 for workflow
            _ReturnMessage = "Data saved successfully."
            Return True
        Catch ex As Exception
            _ErrorMessage = "Error:--- " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies lv_Time hours of this entry to the Project row's stored labor totals and, for
    ''' project types outside the exempt list, enforces the contract amount by splitting hours.
    ''' Returns True only when a split left extra hours, after setting _TEHours to the part that
    ''' fits and _ExtraHours to the rest. Deletes pass negative hours with the deleted row's rates.
    ''' The over-budget stop jumps to the end, returning False without touching _TEHours.
    ''' </summary>
    Private Function UpdateProjectTable(ByVal lv_Time As Double, ByVal Optional isDelete As Boolean = False, ByVal Optional pBillRate As Double = 0.0, ByVal Optional pCostRate As Double = 0.0) As Boolean
        Dim ls_SQL As String = String.Empty
        Dim ls_NewCostExpAmount As String = String.Empty
        Dim ls_ContractAmount As String = "0.0"
        Dim ls_CalcTotNonReimbExpCost As String = "0.0"
        Dim ldbl_ProjNewLaborBillAmt As Double = 0
        Dim ldbl_NewCostExpProject As Double = 0
        Dim ls_CalcTotLaborCostWOExtraEx As String = "0.0"
        Dim ls_CalcTotLaborCostExtra As String = "0.0"
        Dim ls_CalcTotCostAmt As String = "0.0"
        Dim ls_TotNonRmbExpCost As String = "0.0"
        Dim ls_CalcTotLBillAmtWOExtra As String = "0.0"
        Dim ls_CalcTotLBillAmtWExtra As String = "0.0"
        Dim ls_CalcTotLBillAmt As String = "0.0"
        Dim ls_CalcTotAmtBillable As String = "0.0"
        Dim li_Count As Short
        Dim ld_ExtraHours As Double = 0
        Dim ldbl_UpdatedProjCalcLaborBillAmt As Double = 0
        Dim lr_RowProject() As DataRow
        Dim lc_DSProject As New DataSet
        Dim ls_ProjectConType As String = "0.0"
        Dim ldbl_ExpenseCostAmt As Double
        Dim ldbl_ContractAmountSpentByOtherEntries As Double
        Dim ldbl_ContractAmount As Double
        Dim ldbl_ProjCalcLaborBillAmt As Double
        Dim ldbl_ProjCalcNonReimbLaborAmt As Double

        ' Reads the project row through an adapter with a command builder so the recalculated
        ' totals can be written back with da.Update.
        ls_SQL = "SELECT ProjectID,SkipTEEVal,ProjectConAmt,ProjectConType,"
        ls_SQL = ls_SQL & "calc_TotLaborCostWOExtra,"
        ls_SQL = ls_SQL & "calc_TotLaborCostExtra,"
        ls_SQL = ls_SQL & "calc_TotalLaborCostAmt,ProjectCost,"
        ls_SQL = ls_SQL & "calc_TotalLaborBillAmtWOExtra,"
        ls_SQL = ls_SQL & "calc_TotalExtraLaborBillAmt,calc_TotalAmtBillable,calc_TotNonReimbExpCost,"
        ls_SQL = ls_SQL & "calc_TotalExpCostAmt,calc_TotalExpBillAmt,calc_TotalLaborBillAmt, StopatLimit, ExpPartofContract" & _
       " FROM PROJECT WHERE ProjectID = '" & Replace(_ProjectID, "'", "''") & "';"
        Dim da As New SqlClient.SqlDataAdapter(ls_SQL, _Connection)
        Dim cb As New SqlClient.SqlCommandBuilder(da)

        da.Fill(lc_DSProject, "Proj")

        ' Assumes the project exists; with no row, Rows(0) throws and the exception reaches the
        ' caller.
        ls_ProjectConType = CType(lc_DSProject.Tables.Item("Proj").Rows(0).Item("ProjectConType"), String)

        ' Compared case-insensitively. Hourly, marketing, overhead, recurring and cost-plus types
        ' skip everything below, so their totals are not changed here and _ExtraHours ends at 0.
        If (UCase(ls_ProjectConType) <> "HOURLY") And (UCase(ls_ProjectConType) <> "MARKETING") And _
           (UCase(ls_ProjectConType) <> "OVERHEAD") And (UCase(ls_ProjectConType) <> "RECURRING") And _
           (UCase(ls_ProjectConType) <> "RECURRING + EXPENSE") And (UCase(ls_ProjectConType) <> "COST + PERCENTAGE") And (UCase(ls_ProjectConType) <> "COST + FIXED FEE") Then
            'Locked at contract amount Rule
            lr_RowProject = lc_DSProject.Tables.Item("Proj").Select("ProjectID = '" + Replace(_ProjectID, "'", "''") + "'")

            If lr_RowProject.Length > 0 Then
                ld_ExtraHours = 0
                ' Each null total is read as "0" so the CDbl conversions below do not fail on
                ' empty text.
                ls_ContractAmount = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("ProjectConAmt") & "")

                If (ls_ContractAmount = "") Then
                    ls_ContractAmount = "0"
                End If

                ls_CalcTotLaborCostWOExtraEx = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotLaborCostWOExtra") & "")
                If (ls_CalcTotLaborCostWOExtraEx = "") Then
                    ls_CalcTotLaborCostWOExtraEx = "0"
                End If
                ls_CalcTotLaborCostExtra = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotLaborCostExtra") & "")
                If (ls_CalcTotLaborCostExtra = "") Then
                    ls_CalcTotLaborCostExtra = "0"
                End If
                ls_CalcTotCostAmt = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotalLaborCostAmt") & "")
                If (ls_CalcTotCostAmt = "") Then
                    ls_CalcTotCostAmt = "0"
                End If
                'Start SR.net 978
                ls_TotNonRmbExpCost = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("ProjectCost") & "")
                'End SR.net 978
                If (ls_TotNonRmbExpCost = "") Then
                    ls_TotNonRmbExpCost = "0"
                End If
                'SR.net 978 to get the labor bill without extra
                ls_CalcTotLBillAmtWOExtra = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotalLaborBillAmtWOExtra") & "")
                If (ls_CalcTotLBillAmtWOExtra = "") Then
                    ls_CalcTotLBillAmtWOExtra = "0"
                End If

                ls_CalcTotLBillAmtWExtra = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotalExtraLaborBillAmt") & "")
                If (ls_CalcTotLBillAmtWExtra = "") Then
                    ls_CalcTotLBillAmtWExtra = "0"
                End If

                ls_CalcTotLBillAmt = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotalLaborBillAmt") & "")
                If (ls_CalcTotLBillAmt = "") Then
                    ls_CalcTotLBillAmt = "0"
                End If
                ls_CalcTotAmtBillable = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotalAmtBillable") & "")
                If (ls_CalcTotAmtBillable = "") Then
                    ls_CalcTotAmtBillable = "0"
                End If
                ls_CalcTotNonReimbExpCost = CStr(lc_DSProject.Tables.Item("Proj").Rows(0).Item("calc_TotNonReimbExpCost") & "")
                If (ls_CalcTotNonReimbExpCost = "") Then
                    ls_CalcTotNonReimbExpCost = "0"
                End If
                ldbl_ContractAmount = CDbl(ls_ContractAmount)
                ldbl_ProjCalcLaborBillAmt = CDbl(ls_CalcTotLBillAmtWOExtra)
                ldbl_ProjCalcNonReimbLaborAmt = CDbl(ls_CalcTotNonReimbExpCost)


                Dim ls_ExpenseCostAmt As String
                If (isDelete = False) Then
                    ' Seed for the spent amount: aHours × bill rate over every stored entry of the
                    ' project; deletes start from 0.
                    ls_ExpenseCostAmt = gf_ExecuteQueryScalar("SELECT Sum(Ahours*TEBillRate)FROM Timeentry WHERE  ProjectID ='" & Replace(_ProjectID, "'", "''") & "'", _Connection, True)
                    If String.IsNullOrEmpty(ls_ExpenseCostAmt) Then
                        ldbl_ExpenseCostAmt = 0
                    Else
                        ldbl_ExpenseCostAmt = CDbl(ls_ExpenseCostAmt)
                    End If
                Else
                    ldbl_ExpenseCostAmt = 0
                End If


                ' Whatever this call leaves in ldbl_ExpenseCostAmt is used as the amount already
                ' spent in both checks below.
                gp_ContractAmountSpent(lc_DSProject.Tables("Proj").Rows(0)("ProjectID"), _EvaluateTEBillableOnly,
                                       lc_DSProject.Tables("Proj").Rows(0)("ExpPartofContract"), ldbl_ExpenseCostAmt, ldbl_ContractAmountSpentByOtherEntries, _Connection)


                ' Same test as LockAtContractAmount: spent plus this entry minus its stored copy
                ' must not pass the contract when StopatLimit is set; otherwise the flag and
                ' message are set and the method leaves.
                If (Not isDelete) And (CDbl(ls_ContractAmount) < ldbl_ExpenseCostAmt + ff_ContractAmountSpentByCurrentEntry _
                (lc_DSProject.Tables("Proj").Rows(0)("ExpPartofContract")) - fp_OriginalAmount(lc_DSProject.Tables("Proj").Rows(0)("ProjectID"), _EvaluateTEBillableOnly, _TEID)) And (lc_DSProject.Tables("Proj").Rows(0)("StopatLimit") = True) Then
                    _ReturnMessage = " Settings for this Project  prevent time entries when over-budget"
                    _IsContractAmountExceeding = True

                    GoTo exitline
                End If

                ' Only billable, non-extra entries on projects that do not skip the validation can
                ' be split.
                If (Not isDelete) And (_TEXtraWork = 0 And _TEBill = -1) And (lc_DSProject.Tables("Proj").Rows(0)("SkipTEEVal") = False) Then

                    ' Remaining budget before this entry; everything below measures the new hours
                    ' against it.
                    Dim ldbl_RemainingContractAmt As Double = CDbl(ls_ContractAmount) - ldbl_ExpenseCostAmt

                    ldbl_ProjNewLaborBillAmt = lv_Time * _TEBillRate ''Amount

                    ' Example: contract 1000, spent 890, remaining 110; 10 h at 20 is 200, over
                    ' 110. Hours that fit with 10% tax are 110 / (20 × 1.1) = 5, extra hours 10 -
                    ' 5 = 5 after RedoHours, and lv_Time becomes 5. The comparison uses the
                    ' untaxed amount, the division the taxed one.
                    If (ldbl_ProjNewLaborBillAmt > ldbl_RemainingContractAmt And ldbl_RemainingContractAmt > 0) Then
                        ldbl_UpdatedProjCalcLaborBillAmt = ldbl_RemainingContractAmt / (_TEBillRate * (1 + (_TETax1 + _TETax2 + _TETax3) / 100))
                        ldbl_UpdatedProjCalcLaborBillAmt = Math.Round(ldbl_UpdatedProjCalcLaborBillAmt, 2)

                        ld_ExtraHours = lv_Time - ldbl_UpdatedProjCalcLaborBillAmt
                        ld_ExtraHours = Convert.ToDouble(Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.RedoHours(ld_ExtraHours, _minTimeIncr))
                        ldbl_UpdatedProjCalcLaborBillAmt = lv_Time - ld_ExtraHours
                        lv_Time = ldbl_UpdatedProjCalcLaborBillAmt

                    ElseIf (ldbl_RemainingContractAmt < 0) Then
                        ' Already over budget: the entry turns non-billable and is posted in full
                        ' below. A remaining amount of exactly 0 changes nothing.
                        _TEBill = 0
                    End If
                Else
                    ldbl_ProjNewLaborBillAmt = 0
                End If

                ' Two passes, each saving the project row: the first adds the billable hours' cost
                ' and taxed bill to the non-extra totals, the second adds the cost of the extra
                ' hours, which become a non-billable entry.
                If ((ld_ExtraHours > 0) And (_TEBill = -1)) Then
                    For li_Count = 0 To 1
                        If (li_Count = 0) Then
                            ldbl_ProjNewLaborBillAmt = (lv_Time * _TEBillRate) * (1 + (_TETax1 + _TETax2 + _TETax3) / 100)
                            ldbl_NewCostExpProject = lv_Time * _TECostRate
                            ls_CalcTotLaborCostWOExtraEx = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + ldbl_NewCostExpProject)
                            ls_CalcTotLBillAmtWOExtra = CStr(CDbl(ls_CalcTotLBillAmtWOExtra) + ldbl_ProjNewLaborBillAmt)
                        Else
                            ldbl_ProjNewLaborBillAmt = (ld_ExtraHours * _TEBillRate) * (1 + (_TETax1 + _TETax2 + _TETax3) / 100)
                            ldbl_NewCostExpProject = ld_ExtraHours * _TECostRate
                            ls_CalcTotLaborCostWOExtraEx = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + ldbl_NewCostExpProject)
                        End If

                        ls_CalcTotLaborCostWOExtraEx = ls_CalcTotLaborCostWOExtraEx
                        ls_CalcTotLaborCostExtra = ls_CalcTotLaborCostExtra

                        ' Derived totals are rebuilt from their parts each time: labor cost =
                        ' non-extra + extra cost, ProjectCost = that + calc_TotalExpCostAmt, labor
                        ' bill = non-extra + extra bill, total billable = that +
                        ' calc_TotalExpBillAmt.
                        ls_CalcTotCostAmt = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + CDbl(ls_CalcTotLaborCostExtra))


                        ls_NewCostExpAmount = CStr(lr_RowProject(0).Item("calc_TotalExpCostAmt") & "")

                        If (ls_NewCostExpAmount = "") Then
                            ls_NewCostExpAmount = "0"
                        End If

                        ls_TotNonRmbExpCost = CStr(CDbl(ls_CalcTotCostAmt) + CDbl(ls_NewCostExpAmount))

                        ls_CalcTotLBillAmtWOExtra = ls_CalcTotLBillAmtWOExtra
                        ls_CalcTotLBillAmtWExtra = ls_CalcTotLBillAmtWExtra

                        ls_CalcTotLBillAmt = CStr(CDbl(ls_CalcTotLBillAmtWOExtra) + CDbl(ls_CalcTotLBillAmtWExtra))


                        ls_NewCostExpAmount = CStr(lr_RowProject(0).Item("calc_TotalExpBillAmt") & "")

                        If (ls_NewCostExpAmount = "") Then
                            ls_NewCostExpAmount = "0"
                        End If

                        ls_CalcTotAmtBillable = CStr(CDbl(ls_CalcTotLBillAmt) + CDbl(ls_NewCostExpAmount))

                        'Update the Datatable
                        lr_RowProject(0).BeginEdit()
                        lr_RowProject(0).Item("calc_TotLaborCostWOExtra") = CDec(ls_CalcTotLaborCostWOExtraEx)
                        'Added by SR.NET 978
                        lr_RowProject(0).Item("ProjectCost") = CDec(ls_TotNonRmbExpCost)
                        'End Added by SR.Net 978

                        lr_RowProject(0).Item("calc_TotLaborCostExtra") = CDec(ls_CalcTotLaborCostExtra)
                        lr_RowProject(0).Item("calc_TotalLaborCostAmt") = CDec(ls_CalcTotCostAmt)
                        lr_RowProject(0).Item("calc_TotalLaborBillAmtWOExtra") = CDec(ls_CalcTotLBillAmtWOExtra)
                        lr_RowProject(0).Item("calc_TotalExtraLaborBillAmt") = CDec(ls_CalcTotLBillAmtWExtra)
                        lr_RowProject(0).Item("calc_TotalLaborBillAmt") = CDec(ls_CalcTotLBillAmt)
                        lr_RowProject(0).Item("calc_TotalAmtBillable") = CDec(ls_CalcTotAmtBillable)

                        lr_RowProject(0).EndEdit()

                        'Update the Project
                        da.Update(lc_DSProject.Tables.Item("Proj"))
                    Next
                Else
                    'Normal Flow
                    'Update the Project Table
                    ldbl_ProjNewLaborBillAmt = (lv_Time * _TEBillRate) * (1 + (_TETax1 + _TETax2 + _TETax3) / 100)
                    ldbl_NewCostExpProject = lv_Time * _TECostRate

                    ' Billable (-1) maps to case 1, posting cost and bill, non-billable (0) to
                    ' case 0, posting cost only; extra work (-1) goes to the Extra totals,
                    ' anything else to the non-extra ones. Other bill values post nothing.
                    Select Case (_TEBill * -1)
                        Case 1
                            If (_TEXtraWork = -1) Then
                                ls_CalcTotLaborCostExtra = CStr(CDbl(ls_CalcTotLaborCostExtra) + ldbl_NewCostExpProject)
                                ls_CalcTotLBillAmtWExtra = CStr(CDbl(ls_CalcTotLBillAmtWExtra) + ldbl_ProjNewLaborBillAmt)
                            Else
                                ls_CalcTotLaborCostWOExtraEx = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + ldbl_NewCostExpProject)
                                ls_CalcTotLBillAmtWOExtra = CStr(CDbl(ls_CalcTotLBillAmtWOExtra) + ldbl_ProjNewLaborBillAmt)
                            End If
                        Case 0
                            If (_TEXtraWork = -1) Then
                                ls_CalcTotLaborCostExtra = CStr(CDbl(ls_CalcTotLaborCostExtra) + ldbl_NewCostExpProject)
                            Else
                                ls_CalcTotLaborCostWOExtraEx = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + ldbl_NewCostExpProject)
                            End If
                    End Select

                    Try
                        If isDelete Then
                            ldbl_NewCostExpProject = lv_Time * pCostRate
                            If (_TEBill = -1) Then
                                ldbl_ProjNewLaborBillAmt = (lv_Time * pBillRate) * (1 + (_TETax1 + _TETax2 + _TETax3) / 100)
                            Else
                                ldbl_ProjNewLaborBillAmt = 0
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ls_CalcTotLaborCostWOExtraEx = ls_CalcTotLaborCostWOExtraEx
                    ls_CalcTotLaborCostExtra = ls_CalcTotLaborCostExtra

                    ls_CalcTotCostAmt = CStr(CDbl(ls_CalcTotLaborCostWOExtraEx) + CDbl(ls_CalcTotLaborCostExtra))

                    ls_NewCostExpAmount = CStr(lr_RowProject(0).Item("calc_TotalExpCostAmt") & "")

                    If (ls_NewCostExpAmount = "") Then
                        ls_NewCostExpAmount = "0"
                    End If

                    ls_TotNonRmbExpCost = CStr(CDbl(ls_CalcTotCostAmt) + CDbl(ls_NewCostExpAmount))

                    ls_CalcTotLBillAmtWOExtra = ls_CalcTotLBillAmtWOExtra
                    ls_CalcTotLBillAmtWExtra = ls_CalcTotLBillAmtWExtra

                    ls_CalcTotLBillAmt = CStr(CDbl(ls_CalcTotLBillAmtWOExtra) + CDbl(ls_CalcTotLBillAmtWExtra))


                    ls_NewCostExpAmount = CStr(lr_RowProject(0).Item("calc_TotalExpBillAmt") & "")

                    If (ls_NewCostExpAmount = "") Then
                        ls_NewCostExpAmount = "0"
                    End If

                    ls_CalcTotAmtBillable = CStr(CDbl(ls_CalcTotLBillAmt) + CDbl(ls_NewCostExpAmount))

                    'Update the Datatable
                    lr_RowProject(0).BeginEdit()
                    lr_RowProject(0).Item("calc_TotLaborCostWOExtra") = CDec(ls_CalcTotLaborCostWOExtraEx)
                    lr_RowProject(0).Item("ProjectCost") = CDec(ls_TotNonRmbExpCost)
                    lr_RowProject(0).Item("calc_TotLaborCostExtra") = CDec(ls_CalcTotLaborCostExtra)
                    lr_RowProject(0).Item("calc_TotalLaborCostAmt") = CDec(ls_CalcTotCostAmt)
                    lr_RowProject(0).Item("calc_TotalLaborBillAmtWOExtra") = CDec(ls_CalcTotLBillAmtWOExtra)
                    lr_RowProject(0).Item("calc_TotalExtraLaborBillAmt") = CDec(ls_CalcTotLBillAmtWExtra)
                    lr_RowProject(0).Item("calc_TotalLaborBillAmt") = CDec(ls_CalcTotLBillAmt)
                    lr_RowProject(0).Item("calc_TotalAmtBillable") = CDec(ls_CalcTotAmtBillable)
                    lr_RowProject(0).EndEdit()
                    'Update the Project
                    da.Update(lc_DSProject.Tables.Item("Proj"))
                End If

            End If


        End If
        ' Hands the possibly shortened hours and the leftover back through the fields;
        ' InsertTimeEntry saves _TEHours as the first row and _ExtraHours drives the second.
        _TEHours = lv_Time
        _ExtraHours = ld_ExtraHours
        If (ld_ExtraHours > 0) Then
            Return True
        Else
            Return False
        End If
' Reached only by the over-budget jump; the result is still the default False.
exitline:
    End Function
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Rewrites the stored row with TEID from the current fields after the contract, start-date,
    ''' date-range and control-hours checks; returns False with ReturnMessage when a rule stops it.
    ''' Rates and classification are looked up again only when employee, project, activity or
    ''' overtime changed. Unlike InsertTimeEntry and DeleteTimeEntry, it does not call
    ''' UpdateProjectTable.
    ''' </summary>
    Public Function UpdateTimeEntry(ByVal PrevHrs As Double) As Boolean
        'PUBLIC METHOD TO UPDATE TIMEENTRY
        Dim ls_SQL As String
        Dim lv_JournalID As String = String.Empty
        Dim lv_row As DataRow

        ' Runs first and may already turn the entry non-billable before the row is written.
        If LockAtContractAmount() Then
            Return False
        End If
        If Not (fp_CheckProjectStartDateRule()) Then
            Return False
        End If
        If Not (fp_CheckTimeEntryPriorPastDateRule()) Then
            Return False
        End If
        Dim ls_CheckSub As String
        ' A failing lookup leaves the previous IsSub value.
        ls_CheckSub = "SELECT IsSub FROM Employee WHERE EmployeeID = '" & Replace(_EmployeeID, "'", "''") & "';"
        Try
            If (gf_ExecuteQueryScalar(ls_CheckSub, _Connection, True) = "-1") Then
                _isSub = -1
            Else
                _isSub = 0
            End If
        Catch ex As Exception
        End Try

        If _objEmpProjData Is Nothing Then
            _objEmpProjData = New EmployeeProjectData(_Connection, _databaseType)
        End If
        If _calCompTimeOtime Is Nothing Then
            _calCompTimeOtime = New CalculateCompTimeOverTime(_Connection, _databaseType)
        End If

        _objEmpProjData.ActivityID = _ActivityID
        _objEmpProjData.EmployeeID = _EmployeeID
        _objEmpProjData.ProjectID = _ProjectID
        _objEmpProjData.TEELDate = _TEDate.ToString
        Dim lv_TimeAssigned As Double = 0
        ' Holds the hours of this entry, which the test below adds to the assigned hours.
        Dim lv_PreviousHours As Double = _TEHours
        Dim lv_TimeRemaining As Double = 0
        Dim objLock As Boolean
        ' With objLock set, remaining 40, assigned 35 and this entry 8 give 40 - 43 = -3, so a
        ' project with StopatCtrlHrs blocks it with an excess of 3 hours. A remaining value of 0
        ' or less never blocks.
        _objEmpProjData.GetControlHoursUnits(_ProjectID, _EmployeeID, _ActivityID, 0, lv_TimeAssigned, lv_TimeRemaining, objLock, _
                                             _TEID, _TEDate.ToString)
        If (objLock) Then
            If lv_TimeRemaining > 0 AndAlso lv_TimeRemaining - (lv_TimeAssigned + lv_PreviousHours) < 0 Then
                If _ProjectTable.Rows(0).Item("StopatCtrlHrs") = True Then
                    Dim str As String = "By recording this time you have exceeded the assigned " + lv_TimeRemaining.ToString() + " hours "
                    str = str + "by " + CType((lv_TimeAssigned + lv_PreviousHours - lv_TimeRemaining), String) + " hours." + vbCrLf + vbCrLf
                    str = str + "The settings for this project prevent you from recording time beyond the" + vbCrLf
                    str = str + "assigned hours. Please contact your supervisor." + vbCrLf
                    _ReturnMessage = str
                    Return False
                End If

            End If

        End If


        ' Clears _dt_TE first so Rows(0) below is the row being edited; any other database type
        ' leaves the table empty and the method returns False.
        If (_databaseType = DataBaseType.MSAccess) Then
            _dt_TE.Clear()
            GetTEDataTableSchema("SELECT * FROM TimeEntry WHERE TEID = {guid {" & (New Guid(TEID)).ToString & "}};")
        ElseIf (_databaseType = DataBaseType.SQL) Then
            _dt_TE.Clear()
            GetTEDataTableSchema("SELECT * FROM TimeEntry WHERE TEID = '{" & Replace(TEID, "'", "''") & "}';")
        End If

        ' Marketing and overhead projects never keep billable time.
        If (_TEBill = -1) Then
            Dim lstrTemp As String
            lstrTemp = CType(_ProjectTable.Rows(0).Item("ProjectConType"), String).ToUpper()
            If (lstrTemp = "MARKETING" OrElse lstrTemp = "OVERHEAD") Then
                _TEBill = 0
            End If
        End If

        If _dt_TE.Rows.Count > 0 Then
            'Edit the Row and update
            lv_row = _dt_TE.Rows(0)
            If (_WebSuiteVersion >= 16) Then
                ' From version 16, changing project, activity, employee or aHours is refused when
                ' the entry is tied to paid AP; a provider type names a vendor bill, otherwise the
                ' check's payee is shown.
                If lv_row("ProjectID") <> _ProjectID Or lv_row("ActivityID") <> _ActivityID Or lv_row("EmployeeID") <> _EmployeeID _
               Or lv_row("aHours") <> _aHours Then
                    'Chech if the time entry linked to paid bill or Created from check
                    Dim strProviderType As String = ""
                    Dim strProviderName As String = ""
                    If ff_IsLinkedToPaidAP(strProviderType, strProviderName) Then
                        If strProviderType <> "" Then
                            _ReturnMessage = "Time entry cannot be updated as it is linked to paid Vendor Bill : " & strProviderType
                        Else
                            _ReturnMessage = "Time entry cannot be updated as it is linked to Check : " & strProviderName
                        End If
                        Return False
                    End If
                End If
            End If
            'Added 2016/11/17
            lv_row.BeginEdit()
            If (_WebSuiteVersion >= 16) Then
                ' The class is derived again only when project or activity changed, project first,
                ' activity as fallback.
                If lv_row("ProjectID") <> _ProjectID Or lv_row("ActivityID") <> _ActivityID Then
                    If (Not _ProjectTable Is Nothing) AndAlso (_ProjectTable.Rows.Count > 0) AndAlso _
                        (Not IsDBNull(_ProjectTable.Rows(0).Item("ClassID"))) Then
                        lv_row("ClassID") = _ProjectTable.Rows(0).Item("ClassID")
                    ElseIf (Not ActivityTable Is Nothing) AndAlso (ActivityTable.Rows.Count > 0) AndAlso _
                        (Not IsDBNull(ActivityTable.Rows(0).Item("ClassID"))) Then
                        lv_row("ClassID") = ActivityTable.Rows(0).Item("ClassID")
                    End If
                End If
            End If
            'Added 2016/11/17 end
            If lv_row("EmployeeID") <> _EmployeeID Or lv_row("ProjectID") <> _ProjectID Or _
            lv_row("ActivityID") <> _ActivityID Or lv_row("TEOT") <> _TEOT Then
                ' The two rate fields go to GetRates as arguments; when none of these four fields
                ' changed, the stored rates are kept as the caller set them.
                _objCorrectrates.ActivityTable = _ActivityTable
                _objCorrectrates.EmployeeTable = _EmployeeTable
                _objCorrectrates.ProjectTable = _ProjectTable
                _objCorrectrates.IsOverTime = _TEOT
                _objCorrectrates.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
                'May need to add error trapping here
                _objCorrectrates.GetRates(_TEBillRate, _TECostRate)
                _Classification = _objCorrectrates.Classification

                ' added 2011.09.12
                lv_row("Classification") = _Classification

            End If

            'Update all fields in the data row
            lv_row("EmployeeID") = _EmployeeID
            lv_row("ProjectID") = _ProjectID
            lv_row("ActivityID") = _ActivityID
            ' Same rounding as SaveRecord: TEHours always through RedoHours, aHours unless the
            ' router flag is set.
            lv_row("TEHours") = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.RedoHours(_TEHours, _minTimeIncr)
            'For router code
            If Not _ApplyTimeIncrToBHrsOnly Then
                lv_row("aHours") = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.RedoHours(_aHours, _minTimeIncr)
            Else
                lv_row("aHours") = _aHours
            End If

            If (_TEDescription <> "") Then
                lv_row("TEDescription") = _TEDescription
            End If

            If (_WebSuiteVersion > 12) Then
                If (_IncomeAccountID <> "") Then
                    lv_row("IncomeAccountID") = _IncomeAccountID
                End If

                If (_ExpenseAccountID <> "") Then
                    lv_row("ExpenseAccountID") = _ExpenseAccountID
                End If
            End If
            lv_row("TEDate") = _TEDate
            lv_row("TEBill") = _TEBill
            lv_row("TEBillRate") = _TEBillRate
            If (_TEBillStatus = "") Then
                _TEBillStatus = "N"
            End If
            lv_row("TEBillStatus") = _TEBillStatus
            ' Recomputed from the memo, and an empty memo is stored as null so the column is
            ' cleared.
            If (_TEMemo.Length > 0) Then
                _TEMemoExists = -1
            Else
                _TEMemoExists = 0
            End If
            If (_TEMemo <> "") Then
                lv_row("TEMemo") = _TEMemo
            Else
                lv_row("TEMemo") = DBNull.Value
            End If

            lv_row("TECostRate") = _TECostRate
            lv_row("TEXtraWork") = _TEXtraWork
            If (_ProjectName <> "") Then
                lv_row("ProjectName") = _ProjectName
            End If
            lv_row("TEOT") = _TEOT
            lv_row("TECompTime") = _TECompTime
            lv_row("TEMemoExists") = _TEMemoExists
            lv_row("TEFlag1") = _TEFlag1
            lv_row("TEFlag2") = _TEFlag2
            lv_row("TEFlag3") = _TEFlag3
            lv_row("TEPosted") = _TEPosted
            lv_row("TETax1") = _TETax1
            lv_row("TETax2") = _TETax2
            lv_row("TETax3") = _TETax3
            lv_row("TETaxFlag") = _TETaxFlag
            lv_row("IsSub") = _isSub
            Try
                ' A failing slot conversion is swallowed and leaves the column as it was.
                _StartTime = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.GetTimeSlotValue(_sstartTime.ToLongTimeString, _minTimeIncr.ToString, _SSTimeIncr)
                lv_row("StartTime") = _StartTime
            Catch ex As Exception
            End Try
            Try
                _StopTime = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.GetTimeSlotValue(_sstopTime.ToLongTimeString, _minTimeIncr.ToString, _SSTimeIncr)
                lv_row("StopTime") = _StopTime
            Catch ex As Exception
            End Try
            lv_row("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            If Not (_ShowMemoOnInvoice = 99) Then
                lv_row("ShowMemoOnInvoice") = _ShowMemoOnInvoice
            End If

            If Not (_ShowMemoOnJournal = 99) Then
                lv_row("ShowMemoOnJournal") = _ShowMemoOnJournal
            End If
            '<-- Added (2011.06.10) For WebSuite Bug Nos. 1980
            lv_row("Other1") = _Other1
            lv_row("Other2") = _Other2
            lv_row("Other3") = _Other3
            If (lv_row("Other1") = "") Then
                lv_row("Other1") = System.DBNull.Value
            End If
            If (lv_row("Other2") = "") Then
                lv_row("Other2") = System.DBNull.Value
            End If
            If (lv_row("Other3") = "") Then
                lv_row("Other3") = System.DBNull.Value
            End If
            If _WebSuiteVersion > 14 Then
                lv_row("Other4") = _Other4
                lv_row("Other5") = _Other5
                lv_row("Other6") = _Other6

                If (lv_row("Other4") = "") Then
                    lv_row("Other4") = System.DBNull.Value
                End If
                If (lv_row("Other5") = "") Then
                    lv_row("Other5") = System.DBNull.Value
                End If
                If (lv_row("Other6") = "") Then
                    lv_row("Other6") = System.DBNull.Value
                End If
            End If

            If (_ApprovedBy <> "") Then
                lv_row("ApprovedBy") = _ApprovedBy
            End If
            lv_row("ApprovalStatus") = _ApprovalStatus
            ' Written only when non-empty, so this method cannot clear TEOther1.
            If (_TEOther1 <> String.Empty) Then
                lv_row("TEOther1") = _TEOther1
            End If
            '-->

            '<-- Added for WELLEZA Web Bug #1320  (2011.09.19)
            If Not (_ShowMemoOnInvoice = 99) Then
                lv_row("ShowMemoOnInvoice") = _ShowMemoOnInvoice
            End If

            If Not (_ShowMemoOnJournal = 99) Then
                lv_row("ShowMemoOnJournal") = _ShowMemoOnJournal
            End If
            '-->
            If (_VendorBillID <> "") Then
                lv_row("VendorBillID") = New GUID(_VendorBillID)
            End If

            ' Each update with a memo and nonzero ShowMemoOnJournal inserts a new journal row with
            ' a new id linked by TEID; earlier journal rows for the entry are left as they are.
            If (_TEMemoExists <> 0) And (_ShowMemoOnJournal <> 0) Then
                If (lv_JournalID.Trim = "") Then
                    lv_JournalID = System.Guid.NewGuid.ToString
                End If
                ls_SQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
                ls_SQL = ls_SQL & "LinkID,LastUpdated) VALUES("
                If (UCase(gs_DataProvider) = "JET") Then
                    ls_SQL = ls_SQL & " {guid {" & lv_JournalID & "}},'"
                Else
                    ls_SQL = ls_SQL & " '{" & lv_JournalID & "}','"
                End If
                ls_SQL = ls_SQL & Replace(_ProjectID, "'", "''") & "',"
                If (UCase(gs_DataProvider) = "SQL") Then
                    ls_SQL = ls_SQL & "'" & MakeUSDATE(_TEDate) & "','"
                Else
                    ls_SQL = ls_SQL & "#" & MakeUSDATE(_TEDate) & "#,'"
                End If
                ls_SQL = ls_SQL & Replace(_EmployeeID, "'", "''") & "','"
                ls_SQL = ls_SQL & Replace(_TEMemo, "'", "''") & "',-1,7,'"
                ls_SQL = ls_SQL & Replace(_TEID, "'", "''") & "',"
                If (UCase(gs_DataProvider) = "SQL") Then
                    ls_SQL = ls_SQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "')"
                Else
                    ls_SQL = ls_SQL & "#" & TimeZone.CurrentTimeZone.ToUniversalTime(Now) & "#)"
                End If
                gf_ExecuteQuery(ls_SQL, _Connection, True, False)
            End If
            lv_row.EndEdit()
            _da_TE.Update(_dt_TE)

            Me._ReturnMessage = "Data updated successfully."
            Return True

        Else
            '''''The update will not happen ..
            '''' Return a message.
            Me._ReturnMessage = "Data updated successfully."
            Return False
        End If


    End Function
    ''' <summary>
    ''' Pass-through to gf_GetDataTable with the caller's connection and paging values; no state of
    ''' this object is used.
    ''' </summary>
    Public Function GetDataTable(ByRef pcnGlobal As SqlClient.SqlConnection, ByVal SQL As String, _
            ByVal pCurrentPage As Short, ByVal pPageSize As Short, ByVal maxRecords As Integer, Optional ByVal GetAllRows As Boolean = False) As DataTable
        Return gf_GetDataTable(pcnGlobal, SQL, pCurrentPage, pPageSize, maxRecords, GetAllRows)
    End Function
    ''' <summary>
    ''' Validates and saves a new entry, possibly as two rows, collecting the saved ids in
    ''' InsertedGUIDArray. Activity defaults, taxes and approval are settled before
    ''' LockAtContractAmount, rates after it, and control hours before any project totals change.
    ''' Non-extra entries go through UpdateProjectTable; a split saves two rows, otherwise the
    ''' comp/overtime calculation decides between one and two.
    ''' </summary>
    Public Function InsertTimeEntry() As Boolean
        'PUBLIC METHOD TO INSERT TIMEENTRY
        Dim lb_Time As Boolean
        Dim ldbl_ExtraHour As Double
        Dim ls_TempGUID As String = ""
        Dim lScheckin As Double
        Dim lScheckout As Double
        Dim ls_CheckSub As String
        ' Entered hours kept so the split branches can work out what is left after the first row.
        lScheckin = _TEHours
        lScheckout = _aHours
        _InsertedGUIDArray = ""

        ls_CheckSub = "SELECT IsSub FROM Employee WHERE EmployeeID = '" & Replace(_EmployeeID, "'", "''") & "';"
        Try
            If (gf_ExecuteQueryScalar(ls_CheckSub, _Connection, True) = "-1") Then
                _isSub = -1
            Else
                _isSub = 0
            End If
        Catch ex As Exception
        End Try

        ''''''Rules Required to insert a TimeEntry:
        ''''''Check if LockAtContractAmount and BlockProjcostAmtClient are Checked

        If Not (fp_CheckProjectStartDateRule()) Then
            Return False
        End If
        If Not (fp_CheckTimeEntryPriorPastDateRule()) Then
            Return False
        End If

        ' Checked before LockAtContractAmount, which tests the same flag, so this message is the
        ' one callers see.
        If (_ProjectTable.Rows(0)("PreventTEEL") = -1) Then
            _ReturnMessage = "Prevent TimeEntry/ExpenseEntry rule has been set for this project. TimeEntry will not be saved."
            Return False
        End If

        If (_TEMemo.Length > 0) Then
            _TEMemoExists = -1
        Else
            ' An empty memo takes the activity's AC_Memo; one still empty is filled later from the
            ' rates lookup.
            _TEMemo = IIf(_ActivityTable.Rows(0).Item("AC_Memo") IsNot DBNull.Value, _
            _ActivityTable.Rows(0).Item("AC_Memo").ToString(), "")

            If (_TEMemo.Length > 0) Then
                _TEMemoExists = -1
            End If
        End If

        If _ActivityTable IsNot Nothing AndAlso _ActivityTable.Rows.Count > 0 Then

            ' Other1 to Other3, and Other4 to Other6 above version 14, are taken from the
            ' activity, replacing values the caller set.
            _Other1 = IIf(_ActivityTable.Rows(0).Item("Other1") IsNot DBNull.Value, _
            _ActivityTable.Rows(0).Item("Other1").ToString(), "")
            _Other2 = IIf(_ActivityTable.Rows(0).Item("Other2") IsNot DBNull.Value, _
            _ActivityTable.Rows(0).Item("Other2").ToString(), "")
            _Other3 = IIf(_ActivityTable.Rows(0).Item("Other3") IsNot DBNull.Value, _
            _ActivityTable.Rows(0).Item("Other3").ToString(), "")
            If _WebSuiteVersion > 14 Then
                _Other4 = IIf(_ActivityTable.Rows(0).Item("Other4") IsNot DBNull.Value, _
                _ActivityTable.Rows(0).Item("Other4").ToString(), "")
                _Other5 = IIf(_ActivityTable.Rows(0).Item("Other5") IsNot DBNull.Value, _
                _ActivityTable.Rows(0).Item("Other5").ToString(), "")
                _Other6 = IIf(_ActivityTable.Rows(0).Item("Other6") IsNot DBNull.Value, _
                _ActivityTable.Rows(0).Item("Other6").ToString(), "")
            End If

        End If

        ' These slots are replaced right after by the public TEStartTime and TEStopTime fields, so
        ' those fields decide what is saved, null included.
        _StartTime = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.GetTimeSlotValue(_sstartTime.ToLongTimeString, _minTimeIncr.ToString, _SSTimeIncr)
        _StopTime = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.GetTimeSlotValue(_sstopTime.ToLongTimeString, _minTimeIncr.ToString, _SSTimeIncr)
        ' BugNo.2876
        ' This is changed to catch custom time.
        _StartTime = TEStartTime
        _StopTime = TEStopTime

        ' With UpdateTaxes, a tax the page left open (1234567890) is taken from the activity too.
        If UpdateTaxes Then
            If _TETax1 = 1234567890 Then _TETax1 = 0
            If _TETax2 = 1234567890 Then _TETax2 = 0
            If _TETax3 = 1234567890 Then _TETax3 = 0
        End If
        ' A zero tax takes the activity's rate unless that rate is empty or "0". Example: Tax1 0
        ' with Tax1_Rate 8 gives 8; Tax1 5 stays 5.
        If (_TETax1 = 0 AndAlso (_ActivityTable.Rows(0)("Tax1_Rate").ToString() <> "" AndAlso _ActivityTable.Rows(0)("Tax1_Rate").ToString() <> "0")) Then
            _TETax1 = _ActivityTable.Rows(0)("Tax1_Rate")
        End If
        If (_TETax2 = 0 AndAlso (_ActivityTable.Rows(0)("Tax2_Rate").ToString() <> "" AndAlso _ActivityTable.Rows(0)("Tax2_Rate").ToString() <> "0")) Then
            _TETax2 = _ActivityTable.Rows(0)("Tax2_Rate")
        End If
        If (_TETax3 = 0 AndAlso (_ActivityTable.Rows(0)("Tax3_Rate").ToString() <> "" AndAlso _ActivityTable.Rows(0)("Tax3_Rate").ToString() <> "0")) Then
            _TETax3 = _ActivityTable.Rows(0)("Tax3_Rate")
        End If

        ' NoTax = -1 clears all taxes and the tax flag; otherwise the flag is cleared only when
        ' all three taxes are zero.
        If _ProjectTable.Rows(0).Item("NoTax") = -1 Then
            _TETaxFlag = 0
            _TETax1 = 0
            _TETax2 = 0
            _TETax3 = 0
        Else
            If _TETax1 = 0 And _TETax2 = 0 And _TETax3 = 0 Then
                _TETaxFlag = 0

            End If
        End If
        ' Either the project's AutoApproveTE or a nonzero employee AutoApproveTime posts the
        ' entry; a null AutoApproveTime reads as 0 through Val.
        If (_ProjectTable.Rows(0)("AutoApproveTE") = -1) Then
            ' Bug No. 296 Saving  time entry to commMain.
            _TEPosted = -1
        End If
        ' Condition added for Auto Approve
        If (Val(_EmployeeTable.Rows(0)("AutoApproveTime") & "") <> 0) Then
            _TEPosted = -1
        End If
        ' Posted entries get the employee as approver and status 2, which SaveRecord also writes
        ' to the workflow; unposted ones have the approver cleared, whatever the caller set.
        If _TEPosted = -1 Then
            _ApprovedBy = _EmployeeID
            _ApprovalStatus = "2"
        Else
            _ApprovedBy = String.Empty
        End If
        'Bug no 7.0.3 - SR.Net 2135
        If (_TEDescription.Length <= 0) Then
            ' An empty description takes the activity's description.
            _TEDescription = _ActivityTable.Rows(0).Item("ActivityDescription")
        End If

        If (_TEBill = -1) Then
            Dim lstrTemp As String
            lstrTemp = CType(_ProjectTable.Rows(0).Item("ProjectConType"), String).ToUpper()
            If (lstrTemp = "MARKETING" OrElse lstrTemp = "OVERHEAD") Then
                _TEBill = 0
            End If
        End If

        ' BugTool BQWebSuite Bug No. 15-a;
        'to comply with the functionality of the flex code

        If (LockAtContractAmount()) Then
            ' Replaces the message LockAtContractAmount set when it blocks.
            _ReturnMessage = "You cannot make Time Entry to this Project. Lock at contract amount Rule has been set to this Project."
            Return False
        Else

            'Rates are needed after Contract amount check is done.
            'Rates
            _objCorrectrates.ActivityTable = _ActivityTable
            _objCorrectrates.EmployeeTable = _EmployeeTable
            _objCorrectrates.ProjectTable = _ProjectTable
            _objCorrectrates.IsOverTime = _TEOT
            _objCorrectrates.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
            ' Without arguments the results stay on the helper; only zero rates and an empty memo
            ' are filled from it, while classification is always taken.
            _objCorrectrates.GetRates()
            If _TEBillRate = 0 Then
                _TEBillRate = _objCorrectrates.BillRate
            End If
            If _TECostRate = 0 Then
                _TECostRate = _objCorrectrates.CostRate

            End If
            If _TEMemo = "" Then
                _TEMemo = _objCorrectrates.Memo
            End If
            _Classification = _objCorrectrates.Classification
            '' 2011.09.12
            If _objEmpProjData Is Nothing Then
                _objEmpProjData = New EmployeeProjectData(_Connection, _databaseType)
            End If
            If _calCompTimeOtime Is Nothing Then
                _calCompTimeOtime = New CalculateCompTimeOverTime(_Connection, _databaseType)
            End If

            _objEmpProjData.ActivityID = _ActivityID
            _objEmpProjData.EmployeeID = _EmployeeID
            _objEmpProjData.ProjectID = _ProjectID
            _objEmpProjData.TEELDate = _TEDate.ToString

            Dim lv_TimeAssigned As Double = 0
            Dim lv_PreviousHours As Double = _TEHours
            Dim lv_TimeRemaining As Double = 0
            Dim objLock As Boolean

            ' Same control-hours test as UpdateTimeEntry, with this entry's hours added to the
            ' assigned ones.
            _objEmpProjData.GetControlHoursUnits(_ProjectID, _EmployeeID, _ActivityID, 0, lv_TimeAssigned, lv_TimeRemaining, objLock, _TEID, _TEDate.ToString)
            If (objLock) Then
                If lv_TimeRemaining > 0 AndAlso lv_TimeRemaining - (lv_TimeAssigned + lv_PreviousHours) < 0 Then
                    If (_ProjectTable.Rows(0).Item("StopatCtrlHrs") = True) Then
                        Dim str As String = "By recording this time you have exceeded the assigned " + lv_TimeRemaining.ToString() + " hours "
                        str = str + "by " + CType((lv_TimeAssigned + lv_PreviousHours - lv_TimeRemaining), String) + " hours." + vbCrLf + vbCrLf
                        str = str + "The settings for this project prevent you from recording time beyond the" + vbCrLf
                        str = str + "assigned hours. Please contact your supervisor." + vbCrLf
                        _ReturnMessage = str
                        Return False
                    End If

                End If
            End If
            '''' Applicables 
            '''' Applicable Billable, Non-Billable 
            '''' Not Applicable:  No-charge or Extra

            If (_TEXtraWork = 0 AndAlso _
                UpdateProjectTable(_TEHours) = True AndAlso _
                _TEHours <> 0) Then
                'TimeEntry Will be asved
                'Have to consider Billable, NonBillable

                _aHours = _TEHours
                ' Reached only when UpdateProjectTable split the hours; the part that fits is
                ' saved billable under the caller's TEID or a new id.
                If (_TEID <> String.Empty) Then
                    ls_TempGUID = _TEID
                Else
                    ls_TempGUID = System.Guid.NewGuid.ToString
                End If

                If (_InsertedGUIDArray = "") Then
                    _InsertedGUIDArray = ls_TempGUID
                Else
                    _InsertedGUIDArray &= "," & ls_TempGUID
                End If
                ' SaveRecord sets _TEID to the saved id.
                lb_Time = SaveRecord(ls_TempGUID)

                ' Second row: what is left of the entered figures, non-billable, under a fresh id.
                ' Example: entered 10 and 10, first row 5, so the second gets TEHours 5 and aHours
                ' 5.
                If _ExtraHours > 0 Then
                    _TEHours = lScheckin - _aHours
                    _aHours = lScheckout - _aHours
                    _TEBill = 0
                    _TEID = System.Guid.NewGuid.ToString
                    If (_TEID <> String.Empty) Then
                        ls_TempGUID = _TEID
                    Else
                        ls_TempGUID = System.Guid.NewGuid.ToString
                    End If
                    If (_InsertedGUIDArray = "") Then
                        _InsertedGUIDArray = ls_TempGUID
                    Else
                        _InsertedGUIDArray &= "," & ls_TempGUID
                    End If
                    If Not SaveRecord(ls_TempGUID) Then
                        lb_Time = False
                    End If
                    ' The split notice goes in front of whatever message the saves left.
                    _ReturnMessage = "You have exceeded the contract amount. System will adjust the hours to fit within the contract and if applicable a Non-Billable time entry will be added for the remaining time. " & _ReturnMessage

                End If

                ' True only when both saves succeeded.
                Return lb_Time
            Else

                ''' Consider here bug no 2171

                If (_IsContractAmountExceeding = True) Then
                    ' Set when UpdateProjectTable stopped on the over-budget rule; cleared so the
                    ' next call starts clean, and the insert fails with that method's message.
                    _IsContractAmountExceeding = False
                    Return False
                End If

                ' Reached for extra work, zero hours, or entries with nothing to split;
                ' UpdateProjectTable's normal flow may already have added this entry to the
                ' project totals.
                If _calCompTimeOtime Is Nothing Then
                    _calCompTimeOtime = New CalculateCompTimeOverTime(_Connection, _databaseType)
                End If

                _calCompTimeOtime.ActivityCode = _ActivityID
                _calCompTimeOtime.EmployeeDataTable = _EmployeeTable
                _calCompTimeOtime.aHours = _aHours
                _calCompTimeOtime.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL

                _calCompTimeOtime.TimeEntryDate = _TEDate
                ' The calculation may change aHours and report ExtraHours, IsOTEntry and
                ' IsCompTimeEntry; TEHours then takes the returned aHours.
                _calCompTimeOtime.CalculateOverTimeCompTime()

                _aHours = _calCompTimeOtime.aHours
                _TEHours = _aHours

                ' Extra hours: the regular part (if any) is saved first, then a second row for the
                ' extra hours with overtime/comp flags and fresh rates. Example: entered 10,
                ' returned aHours 8 and ExtraHours 2 give a row of 8 and a row of TEHours 10 - 8 =
                ' 2, aHours 2.
                If (_calCompTimeOtime.ExtraHours > 0) Then
                    If (_calCompTimeOtime.aHours > 0) Then

                        ' The original stop slot is kept so the second row can start where the
                        ' first stops and end where the entry ended.
                        Dim lb_HasStopTime As Boolean = _StopTime.HasValue
                        If _StopTime.HasValue Then
                            ldbl_ExtraHour = _StopTime.Value
                        End If

                        ' Missing rates for the regular part are fetched at non-overtime rates.
                        If (_TEBillRate = 0 Or _TECostRate = 0) Then
                            'Rates
                            _objCorrectrates.IsOverTime = False
                            _objCorrectrates.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL

                            'May need to add error trapping here
                            _objCorrectrates.GetRates(_TEBillRate, _TECostRate)

                        End If

                        If (_TEID <> String.Empty) Then
                            ls_TempGUID = _TEID
                        Else
                            ls_TempGUID = System.Guid.NewGuid.ToString
                        End If
                        If (_InsertedGUIDArray = "") Then
                            _InsertedGUIDArray = ls_TempGUID
                        Else
                            _InsertedGUIDArray &= "," & ls_TempGUID
                        End If

                        Try
                            ' The first row stops at start time plus its hours; a failed
                            ' conversion keeps the previous stop slot.
                            _StopTime = Global.BQWCFAPIClass.BQTimeEntry.GeneralTimeEntry.GetTimeSlotValue(_sstartTime.AddHours(_aHours).ToLongTimeString, _minTimeIncr.ToString, _SSTimeIncr)
                        Catch ex As Exception

                        End Try
                        ' Its result is not checked; the method returns the outcome of the second
                        ' save.
                        SaveRecord(ls_TempGUID)
                        _StartTime = _StopTime
                        If lb_HasStopTime Then
                            _StopTime = CInt(ldbl_ExtraHour)
                        Else
                            _StopTime = Nothing
                        End If
                        ' Set through the property so the second row gets a new id.
                        TEID = System.Guid.NewGuid.ToString
                    End If
                    _TEHours = lScheckin - _aHours
                    _aHours = _calCompTimeOtime.ExtraHours

                    _TEOT = _calCompTimeOtime.IsOTEntry
                    _TECompTime = _calCompTimeOtime.IsCompTimeEntry

                    'Get the rates for Blocked TimeEntries.
                    _TEBillRate = 0
                    _TECostRate = 0
                    _objCorrectrates.IsOverTime = _TEOT
                    _objCorrectrates.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
                    _objCorrectrates.GetRates(_TEBillRate, _TECostRate)

                    If (_TEID <> String.Empty) Then
                        ls_TempGUID = _TEID
                    Else
                        ls_TempGUID = System.Guid.NewGuid.ToString
                    End If
                    If (_InsertedGUIDArray = "") Then
                        _InsertedGUIDArray = ls_TempGUID
                    Else
                        _InsertedGUIDArray &= "," & ls_TempGUID
                    End If
                    Return SaveRecord(ls_TempGUID)
                Else
                    ' No extra hours: one row. An entry not already overtime takes the
                    ' calculation's flag, and a newly overtime entry drops its rates so overtime
                    ' rates are looked up.
                    If (_TEOT = 0) Then
                        _TEOT = _calCompTimeOtime.IsOTEntry
                        If (_TEOT) Then
                            _TEBillRate = 0
                            _TECostRate = 0
                        End If
                    End If

                    _TECompTime = _calCompTimeOtime.IsCompTimeEntry
                    ' Either rate missing replaces both with the looked-up values.
                    If (_TEBillRate = 0 Or _TECostRate = 0) Then
                        'Rates
                        _objCorrectrates.IsOverTime = _TEOT
                        _objCorrectrates.IGNORE_OTRatesFor_COMP_VAC_SICK_HOL = _IGNORE_OTRatesFor_COMP_VAC_SICK_HOL
                        'May need to add error trapping here
                        _objCorrectrates.GetRates()
                        _TEBillRate = _objCorrectrates.BillRate
                        _TECostRate = _objCorrectrates.CostRate

                    End If


                    ' Saved with the entered hours, while aHours keeps the calculated value.
                    _TEHours = lScheckin

                    If (_TEID <> String.Empty) Then
                        ls_TempGUID = _TEID
                    Else
                        ls_TempGUID = System.Guid.NewGuid.ToString
                    End If

                    If (_InsertedGUIDArray = "") Then
                        _InsertedGUIDArray = ls_TempGUID
                    Else
                        _InsertedGUIDArray &= "," & ls_TempGUID
                    End If
                    _TEHours = lScheckin

                    lb_Time = SaveRecord(ls_TempGUID)

                    Return lb_Time
                End If


            End If


        End If
    End Function
    ''' <summary>
    ''' Deletes the given entry without the bill-status, date or vendor-bill checks of the other
    ''' overload: loads it, takes its hours back out of the project totals, then deletes the row and
    ''' its workflow records. An unknown id only sets the not-found message.
    ''' </summary>
    Public Sub DeleteTimeEntry(ByVal TEID As Object)
        'DELETE A TIMEENTRY
        'Get the Data of the Timeentry that is going to be deleted

        If (GetTimeEntryDetails(TEID)) Then
            ' Negative hours with the stored rates reverse what the insert added; the contract
            ' check is skipped for deletes.
            UpdateProjectTable(_TEHours * -1, True, _TEBillRate, _TECostRate)
            gf_ExecuteQuery("DELETE FROM TimeEntry WHERE TEID='{" & Replace(CStr(TEID), "'", "''") & "}'", _Connection, True, False)
            gf_DeleteFromWorkFlow(_Connection, enTables.TimeEntries, TEID, True, Nothing, Nothing)
            _ReturnMessage = "Data deleted successfully."
        End If

    End Sub

    ''' <summary>
    ''' Deletes the entry whose TEID is set, once it loads and passes the date-range rule. Billed
    ''' entries (status P or B) and, from version 16, entries linked to any vendor bill or to paid
    ''' AP are refused with a message. Project totals change first, then the row, then the workflow
    ''' records.
    ''' </summary>
    Public Sub DeleteTimeEntry()
        'DELETE A TIMEENTRY
        'Always Check Whether the Time Entry is Billed
        'or Not. If it Billed then don't delete it

        If (GetTimeEntryDetails(TEID)) AndAlso (fp_CheckTimeEntryPriorPastDateRule()) Then
            ' The status was loaded by GetTimeEntryDetails just before.
            If (BillStatus <> "" AndAlso (BillStatus = "P" Or BillStatus = "B")) Then
                _ReturnMessage = "Billed time entry cannot be deleted."
                Exit Sub
            End If
            If _WebSuiteVersion >= 16 Then
                ' Any linked vendor bill blocks the delete, paid or not; the paid-AP check below
                ' also covers entries created from a check.
                Dim varVendorBillID As Object = gf_ExecuteQueryScalar("SELECT VendorBillID FROM TimeEntry WHERE TEID='{" & Replace(_TEID, "'", "''") & "}'", _Connection, True)
                If CType(varVendorBillID.ToString, String) <> "" Then
                    _ReturnMessage = "Time entry cannot be deleted as it is linked to  Vendor Bill"
                    Exit Sub
                End If
                'Chech if the time entry linked to paid bill or Created from check
                Dim strProviderType As String = ""
                Dim strProviderName As String = ""
                If ff_IsLinkedToPaidAP(strProviderType, strProviderName) Then
                    If strProviderType <> "" Then
                        _ReturnMessage = "Time entry cannot be deleted as it is linked to paid Vendor Bill : " & strProviderType
                    Else
                        _ReturnMessage = "Time entry cannot be deleted as it is linked to Check : " & strProviderName
                    End If
                    Exit Sub
                End If
            End If

            '''''Update the ProjectTable
            UpdateProjectTable(_TEHours * -1, True, _TEBillRate, _TECostRate)
            gf_ExecuteQuery("DELETE FROM TimeEntry WHERE TEID='{" & Replace(_TEID, "'", "''") & "}'", _Connection, True, False)

            'delete the record in other tables

            gf_DeleteFromWorkFlow(_Connection, enTables.TimeEntries, TEID, True, Nothing, Nothing)

            _ReturnMessage = "Data deleted successfully."
        End If

    End Sub
    ''' <summary>
    ''' Loads one TimeEntry row into the fields, by the given id or else _TEID; no match gives False
    ''' with a not-found message. Nulls become defaults: 0 for most numbers and flags, -1 for TEBill
    ''' and ShowMemoOnInvoice, 0 for ShowMemoOnJournal. The given id is not copied into _TEID.
    ''' </summary>
    Public Function GetTimeEntryDetails(Optional ByVal TEID As String = "") As Boolean
        Dim lv_DataTable As New DataTable
        Dim lv_DataRow As DataRow

        If (TEID = "") Then
            _da_TE = New SqlClient.SqlDataAdapter("SELECT * FROM TimeEntry WHERE TEID='{" & Replace(_TEID, "'", "''") & "}'", _Connection)
        Else
            _da_TE = New SqlClient.SqlDataAdapter("SELECT * FROM TimeEntry WHERE TEID='{" & Replace(TEID, "'", "''") & "}'", _Connection)
        End If
        ' Clearing first keeps Rows(0) the row just read, since Fill adds to an existing table.
        If _ds_TE.Tables.Contains("TimeEntryDetails") Then
            _ds_TE.Tables("TimeEntryDetails").Clear()
        End If
        _da_TE.Fill(_ds_TE, "TimeEntryDetails")
        lv_DataTable = _ds_TE.Tables("TimeEntryDetails")

        If (lv_DataTable.Rows.Count <= 0) Then
            _ReturnMessage = "This Time Entry does not exist."
            Return False
        Else
            lv_DataRow = lv_DataTable.Rows(0)
            _EmployeeID = lv_DataRow.Item("EmployeeID") & ""
            _TransactionID = lv_DataRow.Item("TransactionID") & ""
            _ProjectID = lv_DataRow.Item("ProjectID") & ""
            _ActivityID = lv_DataRow.Item("ActivityID") & ""

            If Not (IsDBNull(lv_DataRow.Item("TEHours"))) Then
                _TEHours = lv_DataRow.Item("TEHours")
            Else
                _TEHours = 0.0
            End If
            If Not (IsDBNull(lv_DataRow.Item("aHours"))) Then
                _aHours = lv_DataRow.Item("aHours")
            Else
                _aHours = 0.0
            End If

            _TEDescription = lv_DataRow.Item("TEDescription") & ""
            ' Read without a null check, so the stored row must have a date.
            _TEDate = lv_DataRow.Item("TEDate")
            If Not (IsDBNull(lv_DataRow.Item("TEBill"))) Then
                _TEBill = lv_DataRow.Item("TEBill")
            Else
                _TEBill = -1
            End If
            If Not (IsDBNull(lv_DataRow.Item("TEBillRate"))) Then
                _TEBillRate = lv_DataRow.Item("TEBillRate")
            Else
                _TEBillRate = 0.0
            End If
            _TEBillStatus = IIf(IsDBNull(lv_DataRow.Item("TEBillStatus")), "", lv_DataRow.Item("TEBillStatus"))
            _TEMemo = IIf(IsDBNull(lv_DataRow.Item("TEMemo")), "", lv_DataRow.Item("TEMemo") & "")
            If Not (IsDBNull(lv_DataRow.Item("TECostRate"))) Then
                _TECostRate = lv_DataRow.Item("TECostRate")
            Else
                _TECostRate = 0.0
            End If
            _TEXtraWork = IIf(IsDBNull(lv_DataRow.Item("TEXtraWork")), 0, lv_DataRow.Item("TEXtraWork"))
            _ProjectName = lv_DataRow.Item("ProjectName") & ""
            _TEOT = IIf(IsDBNull(lv_DataRow.Item("TEOT")), 0, lv_DataRow.Item("TEOT"))
            _TECompTime = IIf(IsDBNull(lv_DataRow.Item("TECompTime")), 0, lv_DataRow.Item("TECompTime"))
            _TEMemoExists = IIf(IsDBNull(lv_DataRow.Item("TEMemoExists")), 0, lv_DataRow.Item("TEMemoExists"))
            _TEFlag1 = IIf(IsDBNull(lv_DataRow.Item("TEFlag1")), 0, lv_DataRow.Item("TEFlag1"))
            _TEFlag2 = IIf(IsDBNull(lv_DataRow.Item("TEFlag2")), 0, lv_DataRow.Item("TEFlag2"))
            _TEFlag3 = IIf(IsDBNull(lv_DataRow.Item("TEFlag3")), 0, lv_DataRow.Item("TEFlag3"))
            _TEPosted = IIf(IsDBNull(lv_DataRow.Item("TEPosted")), 0, lv_DataRow.Item("TEPosted"))
            If Not (IsDBNull(lv_DataRow.Item("TETax1"))) Then
                _TETax1 = lv_DataRow.Item("TETax1")
            Else
                _TETax1 = 0.0
            End If
            If Not (IsDBNull(lv_DataRow.Item("TETax2"))) Then
                _TETax2 = lv_DataRow.Item("TETax2")
            Else
                _TETax2 = 0.0
            End If
            If Not (IsDBNull(lv_DataRow.Item("TETax3"))) Then
                _TETax3 = lv_DataRow.Item("TETax3")
            Else
                _TETax3 = 0.0
            End If
            _TETaxFlag = IIf(IsDBNull(lv_DataRow.Item("TETaxFlag")), 0, lv_DataRow.Item("TETaxFlag"))
            _isSub = IIf(IsDBNull(lv_DataRow.Item("IsSub")), 0, lv_DataRow.Item("IsSub"))

            _Other1 = lv_DataRow.Item("Other1") & ""
            _Other2 = lv_DataRow.Item("Other2") & ""
            _Other3 = lv_DataRow.Item("Other3") & ""
            If _WebSuiteVersion > 14 Then
                _Other4 = lv_DataRow.Item("Other4") & ""
                _Other5 = lv_DataRow.Item("Other5") & ""
                _Other6 = lv_DataRow.Item("Other6") & ""
            End If

            ' A null CreatedOn becomes Nothing, which for a Date is Date.MinValue.
            _CreatedOn = IIf(IsDBNull(lv_DataRow.Item("CreatedOn")), Nothing, lv_DataRow.Item("CreatedOn"))

            Try
                ' Stored slots are turned back into clock times; null reads as slot 0, and a
                ' conversion error leaves the previous time.
                _sstartTime = _GeneralTEFunction.ConvertToTimeFormat(IIf(IsDBNull(lv_DataRow.Item("StartTime")), 0, lv_DataRow.Item("StartTime")))
            Catch ex As Exception

            End Try

            Try
                _sstopTime = _GeneralTEFunction.ConvertToTimeFormat(IIf(IsDBNull(lv_DataRow.Item("StopTime")), 0, lv_DataRow.Item("StopTime")))
            Catch ex As Exception
            End Try

            ' A null approver becomes the text "0".
            _ApprovedBy = (IIf(IsDBNull(lv_DataRow.Item("ApprovedBy")), 0, lv_DataRow.Item("ApprovedBy")))

            _ApprovalStatus = IIf(IsDBNull(lv_DataRow.Item("ApprovalStatus")), 0, lv_DataRow.Item("ApprovalStatus"))
            ' To avoid the Column Exception - 20090918
            Try
                _TEOther1 = lv_DataRow.Item("TEOther1") & ""
            Catch ex As Exception
                _TEOther1 = String.Empty
            End Try
            '-->

            'Added for BQWebBug #1320  (2011.10.07)
            If Not (IsDBNull(lv_DataRow.Item("ShowMemoOnInvoice"))) Then
                _ShowMemoOnInvoice = lv_DataRow.Item("ShowMemoOnInvoice")
            Else
                _ShowMemoOnInvoice = -1
            End If

            If Not (IsDBNull(lv_DataRow.Item("ShowMemoOnJournal"))) Then
                _ShowMemoOnJournal = lv_DataRow.Item("ShowMemoOnJournal")
            Else
                _ShowMemoOnJournal = 0
            End If
            ' Account columns are read only above version 12; below that the fields keep their
            ' earlier values.
            If _WebSuiteVersion > 12 Then
                _IncomeAccountID = lv_DataRow.Item("IncomeAccountID") & ""
                _ExpenseAccountID = lv_DataRow.Item("ExpenseAccountID") & ""
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' Above version 16, when the FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD setting is "1", refuses an
    ''' entry dated before the project's start date; a non-date start date or any other setting lets
    ''' it pass. ProjectTable must be set.
    ''' </summary>
    Private Function fp_CheckProjectStartDateRule() As Boolean
        If _WebSuiteVersion > 16 Then
            Dim ls_PrjStrtDtSetting As String
            ls_PrjStrtDtSetting = clsGlobalProc.GetSettings("FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", _Connection)
            ' A blank setting counts as "0", which turns the rule off.
            If ls_PrjStrtDtSetting.Trim = "" Then
                ls_PrjStrtDtSetting = "0"
            End If
            If ls_PrjStrtDtSetting = "1" Then
                If IsDate(Me.ProjectTable.Rows(0).Item("ProjectStartDate")) Then
                    If Me.TEDate < CDate(ProjectTable.Rows(0).Item("ProjectStartDate")) Then
                        _ReturnMessage = "Time entry date cannot be less than project start date"
                        Return False
                    End If

                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Applies only when AllowTimeEntryOverPriorPastDate is False: limits how many days back
    ''' (FRMTIMECARD_TEDATELIMIT) and forward (FRMTIMECARD_TEDATELIMITFORWARD) the entry date may
    ''' lie from today. Any exception, such as a setting that is not a number, lets the entry pass.
    ''' </summary>
    Public Function fp_CheckTimeEntryPriorPastDateRule() As Boolean
        Try


            Dim ldt_CurrentrEntry As Date
            Dim lv_DateSpan As Long
            Dim lv_DateLimit As Integer
            ldt_CurrentrEntry = TEDate
            If (_allowTimeEntryOverPriorPastDate = False) Then

                lv_DateLimit = CInt(clsGlobalProc.GetSettings("FRMTIMECARD_TEDATELIMIT", "0", _Connection))
                Dim lv_DateLimitForward As Integer
                lv_DateLimitForward = CInt(clsGlobalProc.GetSettings("FRMTIMECARD_TEDATELIMITFORWARD", "0", _Connection))

                ' A positive span means a past date. Example: limit 7, entry 10 days old gives 10
                ' > 7 and a refusal; forward limit 3, entry 5 days ahead gives -5, 5 > 3 and a
                ' refusal. Today always passes, and a limit of 0 allows only today in that
                ' direction.
                lv_DateSpan = DateDiff(DateInterval.Day, ldt_CurrentrEntry, Today)
                ' Consider 2 cases either negative or positive for default
                Select Case lv_DateSpan
                    Case 0

                    Case Is > 0

                        If (lv_DateSpan <= lv_DateLimit) Then
                            Return True
                        Else

                            _ReturnMessage = "Your security settings restrict you from recording a time entry" & vbCrLf
                            _ReturnMessage += "that is more than " & CStr(lv_DateLimit) & " days old." & vbCrLf
                            Return False

                        End If

                    Case Is < 0

                        If ((lv_DateSpan * -1) > lv_DateLimitForward) Then

                            _ReturnMessage = "Your security settings restrict you from recording a time entry" & vbCrLf
                            _ReturnMessage += "that is more than " & CStr(lv_DateLimitForward) & " days in advance." & vbCrLf
                            Return False

                        Else
                            Return True

                        End If
                End Select

            End If
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
#End Region

#End Region

End Class
End Namespace
