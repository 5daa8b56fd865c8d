' Loads, inserts, updates and deletes rows of the EmployeeProjectData table. Each row ties an
' employee to a project activity or expense, with a Units budget and optional allocation columns,
' and the file also computes how much of such a budget is already logged. The caller sets the ID
' and unit properties, calls InsertRecord, UpdateRecord or DeleteRecord, and then reads
' ConfirmationMessage for the outcome text. Insert and update first reload the project's rows into
' a cached DataSet table, check that cache for an existing ProjectID, EmployeeID and ID triple,
' and save changes through a SqlDataAdapter whose SqlCommandBuilder generates the write commands.
' DeleteRecord and GetControlHoursUnits send SQL text directly on the shared connection, and
' GetControlHoursUnits searches for a budget from the direct employee-item row up to an
' employee-group and item-group row.
Imports System.Data.SqlClient
Imports System.Exception
Imports System
Namespace BQTimeEntry
''' <summary>
''' An instance holds one pending record in its fields plus one cached copy of the loaded rows, and
''' every call shares the same adapter, builder and connection, so one instance serves one edit at a
''' time.
''' </summary>
Public Class EmployeeProjectData


#Region " MemberVariables "

    ''' <summary>
    ''' Key of the record to update or delete. InsertRecord stores the Guid it generates here, and a
    ''' caller may set Guid text instead, because DeleteRecord and UpdateRecord both use only its
    ''' ToString text.
    ''' </summary>
    Private _LineID As Object = Nothing
    Private _EmployeeID As String = String.Empty
    Private _ProjectID As String = String.Empty
    Private _ActivityID As String = String.Empty
    Private _ExpenseID As String = String.Empty
    ''' <summary>
    ''' DeleteRecord appends the braced Guid to this text, quoted unless the database type is
    ''' MSAccess.
    ''' </summary>
    Private _DelQuery As String = "DELETE FROM EmployeeProjectData WHERE LineID="
    ''' <summary>
    ''' Name of the table inside the DataSet; the fill, the clear and the lookup all use this name
    ''' so they reach the same DataTable.
    ''' </summary>
    Private Const _TableName As String = "EmployeeProjectData"
    Private _GetEmployeeProjectDataQuery As String = "SELECT * FROM EmployeeProjectData"
    ''' <summary>
    ''' Outcome text of the last call, read through ConfirmationMessage. Every return path of
    ''' InsertRecord, UpdateRecord and DeleteRecord sets it, either directly or through
    ''' CheckForDuplicateRecord.
    ''' </summary>
    Private _RtnMessage As String = "Data Saved Successfully"
    ''' <summary>
    ''' Units written on activity rows, kept non-negative by the ControlHours setter.
    ''' </summary>
    Private _AUnits As Double = 0
    ''' <summary>
    ''' Units written on expense rows, kept non-negative by the ControlUnits setter.
    ''' </summary>
    Private _EUnits As Double = 0
    ''' <summary>
    ''' Value written to the IsExpense column: 0 for an activity row and -1 for an expense row.
    ''' InsertRecord and UpdateRecord set it per branch just before writing it.
    ''' </summary>
    Private _IsExpense As Short = 0
    Private _lastUpdated As Date = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

    ''' <summary>
    ''' Shared by the adapter fills and by the direct commands of DeleteRecord and
    ''' GetControlHoursUnits.
    ''' </summary>
    Private _Connection As SqlConnection = Nothing
    ''' <summary>
    ''' Chooses only how DeleteRecord writes the Guid literal; the constructor replaces this
    ''' default.
    ''' </summary>
    Private _DatabaseType As DataBaseType = BQTimeEntry.DataBaseType.MSAccess
    ''' <summary>
    ''' Holds the single table named by _TableName. Reloads clear and refill that same table object,
    ''' so once it exists every reload returns the same DataTable reference.
    ''' </summary>
    Private _ds_EmployeeProjectData As DataSet = Nothing
    Private _dt_EmployeeProjectData As DataTable = Nothing
    ''' <summary>
    ''' Replaced on every reload and by GetEmployeeProjectDataTableSchema; each Update call goes
    ''' through whichever adapter was built last.
    ''' </summary>
    Private _da_EmployeeProjectData As SqlDataAdapter = Nothing
    ''' <summary>
    ''' The adapter is created with only a select command. This builder, attached to it, supplies
    ''' the insert, update and delete commands that Update needs.
    ''' </summary>
    Private _cb_Transaction As SqlCommandBuilder
    Private _TEELDate As String

#End Region

#Region " Propeties "

#Region " Write Only "

    Public WriteOnly Property DatabaseType() As DataBaseType
        Set(ByVal Value As DataBaseType)
            _DatabaseType = Value
        End Set
    End Property

    Public WriteOnly Property TEELDate() As String
        Set(ByVal Value As String)
            _TEELDate = Value
        End Set
    End Property

#End Region

#Region " Read Only "


    Public ReadOnly Property ConfirmationMessage() As String
        Get
            Return _RtnMessage
        End Get
    End Property

    ''' <summary>
    ''' Each read runs the query again, replacing the adapter and builder and refilling the cached
    ''' table, so any unsaved row changes in that table are lost. A caller holding the table from an
    ''' earlier read sees it refilled in place.
    ''' </summary>
    Public ReadOnly Property GetEmployeeProjectData() As DataTable
        Get
            _getEmployeeProjectData()
            Return _dt_EmployeeProjectData
        End Get

    End Property

#End Region

#Region " Read Write "

    Public Property LineID() As Object
        Get
            Return _LineID
        End Get
        Set(ByVal Value As Object)
            _LineID = Value
        End Set
    End Property

    ''' <summary>
    ''' Required together with ProjectID: InsertRecord, UpdateRecord and the duplicate check all
    ''' refuse to run while either one is empty.
    ''' </summary>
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
            _GetEmployeeProjectDataQuery = "SELECT * FROM EmployeeProjectData WHERE EmployeeProjectData.PROJECTID=@ProjectID;"
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, InsertRecord adds an activity row and UpdateRecord points the edited row at
    ''' this activity.
    ''' </summary>
    Public Property ActivityID() As String
        Get
            Return _ActivityID
        End Get
        Set(ByVal Value As String)
            _ActivityID = Value
        End Set
    End Property

    ''' <summary>
    ''' Works like ActivityID but for an expense row. When both are set, InsertRecord adds two rows,
    ''' and UpdateRecord lets the expense values replace the activity ones.
    ''' </summary>
    Public Property ExpenseID() As String
        Get
            Return _ExpenseID
        End Get
        Set(ByVal Value As String)
            _ExpenseID = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps only the magnitude, so -2.5 is stored as 2.5. This value becomes Units on
    ''' activity rows, and GetUnits overwrites it.
    ''' </summary>
    Public Property ControlHours() As Double
        Get
            Return _AUnits
        End Get
        Set(ByVal Value As Double)
            If Value < 0 Then
                _AUnits = -Value
            Else
                _AUnits = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same absolute-value rule for expense Units; for example, -4 is stored as 4.
    ''' </summary>
    Public Property ControlUnits() As Double
        Get
            Return _EUnits
        End Get
        Set(ByVal Value As Double)
            If Value < 0 Then
                _EUnits = -Value
            Else
                _EUnits = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any nonzero stored value reads as True. True is stored as -1, the same value InsertRecord
    ''' writes for expense rows.
    ''' </summary>
    Public Property IsExpense() As Boolean
        Get
            Return (_IsExpense <> 0)
        End Get
        Set(ByVal Value As Boolean)
            _IsExpense = If(Value, -1, 0)
        End Set
    End Property

#End Region

#End Region

#Region " Allocation "

    ' The allocation screen's columns of the row (column name, value): written with the row on insert
    ' and on an allocation update; CheckSecurityAccessToAllEmp's filter narrows the rows read.
    Private _Allocation As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Text that _getEmployeeProjectData places into the load query; when it is empty, only the
    ''' project condition applies.
    ''' </summary>
    Private _Filter As String = ""
    Public Property IsExpGroup As Boolean
    Public Property SortString As String = ""

    ''' <summary>
    ''' Only stores the filter; it takes effect at the next reload, through GetEmployeeProjectData,
    ''' InsertRecord or UpdateRecord. Text starting with WHERE replaces the project condition. Any
    ''' other non-empty text is appended after that condition, so it must continue the WHERE clause,
    ''' for instance with AND.
    ''' </summary>
    Public Sub CheckSecurityAccessToAllEmp(ByVal pFilter As String)
        _Filter = pFilter
    End Sub

    ''' <summary>
    ''' Returns an empty string for a column never set, and also for one set to an empty string,
    ''' because that value is stored as DBNull and its ToString is empty.
    ''' </summary>
    Private Function Alloc(ByVal pColumn As String) As String
        Return If(_Allocation.ContainsKey(pColumn), _Allocation(pColumn).ToString, "")
    End Function

    ''' <summary>
    ''' Empty text becomes DBNull, so the column is written as NULL rather than as an empty string.
    ''' Because ToString is called on pValue, passing Nothing raises an exception here.
    ''' </summary>
    Private Sub SetAlloc(ByVal pColumn As String, ByVal pValue As Object)
        _Allocation(pColumn) = If(pValue.ToString = "", DBNull.Value, pValue)
    End Sub

    ''' <summary>
    ''' Copies every stored pair into the row, and each key must name a column of the table or the
    ''' row indexer throws. Values set on this instance stay in the dictionary and are written again
    ''' by later inserts and allocation updates.
    ''' </summary>
    Private Sub WriteAllocation(ByVal pRow As DataRow)
        For Each kv As KeyValuePair(Of String, Object) In _Allocation
            pRow(kv.Key) = kv.Value
        Next
    End Sub

    ''' <summary>
    ''' Kept as text; an empty value becomes a NULL StartDate, which GetControlHoursUnits treats as
    ''' having no start limit.
    ''' </summary>
    Public Property StartDate() As String
        Get
            Return Alloc("StartDate")
        End Get
        Set(ByVal Value As String)
            SetAlloc("StartDate", Value)
        End Set
    End Property
    ''' <summary>
    ''' An empty value becomes a NULL EndDate, which GetControlHoursUnits treats as having no end
    ''' limit.
    ''' </summary>
    Public Property EndDate() As String
        Get
            Return Alloc("EndDate")
        End Get
        Set(ByVal Value As String)
            SetAlloc("EndDate", Value)
        End Set
    End Property
    Public Property PredecessorTask() As String
        Get
            Return Alloc("PredecessorTask")
        End Get
        Set(ByVal Value As String)
            SetAlloc("PredecessorTask", Value)
        End Set
    End Property
    ''' <summary>
    ''' Stored under the Description column rather than a column named after the property.
    ''' </summary>
    Public Property ItemDescription() As String
        Get
            Return Alloc("Description")
        End Get
        Set(ByVal Value As String)
            SetAlloc("Description", Value)
        End Set
    End Property
    ''' <summary>
    ''' Stored under the TextMemo column.
    ''' </summary>
    Public Property AllocateMemo() As String
        Get
            Return Alloc("TextMemo")
        End Get
        Set(ByVal Value As String)
            SetAlloc("TextMemo", Value)
        End Set
    End Property
    Public Property CreatedOn() As String
        Get
            Return Alloc("CreatedOn")
        End Get
        Set(ByVal Value As String)
            SetAlloc("CreatedOn", Value)
        End Set
    End Property
    ''' <summary>
    ''' Reads back through Val, so a missing or NULL value gives 0 and stored text 12 gives 12;
    ''' Delay and PercentComplete work the same way.
    ''' </summary>
    Public Property Priority() As Integer
        Get
            Return Val(Alloc("Priority"))
        End Get
        Set(ByVal Value As Integer)
            SetAlloc("Priority", Value)
        End Set
    End Property
    Public Property Delay() As Integer
        Get
            Return Val(Alloc("Delay"))
        End Get
        Set(ByVal Value As Integer)
            SetAlloc("Delay", Value)
        End Set
    End Property
    Public Property PercentComplete() As Integer
        Get
            Return Val(Alloc("PercentComplete"))
        End Get
        Set(ByVal Value As Integer)
            SetAlloc("PercentComplete", Value)
        End Set
    End Property
    ''' <summary>An employee group (stored -1) instead of one employee.</summary>
    Public Property IsEmpGroup() As Boolean
        Get
            ' Val of the stored -1 is -1, which is nonzero, so the property reads True; a column
            ' never set reads False.
            Return Val(Alloc("IsEmployeeGroup")) <> 0
        End Get
        Set(ByVal Value As Boolean)
            SetAlloc("IsEmployeeGroup", CShort(If(Value, -1, 0)))
        End Set
    End Property
    ''' <summary>An activity or expense group (stored -1) instead of one item.</summary>
    Public Property IsGroup() As Boolean
        Get
            Return Val(Alloc("IsItemGroup")) <> 0
        End Get
        Set(ByVal Value As Boolean)
            SetAlloc("IsItemGroup", CShort(If(Value, -1, 0)))
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The first load runs while ProjectID is still empty, so the cached table only holds rows with
    ''' an empty PROJECTID until GetEmployeeProjectData is read or a record is inserted or updated.
    ''' </summary>
    Public Sub New(ByVal connection As SqlConnection, ByVal databaseType As DataBaseType)
        Me._Connection = connection
        Me._DatabaseType = databaseType
        ' The DataSet must exist before _getEmployeeProjectData runs, because that method looks up
        ' and fills its table by name.
        _ds_EmployeeProjectData = New DataSet
        Me._dt_EmployeeProjectData = New DataTable
        _getEmployeeProjectData()
        ' This must run after _getEmployeeProjectData, because that method replaces
        ' _da_EmployeeProjectData. The Update calls rely on the command builder attached to the
        ' current adapter to generate their insert and update commands.
        GetEmployeeProjectDataTableSchema()
    End Sub

#End Region

#Region " Methods "

#Region " Private "

    ''' <summary>
    ''' Reloads the rows for the current project and filter into the cached table and returns that
    ''' table. As a side effect, each call leaves a fresh adapter and builder in the fields, and
    ''' later Update calls use them.
    ''' </summary>
    Private Function _getEmployeeProjectData() As DataTable

        ' With _Filter empty, the text is the project select ending in ";". With a filter such as
        ' AND X, it ends "@ProjectID AND X". With WHERE Y, the project condition is dropped and
        ' only Y restricts the rows.
        Me._GetEmployeeProjectDataQuery = If(_Filter.StartsWith("WHERE"), "SELECT * FROM EmployeeProjectData " & _Filter, "SELECT * FROM EmployeeProjectData WHERE EmployeeProjectData.PROJECTID=@ProjectID" & If(_Filter = "", ";", " " & _Filter))

        Me._da_EmployeeProjectData = New SqlDataAdapter(Me._GetEmployeeProjectDataQuery, _Connection)
        ' The project value travels as a parameter rather than inside the SQL text, so its
        ' apostrophes need no escaping.
        Me._da_EmployeeProjectData.SelectCommand.Parameters.AddWithValue("@ProjectID", Me._ProjectID)
        _cb_Transaction = New SqlCommandBuilder(Me._da_EmployeeProjectData)
        ' Clearing first makes Fill load a fresh set of rows instead of adding them beside the
        ' rows of the previous load. Rows added or edited but not yet saved are dropped here as
        ' well.
        If Not Me._ds_EmployeeProjectData.Tables(_TableName) Is Nothing Then Me._ds_EmployeeProjectData.Tables(_TableName).Clear()
        ' Fill opens a closed connection for the query and closes it afterwards, and it leaves an
        ' already open connection open.
        _da_EmployeeProjectData.Fill(Me._ds_EmployeeProjectData, _TableName)
        Me._dt_EmployeeProjectData = Me._ds_EmployeeProjectData.Tables(_TableName)
        Return Me._dt_EmployeeProjectData
    End Function

    ''' <summary>
    ''' Doubling each apostrophe keeps a value inside one SQL string literal: O'Neil becomes
    ''' O''Neil, which the database reads back as O'Neil.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The condition 1=2 is never true, so Fill returns no rows and only adds the table's columns
    ''' to the cached table. The builder then derives its commands from this select of all columns.
    ''' </summary>
    Private Sub GetEmployeeProjectDataTableSchema()
        _da_EmployeeProjectData = New SqlDataAdapter("Select * from EmployeeProjectData where 1=2;", _Connection)
        _da_EmployeeProjectData.Fill(_dt_EmployeeProjectData)
        _cb_Transaction = New SqlCommandBuilder(_da_EmployeeProjectData)
    End Sub

    ''' <summary>
    ''' Returns True when the cached table has no row with the current ProjectID and EmployeeID and
    ''' the given ID. It returns False when such a row exists or when either of those IDs is empty,
    ''' and each False sets _RtnMessage. Only rows brought in by the last reload are searched, so a
    ''' row excluded by _Filter is not seen.
    ''' </summary>
    Private Function CheckForDuplicateRecord(ByVal ID As String) As Boolean
        If _ProjectID.Equals(String.Empty) Or _EmployeeID.Equals(String.Empty) Then
            _RtnMessage = "Please enter all the required fields."
            Return False
        End If

        If _dt_EmployeeProjectData Is Nothing Then _dt_EmployeeProjectData = GetEmployeeProjectData

        ' DataTable.Select compares strings without regard to case by default, so a1 matches a
        ' stored A1.
        If _dt_EmployeeProjectData.Select("ProjectID='" + _ProjectID + "' AND EmployeeID='" + _EmployeeID + "' AND ID='" + ID + "'").Length = 0 Then
            Return True
        Else
            _RtnMessage = "Duplicate records not allowed."
            Return False
        End If
    End Function

#End Region

#Region " Public "

#Region " Overloaded Functions "



#End Region


    ''' <summary>
    ''' Adds up to two rows, one for ActivityID using ControlHours and one for ExpenseID using
    ''' ControlUnits. Each row gets a new Guid LineID and is saved by its own Update call. Any
    ''' exception returns False with an error message.
    ''' </summary>
    Public Function InsertRecord() As Boolean
        Dim StrAct As String = String.Empty
        If Me._ProjectID.Length = 0 Or Me._EmployeeID.Length = 0 Then
            _RtnMessage = "Please enter all the required fields."
            Return False
        End If


        Try
            ' Reloads so the duplicate check and the new row see the project's current rows, and
            ' so the adapter and builder match the loaded table.
            _dt_EmployeeProjectData = _getEmployeeProjectData()

            If Me._ActivityID.Length > 0 Then
                Me._IsExpense = 0
                If CheckForDuplicateRecord(_ActivityID) Then

                    Dim dr_EmployeeProjectData As DataRow = _dt_EmployeeProjectData.NewRow()
                    ' LineID is generated here rather than by the database, so the new key can be
                    ' copied into _LineID right after the row is filled.
                    dr_EmployeeProjectData("LineID") = Guid.NewGuid()
                    dr_EmployeeProjectData("ProjectID") = Me._ProjectID
                    dr_EmployeeProjectData("EmployeeID") = Me._EmployeeID
                    dr_EmployeeProjectData("IsExpense") = Me._IsExpense
                    dr_EmployeeProjectData("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    dr_EmployeeProjectData("Units") = _AUnits
                    dr_EmployeeProjectData("ID") = _ActivityID
                    ' WriteAllocation runs after the fixed columns are set. _LineID ends up
                    ' holding the last saved row's key, which is the expense row when both IDs are
                    ' set.
                    WriteAllocation(dr_EmployeeProjectData) : _LineID = dr_EmployeeProjectData("LineID")
                    _dt_EmployeeProjectData.Rows.Add(dr_EmployeeProjectData)
                    ' Update sends only rows in the Added or Modified state; the reload removed
                    ' earlier pending changes, so this call inserts just the new row.
                    _da_EmployeeProjectData.Update(_dt_EmployeeProjectData)
                    StrAct = "3"
                Else
                    StrAct = "1"
                End If
            End If
            If Me._ExpenseID.Length > 0 Then
                _IsExpense = -1
                If CheckForDuplicateRecord(_ExpenseID) Then
                    Dim dr_EmployeeProjectData As DataRow = _dt_EmployeeProjectData.NewRow()
                    dr_EmployeeProjectData("LineID") = Guid.NewGuid()
                    dr_EmployeeProjectData("ProjectID") = Me._ProjectID
                    dr_EmployeeProjectData("EmployeeID") = Me._EmployeeID
                    dr_EmployeeProjectData("IsExpense") = Me._IsExpense
                    dr_EmployeeProjectData("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                    dr_EmployeeProjectData("Units") = _EUnits
                    dr_EmployeeProjectData("ID") = _ExpenseID
                    WriteAllocation(dr_EmployeeProjectData) : _LineID = dr_EmployeeProjectData("LineID")
                    _dt_EmployeeProjectData.Rows.Add(dr_EmployeeProjectData)
                    ' The activity row was accepted by the previous Update, so this call inserts
                    ' only the expense row.
                    _da_EmployeeProjectData.Update(_dt_EmployeeProjectData)
                    StrAct = "3"
                Else
                    StrAct = StrAct & "2"
                End If
            End If
            ' StrAct is "1" for a duplicate activity, gets "2" appended for a duplicate expense,
            ' and becomes "3" after any saved row, replacing what was there. So 1, 2 or 12 fail as
            ' duplicates, and empty means neither ID was set. Any other value, such as 32 from a
            ' saved activity followed by a duplicate expense, reports success.
            If StrAct = "1" Or StrAct = "2" Or StrAct = "12" Then
                _RtnMessage = "Some of the entries were not successfully saved as they would create duplicate entries."
                Return False
            ElseIf StrAct = "" Then
                _RtnMessage = "Incomplete entry."
                Return False
            Else
                _RtnMessage = "Data saved successfully."
                Return True
            End If
        Catch Ex As Exception
            ' This path is reached for a failure in the expense save even after the activity row
            ' was already written; that earlier row stays in the database.
            _RtnMessage = "An error occurred while saving an entry."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by LineID with a direct command rather than through the adapter, so the cached table
    ''' keeps the row until the next reload. A LineID whose text is not a Guid fails before any
    ''' database call.
    ''' </summary>
    Public Function DeleteRecord() As Boolean
        Dim lineGuid As Guid
        ' This runs before the Try, so _LineID must be set: ToString on Nothing throws to the
        ' caller.
        If Not Guid.TryParse(Me._LineID.ToString, lineGuid) Then
            Me._RtnMessage = "An error occurred while deleting an entry."
            Return False
        End If
        Dim delQuery As String = Me._DelQuery
        ' For example, for MSAccess the text ends LineID={guid}, and for other types it ends
        ' LineID='{guid}', with the Guid in the hyphenated lower-case form that ToString produces.
        If Me._DatabaseType = BQTimeEntry.DataBaseType.MSAccess Then
            delQuery += "{" + lineGuid.ToString + "}"
        Else
            delQuery += "'{" + lineGuid.ToString + "}'"
        End If
        Try
            Dim comm As New SqlCommand(delQuery, Me._Connection)
            ' ExecuteNonQuery needs _Connection already open, unlike the adapter fills; a closed
            ' connection throws and the Catch handles it. Success is reported even when no row
            ' matched.
            comm.ExecuteNonQuery()
            Me._RtnMessage = "Data deleted successfully."
            Return True
        Catch ex As Exception
            Me._RtnMessage = "An error occurred while deleting an entry."
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Edits the cached row whose LineID matches and saves it through the adapter; pAllocation
    ''' decides whether the allocation values stored on this instance are written too. The method
    ''' returns True after a successful Update even when no row matched or neither ID was set, and
    ''' those cases leave the required-fields message.
    ''' </summary>
    Public Function UpdateRecord(Optional ByVal pAllocation As Boolean = False) As Boolean
        Dim Ins As Boolean = False
        Dim StrAct As String = String.Empty
        If _ProjectID.Equals(String.Empty) Or _EmployeeID.Equals(String.Empty) Then
            _RtnMessage = "Please enter all the required fields."
            Return False
        End If
        Try
            ' Reloads so the row lookup, the duplicate checks and the adapter all work on current
            ' data.
            _dt_EmployeeProjectData = _getEmployeeProjectData()
        Catch Ex As Exception
            _RtnMessage = "An error occurred while updating an entry."
            Return False
        End Try
        Dim dr() As DataRow = Nothing
        ' Only the first match, dr(0), is edited.
        dr = _dt_EmployeeProjectData.Select("LineID='" + _LineID.ToString + "'")
        If dr.Length > 0 Then
            ' BeginEdit holds the changes, so CancelEdit can undo all of them if the activity
            ' turns out to belong to another row.
            dr(0).BeginEdit()
            If (_ActivityID.Trim.Length > 0) Then
                ' True means no row of this employee and project has this activity yet, so the
                ' edited row is moved to it.
                If CheckForDuplicateRecord(_ActivityID) Then
                    _IsExpense = 0
                    dr(0)("ProjectID") = Me._ProjectID
                    dr(0)("EmployeeID") = Me._EmployeeID
                    dr(0)("ID") = Me._ActivityID
                    dr(0)("IsExpense") = Me._IsExpense
                    dr(0)("Units") = _AUnits
                    Ins = True
                Else
                    ' A row with this activity exists. If it is not the edited row (the IDs
                    ' differ, ignoring case), the edit is undone and False is returned with the
                    ' duplicate message already set.
                    If String.Compare(dr(0)("ID").ToString, _ActivityID, True) <> 0 Then
                        dr(0).CancelEdit()
                        Return False
                    End If
                    ' The activity already belongs to this row, so only its Units change.
                    dr(0)("Units") = _AUnits
                    Ins = True
                End If
            End If
            If (_ExpenseID.Trim.Length > 0) Then
                ' Runs after the activity branch, so when both IDs are set these values replace
                ' the activity ID, flag and Units written above.
                If CheckForDuplicateRecord(_ExpenseID) Then
                    _IsExpense = -1
                    dr(0)("ProjectID") = Me._ProjectID
                    dr(0)("EmployeeID") = Me._EmployeeID
                    dr(0)("ID") = Me._ExpenseID
                    dr(0)("IsExpense") = Me._IsExpense
                    dr(0)("Units") = _EUnits
                    Ins = True
                Else
                    ' Unlike the activity branch, this branch does not check which row holds the
                    ' expense; only Units change on the edited row.
                    dr(0)("Units") = _EUnits
                    Ins = True
                End If
            End If
            ' Without pAllocation, the stored allocation columns of the row are left as they were.
            If pAllocation Then WriteAllocation(dr(0))
            ' LastUpdated is stamped in UTC on every edit, as InsertRecord does for new rows.
            dr(0)("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            dr(0).EndEdit()
        End If
        Try
            ' Runs even when no row was found; with nothing changed, Update sends no commands.
            _da_EmployeeProjectData.Update(_dt_EmployeeProjectData)
            If Ins Then
                _RtnMessage = " Data Updated successfully."
            Else
                _RtnMessage = "Please enter all the required fields."
            End If

            Return True
        Catch Ex As Exception
            _RtnMessage = "An error occurred while updating an entry."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the cache as last loaded, without reloading. When a row for the current ProjectID,
    ''' EmployeeID and this ID exists, its Units are returned and copied into both ControlHours and
    ''' ControlUnits; otherwise the method returns 0. CheckForDuplicateRecord also gives False when
    ''' ProjectID or EmployeeID is empty; Select then finds nothing and drTemp(0) throws to the
    ''' caller.
    ''' </summary>
    Public Function GetUnits(ByVal ID As String) As Double
        If Not CheckForDuplicateRecord(ID) Then
            Dim drTemp As DataRow()
            drTemp = _dt_EmployeeProjectData.Select("ProjectID='" + _ProjectID + "' AND EmployeeID='" + _EmployeeID + "' AND ID='" + ID + "'")
            _EUnits = CDbl(drTemp(0)("Units"))
            _AUnits = CDbl(drTemp(0)("Units"))
            GetUnits = CDbl(drTemp(0)("Units"))
        End If
    End Function
#Region "Added"
    ''' <summary>
    ''' Finds the Units budget that applies to one employee, project and item on pDate, and how much
    ''' of it is already logged. IsExpense 0 means activities summed from TimeEntry.aHours, and -1
    ''' means expenses summed from ExpenseLog.ELUnits. Four lookups run in order, and the first with
    ''' a positive sum sets the outputs and exits. When none matches, ControlHoursUnitsPresent is
    ''' False, and any exception is swallowed with the outputs left as they were.
    ''' </summary>
    Public Sub GetControlHoursUnits(ByVal strProjectID As String, ByVal strEmpVendID As String, ByVal strID As String, ByVal IsExpense As Integer, ByRef HoursUnitsAlreadyLogged As Double, ByRef ControlHoursUnits As Double, ByRef ControlHoursUnitsPresent As Boolean, ByVal strTEELID As String, ByVal pDate As String)
        Dim strSQL As String
        Dim sVal As String
        Dim StartDate As String
        Dim EndDate As String
        Dim ControlHoursUnitsExist As DataTable
        Dim strAGID As String
        Dim strXGAID As String
        Dim strEGID As String
        Try
            ' An empty pDate becomes today's date as text, which CDate later parses back in the
            ' same culture.
            If pDate = "" Then pDate = Today.ToString
            ' Each ID is trimmed and has its apostrophes doubled before it is placed between
            ' quotes in the SQL text.
            strProjectID = EscapeSqlText(strProjectID.Trim)
            strEmpVendID = EscapeSqlText(strEmpVendID.Trim)
            strID = EscapeSqlText(strID.Trim)
            ' Parsing and reformatting the entry ID requires Guid text. Invalid text throws, and
            ' the empty Catch then ends the whole sub.
            If strTEELID <> "" Then strTEELID = Guid.Parse(strTEELID.Trim).ToString
            ' Lookup one reads rows for this exact employee and item that are active on pDate. A
            ' row is active when its StartDate is on or before pDate and its EndDate on or after
            ' it, and NULL means no limit on that side.
            strSQL = "SELECT SUM(Units) as Hours, Min(StartDate) as mStartDate, Max(EndDate) as mEndDate FROM EmployeeProjectData "
            strSQL = strSQL & "WHERE ((IsExpense=" & IsExpense & ") AND (ProjectID='" & strProjectID.Trim & "') "
            ' gs_DataProvider equal to SQL gives quoted date literals. Any other value gives
            ' Access-style #date# literals and, further down, {guid {...}} Guid literals.
            If gs_DataProvider = "SQL" Then
                strSQL = strSQL & "AND (StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR StartDate IS NULL) "
                strSQL = strSQL & "AND (EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EndDate IS NULL) "
            Else
                strSQL = strSQL & "AND (StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR StartDate IS NULL) "
                strSQL = strSQL & "AND (EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EndDate IS NULL) "
            End If
            strSQL = strSQL & "AND (EmployeeID='" & strEmpVendID.Trim & "') AND (ID='" & strID.Trim & "')) "
            ' There is no GROUP BY, so the whole match is one aggregate row, and HAVING drops it
            ' when the sum is NULL or not above 0. A row count above 0 therefore means a positive
            ' budget was found.
            strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            ' The Nothing check treats a missing table the same as no match.
            ControlHoursUnitsExist = gf_GetDataTable(strSQL, _Connection)
            If (ControlHoursUnitsExist IsNot Nothing) AndAlso (ControlHoursUnitsExist.Rows.Count > 0) Then
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("Hours")) Then
                    sVal = ControlHoursUnitsExist.Rows(0).Item("Hours")
                Else
                    sVal = "0"
                End If
                ' MIN and MAX skip NULLs, so these fallback dates apply only when every matched
                ' row lacks a start or an end date; they then bound the window for logged amounts.
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mStartDate")) Then
                    StartDate = ControlHoursUnitsExist.Rows(0).Item("mStartDate")
                Else
                    StartDate = "01/01/1990"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mEndDate")) Then
                    EndDate = ControlHoursUnitsExist.Rows(0).Item("mEndDate")
                Else
                    EndDate = "01/01/2090"
                End If
                ' Worked example: rows of 40 and 10 Units, running 1 Jan to 31 Mar and 1 Feb to 30
                ' Apr, with pDate in February, give a budget of 50 and a logged window of 1 Jan to
                ' 30 Apr.
                If CDbl(sVal) > 0 Then
                    ControlHoursUnitsPresent = True
                    ControlHoursUnits = CDbl(sVal)
                    If IsExpense = 0 Then
                        strSQL = "SELECT SUM(TimeEntry.aHours) FROM TimeEntry "
                        strSQL = strSQL & "WHERE ((ProjectID='" & strProjectID.Trim & "') AND (EmployeeID='" & strEmpVendID.Trim & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (TEDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (TEDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (TEDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (TEDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        strSQL = strSQL & "AND ActivityID='" & strID.Trim & "' "
                        ' Leaving out the entry identified by strTEELID makes the total cover only
                        ' the other entries.
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND TEID <> '{" & strTEELID.Trim & "}' "
                            Else
                                strSQL = strSQL & "AND TEID <> {guid {" & strTEELID.Trim & "}} "
                            End If
                        End If
                        strSQL = strSQL & ");"
                    ElseIf IsExpense = -1 Then
                        strSQL = "SELECT SUM(ExpenseLog.ELUnits) FROM ExpenseLog "
                        strSQL = strSQL & "WHERE (ProjectID='" & strProjectID.Trim & "' "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (ELDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (ELDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (ELDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (ELDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND EmployeeID='" & strEmpVendID.Trim & "' AND ExpID='" & strID.Trim & "' "
                            If strTEELID <> "" Then
                                strSQL = strSQL & "AND ELID <> '{" & strTEELID.Trim & "}' "
                            End If
                            strSQL = strSQL & ");"
                        Else
                            strSQL = strSQL & "AND EmployeeID='" & strEmpVendID.Trim & "' AND ExpID='" & strID.Trim & "' "
                            If strTEELID <> "" Then
                                strSQL = strSQL & "AND ELID <> {guid {" & strTEELID.Trim & "}} "
                            End If
                            strSQL = strSQL & ");"
                        End If
                    End If
                    ' Empty text from the scalar query is taken as nothing logged, giving 0.
                    sVal = gf_ExecuteQueryScalar(strSQL, _Connection, True)
                    If sVal <> "" Then
                        HoursUnitsAlreadyLogged = CDbl(sVal)
                    Else
                        HoursUnitsAlreadyLogged = 0
                    End If
                    Exit Sub
                End If
            End If
            ' Lookup two reads the employee's own rows whose ID is an activity or expense group
            ' containing the item, marked IsEmployeeGroup = 0 and IsItemGroup nonzero. Here and in
            ' the later lookups, any nonzero IsExpense takes the expense branch.
            If IsExpense = 0 Then
                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                ' When several group rows match, Units are summed over all of them, but MAX(ID)
                ' keeps only the highest group ID for the logged-amount query.
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON EmployeeProjectData.ID = ActivityGroupDetail.AGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeProjectData.EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ActivityGroupDetail.ActivityID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            Else
                strSQL = "SELECT Sum(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.ID) AS AGXGID FROM EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON EmployeeProjectData.ID = ExpenseGroupDetail.XGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ExpenseGroupDetail.ExpID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            End If
            ControlHoursUnitsExist = Nothing
            ControlHoursUnitsExist = gf_GetDataTable(strSQL, _Connection)
            If (ControlHoursUnitsExist IsNot Nothing) AndAlso (ControlHoursUnitsExist.Rows.Count > 0) Then
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("Hours")) Then
                    sVal = ControlHoursUnitsExist.Rows(0).Item("Hours")
                Else
                    sVal = "0"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mStartDate")) Then
                    StartDate = ControlHoursUnitsExist.Rows(0).Item("mStartDate")
                Else
                    StartDate = "01/01/1990"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mEndDate")) Then
                    EndDate = ControlHoursUnitsExist.Rows(0).Item("mEndDate")
                Else
                    EndDate = "01/01/2090"
                End If
                If CDbl(sVal) > 0 Then
                    ControlHoursUnitsPresent = True
                    ControlHoursUnits = CDbl(sVal)
                    If IsExpense = 0 Then
                        ' Logged amounts here cover every activity in group AGXGID for this
                        ' employee and project, not only strID.
                        strAGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("AGXGID") & "")
                        strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                        strSQL = strSQL & "FROM TimeEntry INNER JOIN ActivityGroupDetail ON TimeEntry.ActivityID = ActivityGroupDetail.ActivityID "
                        strSQL = strSQL & "WHERE (ActivityGroupDetail.AGID='" & strAGID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (TimeEntry.ProjectID='" & strProjectID.Trim & "') AND (TimeEntry.EmployeeID='" & strEmpVendID.Trim & "');"
                    ElseIf IsExpense = -1 Then
                        ' The same rule applies to expenses: every expense in group AGXGID counts,
                        ' not only strID.
                        strXGAID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("AGXGID") & "")
                        strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                        strSQL = strSQL & "FROM ExpenseLog INNER JOIN ExpenseGroupDetail ON ExpenseLog.ExpID = ExpenseGroupDetail.ExpID "
                        strSQL = strSQL & "WHERE ((ExpenseGroupDetail.XGID='" & strXGAID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & strProjectID.Trim & "') AND (ExpenseLog.EmployeeID='" & strEmpVendID.Trim & "'));"
                    End If
                    sVal = gf_ExecuteQueryScalar(strSQL, _Connection, True)
                    If sVal <> "" Then
                        HoursUnitsAlreadyLogged = CDbl(sVal)
                    Else
                        HoursUnitsAlreadyLogged = 0
                    End If
                    Exit Sub
                End If
            End If
            ' Lookup three reads rows whose EmployeeID is an employee group that includes this
            ' employee, with IsEmployeeGroup nonzero and IsItemGroup 0, for the single item strID.
            If IsExpense = 0 Then
                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID FROM EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup = 0) AND (EmployeeProjectData.ID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            Else
                strSQL = "SELECT Sum(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID FROM EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup = 0) AND (EmployeeProjectData.ID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            End If
            ControlHoursUnitsExist = Nothing
            ControlHoursUnitsExist = gf_GetDataTable(strSQL, _Connection)
            If (ControlHoursUnitsExist IsNot Nothing) AndAlso (ControlHoursUnitsExist.Rows.Count > 0) Then
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("Hours")) Then
                    sVal = ControlHoursUnitsExist.Rows(0).Item("Hours")
                Else
                    sVal = "0"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mStartDate")) Then
                    StartDate = ControlHoursUnitsExist.Rows(0).Item("mStartDate")
                Else
                    StartDate = "01/01/1990"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mEndDate")) Then
                    EndDate = ControlHoursUnitsExist.Rows(0).Item("mEndDate")
                Else
                    EndDate = "01/01/2090"
                End If
                If CDbl(sVal) > 0 Then
                    ControlHoursUnitsPresent = True
                    ControlHoursUnits = CDbl(sVal)
                    If IsExpense = 0 Then
                        ' Logged amounts here cover every member of group EGID on this project and
                        ' item, not only this employee.
                        strEGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("EGID") & "")
                        strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                        strSQL = strSQL & "FROM TimeEntry INNER JOIN EmployeeGroupDetail ON TimeEntry.EmployeeID = EmployeeGroupDetail.EmployeeID "
                        strSQL = strSQL & "WHERE (EmployeeGroupDetail.EGID='" & strEGID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (TimeEntry.ProjectID='" & strProjectID.Trim & "') AND (TimeEntry.ActivityID='" & strID.Trim & "');"
                    ElseIf IsExpense = -1 Then
                        strEGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("EGID") & "")
                        strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                        strSQL = strSQL & "FROM ExpenseLog INNER JOIN EmployeeGroupDetail ON ExpenseLog.EmployeeID = EmployeeGroupDetail.EmployeeID "
                        strSQL = strSQL & "WHERE ((EmployeeGroupDetail.EGID='" & strEGID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & strProjectID.Trim & "') AND (ExpenseLog.ExpID ='" & strID.Trim & "'));"
                    End If
                    sVal = gf_ExecuteQueryScalar(strSQL, _Connection, True)
                    If sVal <> "" Then
                        HoursUnitsAlreadyLogged = CDbl(sVal)
                    Else
                        HoursUnitsAlreadyLogged = 0
                    End If
                    Exit Sub
                End If
            End If
            ' Lookup four reads rows naming both an employee group containing this employee and an
            ' item group containing the item.
            If IsExpense = 0 Then
                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM (EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID) "
                strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON EmployeeProjectData.ID = ActivityGroupDetail.AGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= 0) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup <> 0) AND (EmployeeProjectData.IsItemGroup <> 0) AND (ActivityGroupDetail.ActivityID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            Else
                strSQL = "SELECT SUM(EmployeeProjectData.Units) as Hours, Min(EmployeeProjectData.StartDate) as mStartDate, "
                strSQL = strSQL & "Max(EmployeeProjectData.EndDate) as mEndDate, MAX(EmployeeProjectData.EmployeeID) as EGID, MAX(EmployeeProjectData.ID) AS AGXGID FROM (EmployeeProjectData "
                strSQL = strSQL & "INNER JOIN EmployeeGroupDetail ON EmployeeProjectData.EmployeeID = EmployeeGroupDetail.EGID) "
                strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON EmployeeProjectData.ID = ExpenseGroupDetail.XGID "
                strSQL = strSQL & "WHERE ((EmployeeProjectData.IsExpense= -1) AND (EmployeeProjectData.ProjectID='" & strProjectID.Trim & "') "
                strSQL = strSQL & "AND (EmployeeGroupDetail.EmployeeID='" & strEmpVendID.Trim & "') "
                If gs_DataProvider = "SQL" Then
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= '" & MakeUSDATE(CDate(pDate)) & "' OR EmployeeProjectData.EndDate IS NULL) "
                Else
                    strSQL = strSQL & "AND (EmployeeProjectData.StartDate <= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.StartDate IS NULL) "
                    strSQL = strSQL & "AND (EmployeeProjectData.EndDate >= #" & MakeUSDATE(CDate(pDate)) & "# OR EmployeeProjectData.EndDate IS NULL) "
                End If
                ' The expense variant requires both flags to equal -1 exactly, which is what the
                ' IsEmpGroup and IsGroup setters store, while the activity variant accepts any
                ' nonzero value.
                strSQL = strSQL & "AND (EmployeeProjectData.IsEmployeeGroup = -1) AND (EmployeeProjectData.IsItemGroup = -1) AND (ExpenseGroupDetail.ExpID = '" & strID.Trim & "')) "
                strSQL = strSQL & "HAVING (Sum(Units) > 0);"
            End If
            ControlHoursUnitsExist = Nothing
            ControlHoursUnitsExist = gf_GetDataTable(strSQL, _Connection)
            If (ControlHoursUnitsExist IsNot Nothing) AndAlso (ControlHoursUnitsExist.Rows.Count > 0) Then
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("Hours")) Then
                    sVal = ControlHoursUnitsExist.Rows(0).Item("Hours")
                Else
                    sVal = "0"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mStartDate")) Then
                    StartDate = ControlHoursUnitsExist.Rows(0).Item("mStartDate")
                Else
                    StartDate = "01/01/1990"
                End If
                If Not IsDBNull(ControlHoursUnitsExist.Rows(0).Item("mEndDate")) Then
                    EndDate = ControlHoursUnitsExist.Rows(0).Item("mEndDate")
                Else
                    EndDate = "01/01/2090"
                End If
                If CDbl(sVal) > 0 Then
                    ControlHoursUnitsPresent = True
                    ControlHoursUnits = CDbl(sVal)
                    If IsExpense = 0 Then
                        ' Logged amounts here cover every employee of EGID on every activity of
                        ' AGXGID within this project.
                        strEGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("EGID") & "")
                        strAGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("AGXGID") & "")
                        strSQL = "SELECT Sum(TimeEntry.aHours) AS SumHours "
                        strSQL = strSQL & "FROM (TimeEntry INNER JOIN EmployeeGroupDetail ON TimeEntry.EmployeeID = EmployeeGroupDetail.EmployeeID) "
                        strSQL = strSQL & "INNER JOIN ActivityGroupDetail ON TimeEntry.ActivityID = ActivityGroupDetail.ActivityID "
                        strSQL = strSQL & "WHERE (EmployeeGroupDetail.EGID='" & strEGID & "') "
                        strSQL = strSQL & "AND (ActivityGroupDetail.AGID='" & strAGID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (TimeEntry.TEDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (TimeEntry.TEDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (TimeEntry.TEID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (TimeEntry.TEID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (TimeEntry.ProjectID='" & strProjectID.Trim & "');"
                    ElseIf IsExpense = -1 Then
                        strEGID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("EGID") & "")
                        strXGAID = EscapeSqlText(ControlHoursUnitsExist.Rows(0).Item("AGXGID") & "")
                        strSQL = "SELECT Sum(ExpenseLog.ELUnits) AS SumUnits "
                        strSQL = strSQL & "FROM (ExpenseLog INNER JOIN EmployeeGroupDetail ON ExpenseLog.EmployeeID = EmployeeGroupDetail.EmployeeID) "
                        strSQL = strSQL & "INNER JOIN ExpenseGroupDetail ON ExpenseLog.ExpID = ExpenseGroupDetail.ExpID "
                        strSQL = strSQL & "WHERE ((EmployeeGroupDetail.EGID='" & strEGID & "') "
                        strSQL = strSQL & "AND ((ExpenseGroupDetail.XGID='" & strXGAID & "') "
                        If gs_DataProvider = "SQL" Then
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= '" & MakeUSDATE(CDate(StartDate)) & "') "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= '" & MakeUSDATE(CDate(EndDate)) & "') "
                        Else
                            strSQL = strSQL & "AND (ExpenseLog.ELDate >= #" & MakeUSDATE(CDate(StartDate)) & "#) "
                            strSQL = strSQL & "AND (ExpenseLog.ELDate <= #" & MakeUSDATE(CDate(EndDate)) & "#) "
                        End If
                        If strTEELID <> "" Then
                            If gs_DataProvider = "SQL" Then
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> '{" & strTEELID.Trim & "}') "
                            Else
                                strSQL = strSQL & "AND (ExpenseLog.ELID <> {guid {" & strTEELID.Trim & "}}) "
                            End If
                        End If
                        strSQL = strSQL & "AND (ExpenseLog.ProjectID='" & strProjectID.Trim & "'));"
                    End If
                    sVal = gf_ExecuteQueryScalar(strSQL, _Connection, True)
                    If sVal <> "" Then
                        HoursUnitsAlreadyLogged = CDbl(sVal)
                    Else
                        HoursUnitsAlreadyLogged = 0
                    End If
                    Exit Sub
                End If
            End If
            ' Reached only when all four lookups found no positive budget; the other ByRef outputs
            ' are left as passed in.
            ControlHoursUnitsPresent = False
        Catch ex As Exception

        End Try
    End Sub
#End Region


#End Region

#End Region

End Class
End Namespace
