Imports WebSuite.BQENUMS
Imports WebSuite.BBALL
Imports System.Web
Imports System.Data
Imports BQTimeLock.DAL
Imports System.Data.OleDb
Imports WebSuite.MiscTools

Namespace AJAXEngine
#Region "Class GetDataTables"
''' <summary>
''' Builds the SQL for the lookup lists that pages fill (employees, vendors, clients, projects,
''' activities, expenses, combined items, accounts and depositors) and returns each list as a
''' DataTable read through gf_GetDataTable on the held connection. Callers set the context
''' properties first (user, current project, database type, security, control and filter switches)
''' and then call GetDataTable, which copies its arguments into fields and dispatches to one private
''' Get method per list. Each Get method picks the Access or SQL Server form of a query, narrows it
''' with employee-control, project-control, budget or saved-filter clauses, and appends ORDER BY.
''' The text passes between these steps in the shared _ssql field, and most rows carry one ID column
''' whose parts are joined by " |. ".
''' </summary>
Public Class GetDataTables
    ''' <summary>
    ''' Connection that every list query and every scalar lookup runs on, set by either constructor
    ''' or by the Connection property. The class only passes it on to gf_GetDataTable,
    ''' gf_ExecuteQueryScalar and gf_GetSettings and never opens or closes it itself, so the caller
    ''' decides its lifetime.
    ''' </summary>
    Private _Connection As OleDbConnection = Nothing
    ''' <summary>
    ''' Project the lists are built for, stored by the CurrentProjectID setter with its quotes
    ''' doubled. An empty value skips the budget lookups and turns off project-control narrowing,
    ''' because each of those steps tests for a non-empty project before using it.
    ''' </summary>
    Private _CurrentProjectID As String = String.Empty
    ''' <summary>
    ''' User whose EmployeeControl links, manager rights and saved filter settings shape the lists.
    ''' GetEmpVenData and GetProjects compare it upper-cased with "SUPERVISOR", and that user
    ''' bypasses the manager narrowing there; GetControlProject reads the session's user instead.
    ''' </summary>
    Private _CurrentUserLoggedIn As String = String.Empty
    ''' <summary>
    ''' Separator that the queries write between the parts of each ID column, exposed read-only so
    ''' callers can split rows on it. The query strings spell ' |. ' out themselves, so changing
    ''' this field would not change the SQL text.
    ''' </summary>
    Private _DelimiterCharacter As String = " |. "
    ''' <summary>
    ''' When True and GetAllEmployeeData is False, the "E", "V" and "EV" lists shrink to the
    ''' logged-in user plus the employees whose EmpManager is that user.
    ''' </summary>
    Private _EmployeeManagerSecurity As Boolean = False
    ''' <summary>
    ''' Turns on project-manager narrowing: in the "EV" list and in GetProjects a non-supervisor is
    ''' limited to rows tied to the projects they manage when working on another employee's entries
    ''' or a project they do not manage.
    ''' </summary>
    Private _ProjectManagerSecurity As Boolean = False
    'Employee Class
    Private _Classification As String = ""
    ''' <summary>
    ''' Bill rate, cost rate, memo, title, classification and EFS amount are held for callers
    ''' through their properties; no query in this class reads them.
    ''' </summary>
    Private _BillRate As Double = 0
    Private _CostRate As Double = 0
    Private _Memo As String = ""
    Private _EmployeeTitle As String = ""
    Private _EFSAmount As Double = 0
    'Items Classes
    'Expense Class
    Private _ExpPurchaseTaxRate As Double = 0
    ''' <summary>
    ''' Tax, minimum-hours, markup, reimbursable, billable, account and currency values are likewise
    ''' only stored and returned; GetItems reads tax rates, cost and markup straight from the
    ''' Activity and Expense tables instead.
    ''' </summary>
    Private _Tax1 As Double = 0
    Private _Tax2 As Double = 0
    Private _Tax3 As Double = 0
    Private _MinHours As Double = 0
    Private _MarkUp As Double = 0
    Private _Reimbursable As Integer = 0
    Private _Billable As Integer = 0
    Private _IncomeAccountID As String = ""
    Private _ExpenseAccountID As String = ""
    Private _CurrencyID As String = ""
    Private _CurrentMultiplier As String = ""
    Private _CurrencySymbol As String = ""


    'Field Names
    Private _FieldNames As String = String.Empty
    ''' <summary>
    ''' Last list read from gf_GetSettings for a saved filter key. Its text is pasted inside IN ( )
    ''' unchanged, so it has to be a list the database accepts there, such as 'A1','A2'; an empty
    ''' result adds no clause.
    ''' </summary>
    Private _FilterList As String = String.Empty
    'Filters On /Off
    Private _FiltersONOFF As Boolean = False
    'Retrieve all of the employees regardless of active / inactive emp manager
    Private _GetAllEmployeeData As Boolean = False
    'Maximium records to be returned
    Private _MaximumRecords As Integer = 10000
    'Filter on the project control table
    Private _ProjectControl As Boolean = False
    ''' <summary>
    ''' Second narrowing used only while employee control is on: with _ProjectControl also True and
    ''' the project having rows of the matching ControlType, the expense and activity lists keep
    ''' only entries linked both to the user in EmployeeControl and to the project in
    ''' ProjectControl.
    ''' </summary>
    Private _ProjectControlOnEmployeeControl As Boolean = False
    ''' <summary>
    ''' True, the default, builds lists from the master tables, narrowed by project control, budgets
    ''' or saved filters. False joins EmployeeControl so only entries linked to the logged-in user
    ''' appear, and GenerateQueryForProject then limits projects to that user's ControlType 1 rows.
    ''' </summary>
    Private _SkipEmployeeControl As Boolean = True
    ''' <summary>
    ''' Read only by GetControlProject: when False, a non-supervisor's project list is limited to
    ''' projects whose EmployeeID is that user.
    ''' </summary>
    Private _RestrictToManager As Boolean = True
    'Active / Inactive, All
    Private _Status As BQWS_Status = BQWS_Status.Active
    ''' <summary>
    ''' Start and stop times are stored for callers through StartTime and StopTime and no query here
    ''' reads them.
    ''' </summary>
    Private _sstartTime As String
    Private _sstopTime As String
    ''' <summary>
    ''' When True, the "E" employee list also includes rows whose VendorType is non-zero or null,
    ''' whatever their status or IsSub value.
    ''' </summary>
    Private _showConsultants As Boolean = False
    'Database Type
    Private _DataBaseType As BQWS_DataBaseType = BQWS_DataBaseType.MSAccess

#Region "Public Properties"
    ''' <summary>
    ''' Leaves the database type at its MSAccess default, so SQL Server callers must use the other
    ''' overload or set DataBaseType before asking for any list.
    ''' </summary>
    Public Sub New(ByVal Connection As OleDbConnection)
        _Connection = Connection
    End Sub

    ''' <summary>
    ''' Sets connection and dialect together; the dialect chooses between Access syntax (&amp; or
    ''' iif, one-argument isnull, IIf) and SQL Server syntax (+, two-argument isnull, CASE, CAST) in
    ''' every Get method.
    ''' </summary>
    Public Sub New(ByVal Connection As OleDbConnection, ByVal DataBaseType As BQWS_DataBaseType)
        _Connection = Connection
        _DataBaseType = DataBaseType
    End Sub

    ''' <summary>
    ''' Only MSAccess and SQL have query branches in the Get methods; the Shared helpers receive it
    ''' as a Boolean that is True for MSAccess, so they treat every other value as SQL Server.
    ''' </summary>
    Public WriteOnly Property DataBaseType() As BQWS_DataBaseType
        Set(ByVal value As BQWS_DataBaseType)
            _DataBaseType = value
        End Set
    End Property

    ''' <summary>
    ''' When True, the project's ProjectControl rows restrict the lists: employees to ControlType 1
    ''' rows (only when GetAllEmployeeData is True), activities to ControlType 2 rows, expenses to
    ''' ControlType 3 rows, and projects to those open to the current employee.
    ''' </summary>
    Public Property ProjectControl() As Boolean
        Get
            Return _ProjectControl
        End Get
        Set(ByVal value As Boolean)
            _ProjectControl = value
        End Set
    End Property

    Public Property SkipEmployeeControl() As Boolean
        Get
            Return _SkipEmployeeControl
        End Get
        Set(ByVal value As Boolean)
            _SkipEmployeeControl = value
        End Set
    End Property

    Public Property RestrictToManager() As Boolean
        Get
            Return _RestrictToManager
        End Get
        Set(ByVal value As Boolean)
            _RestrictToManager = value
        End Set
    End Property

    Public Property ProjectControlOnEmployeeControl() As Boolean
        Get
            Return _ProjectControlOnEmployeeControl
        End Get
        Set(ByVal value As Boolean)
            _ProjectControlOnEmployeeControl = value
        End Set
    End Property

    ''' <summary>
    ''' Employee the project list is being chosen for, who may differ from the logged-in user.
    ''' GetProjects compares the two to decide manager narrowing and matches this ID against
    ''' ProjectControl.ControlID, doubling its quotes at that point.
    ''' </summary>
    Private _CurrentEmployeeID As String = String.Empty
    Public WriteOnly Property CurrentEmployeeID() As String
        Set(ByVal value As String)
            _CurrentEmployeeID = value
        End Set
    End Property

    ''' <summary>
    ''' Calling page copied from GetDataTable; it is kept as a string while the CallingPage property
    ''' exposes it as the enum, relying on VB's implicit conversions in both directions.
    ''' </summary>
    Public _CallingPage As String = String.Empty
    ''' <summary>
    ''' Compared with the exact text "True" in GenerateQueryForProject; any other value, including
    ''' "true", takes the branch that lists only projects whose EmployeeID is the logged-in user.
    ''' </summary>
    Public _View_all_proj As String = "True"
    ''' <summary>
    ''' Argument copied from GetDataTable; the text "ByProjectName" makes the project-control query
    ''' in GetProjects put the project name before the project ID in each ID value.
    ''' </summary>
    Public _Arguments As String = ""
    ''' <summary>
    ''' View-by code copied from GetDataTable, 999 by default. A value of 1 triggers the
    ''' project-manager narrowing of the "EV" list and 0 or 2 the narrowing in GetProjects for
    ''' non-simple pages, so the default triggers neither.
    ''' </summary>
    Public _TEViewBy As Integer = 0
    Public Property Allow_View_all_proj() As String
        Get
            Return _View_all_proj
        End Get
        Set(ByVal value As String)
            _View_all_proj = value
        End Set
    End Property

    ''' <summary>
    ''' Column expression placed verbatim between SELECT and AS ID in GenerateQueryForProject, so it
    ''' must be valid in the current dialect; the project lists' ID column is whatever this
    ''' expression produces.
    ''' </summary>
    Public WriteOnly Property ProjectFieldNames() As String
        Set(ByVal value As String)
            _FieldNames = value
        End Set
    End Property

    Public ReadOnly Property DelimiterCharacter() As String
        Get
            Return _DelimiterCharacter
        End Get
    End Property
    ''' <summary>
    ''' When True, saved filter settings narrow the lists. Activity and expense lists skip them when
    ''' project-control rows or the budget-only rule applied, the employee list skips them only when
    ''' project-control rows applied, and project lists apply them whenever this is set.
    ''' </summary>
    Public Property FiltersONOFF() As Boolean
        Get
            Return _FiltersONOFF
        End Get
        Set(ByVal value As Boolean)
            _FiltersONOFF = value
        End Set
    End Property
    Public Property CurrentUserLoggedIn() As String
        Get
            Return _CurrentUserLoggedIn
        End Get
        Set(ByVal value As String)
            _CurrentUserLoggedIn = value
        End Set
    End Property

    ''' <summary>
    ''' Doubles single quotes before storing so the ID can sit inside '...' literals: a value P'1 is
    ''' stored as P''1, which the database reads back as P'1.
    ''' </summary>
    Public WriteOnly Property CurrentProjectID() As String
        Set(ByVal value As String)
            _CurrentProjectID = Replace(value, "'", "''")
        End Set
    End Property

    ''' <summary>
    ''' When False, employee lists apply the manager-security narrowing; when True they skip it and
    ''' apply project-control, budget-only and saved-filter narrowing instead.
    ''' </summary>
    Public Property GetAllEmployeeData() As Boolean
        Get
            Return _GetAllEmployeeData
        End Get
        Set(ByVal value As Boolean)
            _GetAllEmployeeData = value
        End Set
    End Property
#End Region

    Public WriteOnly Property Connection() As OleDbConnection
        Set(ByVal value As OleDbConnection)
            _Connection = value
        End Set
    End Property

#Region "Employee Access Class Public Properties"
    Public Property EmployeeManagerSecurity() As Boolean
        Get
            Return _EmployeeManagerSecurity
        End Get
        Set(ByVal value As Boolean)
            _EmployeeManagerSecurity = value
        End Set
    End Property

    Public Property ProjectManagerSecurity() As Boolean
        Get
            Return _ProjectManagerSecurity
        End Get
        Set(ByVal value As Boolean)
            _ProjectManagerSecurity = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to gf_GetDataTable by every list query. GetProjects overwrites it from
    ''' Session("MaximumRecords") or 10000, and that overwritten value then stays for later calls on
    ''' the same instance.
    ''' </summary>
    Public Property MaximumRecords() As Integer
        Get
            Return _MaximumRecords
        End Get
        Set(ByVal value As Integer)
            _MaximumRecords = value
        End Set
    End Property

    ''' <summary>
    ''' Extra SQL appended right after the base employee query, so it must begin with its own
    ''' connector such as AND. The ExpenseLog. and TimeEntry. prefixes are stripped in place, so the
    ''' field keeps the stripped form after the first call.
    ''' </summary>
    Private _EmpFilter As String = String.Empty
    Public WriteOnly Property EmpFilter() As String
        Set(ByVal value As String)
            _EmpFilter = value
        End Set
    End Property
#End Region

#Region "Class 'Item Access'  Public Properties"
    Public Property CallingPage() As BQWS_CallingPage
        Get
            Return _CallingPage
        End Get
        Set(ByVal value As BQWS_CallingPage)
            _CallingPage = value
        End Set
    End Property

#Region "Class Employee"
    Public Property EmployeeTitle() As String
        Get
            Return _EmployeeTitle
        End Get
        Set(ByVal value As String)
            _EmployeeTitle = value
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
    Public Property BillRate() As Double
        Get
            Return _BillRate
        End Get
        Set(ByVal value As Double)
            _BillRate = value
        End Set
    End Property
    Public Property CostRate() As Double
        Get
            Return _CostRate
        End Get
        Set(ByVal value As Double)
            _CostRate = value
        End Set
    End Property
    Public Property EFSAmount() As Double
        Get
            Return _EFSAmount
        End Get
        Set(ByVal value As Double)
            _EFSAmount = value
        End Set
    End Property
    Public Property Memo() As String
        Get
            Return _Memo
        End Get
        Set(ByVal value As String)
            _Memo = value
        End Set
    End Property

#End Region
#End Region

    'End region Class Employee
    'Region Class Expense
    Public Property ExpPurchaseTaxRate() As Double
        Get
            Return _ExpPurchaseTaxRate
        End Get
        Set(ByVal value As Double)
            _ExpPurchaseTaxRate = value
        End Set
    End Property
    Public Property Tax1() As Double
        Get
            Return _Tax1
        End Get
        Set(ByVal value As Double)
            _Tax1 = value
        End Set
    End Property
    Public Property Tax2() As Double
        Get
            Return _Tax2
        End Get
        Set(ByVal value As Double)
            _Tax2 = value
        End Set
    End Property
    Public Property Tax3() As Double
        Get
            Return _Tax3
        End Get
        Set(ByVal value As Double)
            _Tax3 = value
        End Set
    End Property
    Public Property MinHours() As Double
        Get
            Return _MinHours
        End Get
        Set(ByVal value As Double)
            _MinHours = value
        End Set
    End Property
    Public Property MarkUp() As Double
        Get
            Return _MarkUp
        End Get
        Set(ByVal value As Double)
            _MarkUp = value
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
    Public Property Billable() As Integer
        Get
            Return _Billable
        End Get
        Set(ByVal value As Integer)
            _Billable = value
        End Set
    End Property
    Public Property IncomeAccountID() As String
        Get
            Return _IncomeAccountID
        End Get
        Set(ByVal value As String)
            _IncomeAccountID = value
        End Set
    End Property
    Public Property ExpenseAccountID() As String
        Get
            Return _ExpenseAccountID
        End Get
        Set(ByVal value As String)
            _ExpenseAccountID = value
        End Set
    End Property

    'End Region Class Expense

    Private _ClassID As String = String.Empty
    Public Property ClassID() As String
        Get
            Return _ClassID
        End Get
        Set(ByVal value As String)
            _ClassID = value
        End Set
    End Property

    Private _ClassName As String = String.Empty
    Public Property ClassName() As String
        Get
            Return _ClassName
        End Get
        Set(ByVal value As String)
            _ClassName = value
        End Set
    End Property

    Public Property CurrencyID() As String
        Get
            Return _CurrencyID
        End Get
        Set(ByVal value As String)
            _CurrencyID = value
        End Set
    End Property
    Public Property CurrentMultiplier() As String
        Get
            Return _CurrentMultiplier
        End Get
        Set(ByVal value As String)
            _CurrentMultiplier = value
        End Set
    End Property
    Public Property CurrencySymbol() As String
        Get
            Return _CurrencySymbol
        End Get
        Set(ByVal value As String)
            _CurrencySymbol = value
        End Set
    End Property
    Public Property StartTime() As String
        Get
            Return _sstartTime
        End Get
        Set(ByVal value As String)
            _sstartTime = value
        End Set
    End Property
    Public Property StopTime() As String
        Get
            Return _sstopTime
        End Get
        Set(ByVal value As String)
            _sstopTime = value
        End Set
    End Property

    ''' <summary>
    ''' Display option passed to the account SQL helpers, which test it against the text "-1".
    ''' </summary>
    Protected _AccountDisplayType As String = String.Empty
    Public Property AccountDisplayType() As String
        Get
            Return _AccountDisplayType
        End Get
        Set(ByVal value As String)
            _AccountDisplayType = value
        End Set
    End Property

    ''' <summary>
    ''' Copied from GetDataTable's pShowActivityGroup, True by default; GetItems then appends the
    ''' activity-group and expense-group rows after the matching item rows.
    ''' </summary>
    Private _ShowActivityExpenseGroup As Boolean
    ''' <summary>
    ''' GetAccounts passes these three switches to AccountsSQL: leave out the undeposited funds
    ''' account (on by default), leave out AccountTypeID 0 (on by default), and keep only active
    ''' accounts (off by default).
    ''' </summary>
    Private _ExcludeUndepositedFundAccount As Boolean = True
    Private _ExcludeZeroAccountType As Boolean = True
    Private _ShowActiveAccounts As Boolean = False

    Public Property ExcludeUndepositedFundAccount() As Boolean
        Get
            Return _ExcludeUndepositedFundAccount
        End Get
        Set(ByVal value As Boolean)
            _ExcludeUndepositedFundAccount = value
        End Set
    End Property
    Public Property ExcludeZeroAccountType() As Boolean
        Get
            Return _ExcludeZeroAccountType
        End Get
        Set(ByVal value As Boolean)
            _ExcludeZeroAccountType = value
        End Set
    End Property
    Public Property ShowActiveAccounts() As Boolean
        Get
            Return _ShowActiveAccounts
        End Get
        Set(ByVal value As Boolean)
            _ShowActiveAccounts = value
        End Set
    End Property
    Public Property showConsultants() As Boolean
        Get
            Return _showConsultants
        End Get
        Set(ByVal value As Boolean)
            _showConsultants = value
        End Set
    End Property

    Private _ELDescription As String = ""
    Public Property TEDescription() As String
        Get
            Return _TEDescription
        End Get
        Set(ByVal value As String)
            _TEDescription = value
        End Set
    End Property

    Private _TEDescription As String = ""
    Public Property ELDescription() As String
        Get
            Return _ELDescription
        End Get
        Set(ByVal value As String)
            _ELDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by every GetDataTable call before dispatch, so a value set here is replaced by
    ''' that call's Status argument.
    ''' </summary>
    Public Property Status() As BQWS_Status
        Get
            Return _Status
        End Get
        Set(ByVal value As BQWS_Status)
            _Status = value
        End Set
    End Property

#Region "DataTables Access"

    Private _BudgetID As String = String.Empty
    ''' <summary>
    ''' Query buffer shared by the Get methods: each one writes and extends it, gf_GetDataTable
    ''' reads it, and the last query stays here after the call. The Shared helpers build their text
    ''' in a local variable of the same name instead.
    ''' </summary>
    Private _ssql As String = String.Empty

    ''' <summary>
    ''' Builds the employee, vendor, group and client lists chosen by str_TableName ("E", "V", "EV",
    ''' "EG", "EVG", "EVC") in order: budget lookup, base query, _EmpFilter, then either manager
    ''' narrowing or project, budget and filter narrowing, then view-by narrowing and ORDER BY.
    ''' </summary>
    Private Function GetEmpVenData(ByVal str_TableName As String, Optional ByVal pCallingPage As BQWS_CallingPage = BQWS_CallingPage.None) As DataTable
        Dim sbudet As String = String.Empty
        Dim sBudgetID As String = String.Empty
        Dim bUseEmpFromBudgetOnly As Boolean

        ' The budget and its Use_EmpfromBudgetOnly flag are read before the base query because the
        ' budget-only clause further down needs both; without a project the flag stays False and
        ' no budget clause is added.
        If _CurrentProjectID <> String.Empty Then
            ' The project's BudgetID is stored as text; a zero-length result means the project has
            ' no budget, which skips the flag lookup.
            sBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection)
            If sBudgetID.Length <> 0 Then
                ' CBool turns the stored flag into a Boolean, so both -1 and 1 read as True.
                bUseEmpFromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_EmpfromBudgetOnly FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection))
            End If
        End If

        If str_TableName = "E" Then
            ' Both dialects replace null names with '' before joining, since a null joined with +
            ' makes the whole ID null; employee E1 with no first name and last name Lee yields "E1
            ' |.  Lee", with two spaces.
            If _showConsultants Then
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    ' AND binds tighter than OR, so a row is kept when it is active and not a sub
                    ' (IsSub 0 or null) or when VendorType is non-zero or null, whatever its
                    ' status; an inactive row with VendorType 2 therefore appears.
                    _ssql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND (IsSub = 0 OR IsSub IS NULL) OR (VendorType <>" & 0 & " OR VendorType IS NULL))) "
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND (IsSub = 0 OR IsSub IS NULL) OR (VendorType <>" & 0 & " OR VendorType IS NULL))) "
                End If
            Else
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    ' Without consultants only active rows with IsSub other than -1 appear; a row
                    ' whose IsSub is null fails the <> test under SQL's null rules and is left
                    ' out.
                    _ssql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
                End If
            End If
        ElseIf str_TableName = "V" Then
            ' Vendors are the active rows with IsSub = -1, the Access value for True, the reverse
            ' of the "E" list's test.
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
            End If
        ElseIf str_TableName = "EV" Then    'For Expense log viewby
            ' The "EV" base comes from the Shared EmpVenSQL, so its rows end with a VEN or EMP
            ' tag.
            _ssql = EmpVenSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)
        ElseIf str_TableName = "EG" Then
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                ' With Active status a null Status counts as active; any other status value picks
                ' rows whose Status is set and not 'Active', so null-status rows appear only in
                ' the active list. Both forms keep only IsSub = 0 rows.
                If _Status = BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID FROM Employee " _
                                 & " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) and Employee.IsSub = 0 "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID FROM Employee" _
                                 & " WHERE (((Employee.Status)<>'Active' And (Employee.Status) Is NOT Null)) and Employee.IsSub = 0 "
                End If
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                If _Status = BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + 'EMP'  as ID FROM Employee" & _
                        " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) AND Employee.IsSub = 0 "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' +'EMP'  as ID FROM Employee" & _
                        " WHERE (((Employee.Status)<>'Active' And (Employee.Status) Is NOT Null)) AND Employee.IsSub = 0 "
                End If
            End If
            ' Active non-vendor employee groups are appended with UNION ALL, tagged 'Group' where
            ' employee rows carry 'EMP'. The group part ignores _Status, and ALL skips duplicate
            ' removal across the two parts.
            _ssql = _ssql & " UNION ALL "
            _ssql = _ssql & " SELECT EGID + ' |. ' + 'Group' as ID "
            _ssql = _ssql & " FROM EmployeeGroup WHERE  IsInActive=0 AND IsVendorGroup=0 "
        ElseIf str_TableName = "EVG" Then
            ' "EVG" differs from "EG" in two ways: employees are not limited to IsSub = 0, so
            ' vendors join the list, and the group part drops the IsVendorGroup condition.
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                If _Status = BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID FROM Employee " _
                                 & " WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID FROM Employee" _
                                 & " WHERE (((Employee.Status)<>'Active' AND (Employee.Status) Is NOT Null)) "
                End If
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                If _Status = BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + 'EMP'  as ID FROM Employee" & _
                        " WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' +'EMP'  as ID FROM Employee" & _
                        " WHERE (((Employee.Status)<>'Active' AND (Employee.Status) Is NOT Null)) "
                End If
            End If
            _ssql = _ssql & " UNION ALL "
            _ssql = _ssql & " SELECT EGID + ' |. ' + 'Group' as ID "
            _ssql = _ssql & " FROM EmployeeGroup WHERE  IsInActive=0 "
        ElseIf str_TableName = "EVC" Then    'For Time Entry View by
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active'))"
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active'))"
            End If
            _ssql = _ssql & " UNION ALL "

            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                ' Access joins with & here, which treats a null as empty text, so a client with no
                ' company still yields an ID; the doubled quotes inside the VB literal write " |.
                ' " in double quotes, which Access accepts as string delimiters.
                _ssql = _ssql & "SELECT  Client.ClientID & "" |. ""  & ClientLName & "" |. ""   & ClientFName & "" |. ""  & ClientCompany & "" |. ""  & EmployeeID  as ID  FROM Client"
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                ' SQL Server needs coalesce on each nullable part for the same result, because +
                ' with a null part would null the whole ID.
                _ssql = _ssql & "SELECT Client.ClientID + ' |. ' + coalesce(ClientLName,'') + ' |. ' + coalesce(ClientFName,'') + ' |. ' +  coalesce(ClientCompany,'') + ' |. ' + coalesce(EmployeeID,'') as ID FROM Client"
            End If

        End If

        ' _EmpFilter lands right after the base WHERE, or after the last UNION part for "EG",
        ' "EVG" and "EVC". The ExpenseLog. and TimeEntry. prefixes are removed because this
        ' query's FROM names only Employee and the union tables, so such prefixed columns would
        ' not resolve.
        If _EmpFilter <> "" Then
            _EmpFilter = _EmpFilter.Replace("ExpenseLog.", "")
            _EmpFilter = _EmpFilter.Replace("TimeEntry.", "")
            _ssql = _ssql & _EmpFilter
        End If

        ' Manager narrowing and project, budget and filter narrowing are alternatives: the first
        ' applies only when GetAllEmployeeData is False, the others only when it is True.
        If _GetAllEmployeeData = False Then

            If _EmployeeManagerSecurity Then
                If str_TableName = "E" Then
                    ' Appended after the base WHERE, this reads as (base AND EmployeeID = user) OR
                    ' (EmployeeID IN managed), because AND binds tighter than OR. The subquery
                    ' repeats the active and IsSub tests so managed rows still meet the list's
                    ' rule: manager M of E2 and E3 sees M, E2 and E3.
                    _ssql = _ssql & " AND Employee.EmployeeID='" & _CurrentUserLoggedIn & "'" _
                    & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & _CurrentUserLoggedIn & "'" _
                    & " AND (Status = 'Active' AND IsSub <> -1)))) "
                ElseIf str_TableName = "V" Then
                    ' The vendor version keeps the user plus active managed rows with IsSub = -1,
                    ' matching the "V" base test.
                    _ssql = _ssql & " AND Employee.EmployeeID='" & _CurrentUserLoggedIn & "'" _
                    & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & _CurrentUserLoggedIn & "'" _
                    & " AND (Status = 'Active' AND IsSub = -1)))) "
                ElseIf str_TableName = "EV" Then
                    ' The "EV" version tests only status in the subquery, so managed employees and
                    ' managed vendors both stay.
                    _ssql = _ssql & " AND Employee.EmployeeID='" & _CurrentUserLoggedIn & "'" _
                    & " OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" & _CurrentUserLoggedIn & "'" _
                    & " AND (Status = 'Active')))) "
                End If
            End If

        Else

            ' Counts the project's ControlType 1 ProjectControl rows; with no project set or
            ' _ProjectControl off the count is taken as 0.
            If _CurrentProjectID <> String.Empty And _ProjectControl = True Then
                sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl" _
                    & " WHERE ControlType= 1" _
                    & " AND ProjectID ='" & _CurrentProjectID & "'", _Connection)
            Else
                ' Assigning the integer 0 to this String stores "0", so both routes meet the same
                ' text comparisons below.
                sbudet = 0
            End If

            ' With any ControlType 1 rows, only employees whose IDs appear as ControlID in those
            ' rows are listed; the budget clause and saved filters are then skipped.
            If sbudet <> "0" Then
                _ssql = _ssql & " AND EmployeeID IN("
                _ssql = _ssql & " SELECT ControlID FROM ProjectControl" _
                    & " WHERE ControlType= 1" _
                    & " AND ProjectID='" & _CurrentProjectID & "'"
                _ssql = _ssql & ") "

            ElseIf sBudgetID.Length <> 0 And bUseEmpFromBudgetOnly = True Then
                Dim sEmp As String
                ' Without such rows, a project budget with Use_EmpfromBudgetOnly limits the list
                ' to people named in the budget directly or through an employee group's members.
                ' Time cards read BudgetActivity and every other page reads BudgetExpense, so one
                ' project can offer different people for time and for expenses.
                If pCallingPage = BQWS_CallingPage.TimeCardPage Then
                    sEmp = " AND ((EmployeeID IN(SELECT DISTINCT EmployeeID FROM BudgetActivity WHERE BudgetID = '" _
                        & sBudgetID & "')) OR (EmployeeID IN(SELECT EmployeeGroupDetail.EmployeeID FROM BudgetActivity INNER JOIN EmployeeGroupDetail ON BudgetActivity.EGID = EmployeeGroupDetail.EGID WHERE BudgetActivity.BudgetID = '" _
                        & sBudgetID & "'))) "
                Else
                    ' The expense form mirrors the time-card form, joining BudgetExpense to
                    ' EmployeeGroupDetail on EGID to add group members.
                    sEmp = " AND ((EmployeeID IN(SELECT DISTINCT EmployeeID FROM BudgetExpense WHERE BudgetID = '" _
                        & sBudgetID & "')) OR (EmployeeID IN(SELECT EmployeeGroupDetail.EmployeeID FROM BudgetExpense INNER JOIN EmployeeGroupDetail ON BudgetExpense.EGID = EmployeeGroupDetail.EGID WHERE BudgetExpense.BudgetID = '" _
                        & sBudgetID & "'))) "
                End If

                _ssql = _ssql & sEmp

            End If

            ' Saved EMP_FILTERS apply whenever no project-control rows were found, even after a
            ' budget clause, so both restrictions can hold at once.
            If sbudet = "0" And _FiltersONOFF = True Then

                ' Reads the user's EMP_FILTERS setting; a non-empty result becomes the IN ( ) list
                ' on EmployeeID, and an empty one adds nothing.
                _FilterList = gf_GetSettings(_Connection, "EMP_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (EmployeeID IN(" & _FilterList & ")) "
                End If
            End If
        End If

        ' from expense log page for viewby project and sub project
        If str_TableName = "EV" Then
            ' View-by 1 on the "EV" list narrows further when the user is not the supervisor,
            ' manager security is on and a project is set.
            If _TEViewBy = 1 Then
                If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" Then
                    If ProjectManagerSecurity Then
                        If _CurrentProjectID <> "" Then
                            ' Reads the project's EmployeeID over the session's cnGlobal
                            ' connection rather than _Connection; when it differs from the
                            ' logged-in user, the list shrinks to that user's own row.
                            Dim manageremailaddress = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID='" & _CurrentProjectID.Trim & "'", HttpContext.Current.Session("cnGlobal"))
                            If manageremailaddress <> _CurrentUserLoggedIn Then
                                'populate only project manager
                                _ssql = _ssql & " AND (EmployeeID='" & _CurrentUserLoggedIn.Trim & "')"
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The union lists ("EG", "EVG", "EVC") sort by the ID alias because an ORDER BY after
        ' UNION may only name output columns; single-table lists sort by Employee.EmployeeID. An
        ' empty _ssql gets no ORDER BY.
        If _ssql <> "" Then
            If str_TableName = "EG" Or str_TableName = "EVG" Or str_TableName = "EVC" Then
                _ssql = _ssql & " ORDER BY ID ASC; "
            Else
                _ssql = _ssql & " ORDER BY Employee.EmployeeID ASC;"
            End If
        End If

        ' The finished text runs through gf_GetDataTable with _MaximumRecords and the same fixed
        ' arguments every Get method passes.
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)


    End Function

    ''' <summary>Active employees and vendors, each row labelled EMP or VEN (the "EV" list; pJet: the Access form).</summary>
    Friend Shared Function EmpVenSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String
        ' Both forms label each active Employee row VEN when IsSub is -1 and EMP otherwise; the
        ' SQL Server form compares IsSub with the text '-1', which the server converts to the
        ' column's type.
        If pJet Then
            _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active'))"
        Else
            _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active'))"
        End If
        Return _ssql
    End Function
    ''' <summary>The project lists' status filter: active projects, with the pending ones for ActiveAndPending.</summary>
    Private Function ActiveStatus() As String
        ' ActiveAndPending gives "(ProjectStatus = 'Active' OR ProjectStatus = 'Pending')"; Active
        ' and every other status give the Active test alone, though callers reach this only for
        ' those two statuses.
        Return If(_Status = BQWS_Status.ActiveAndPending, "(ProjectStatus = 'Active' OR ProjectStatus = 'Pending')", "(ProjectStatus = 'Active')")
    End Function
    ''' <summary>
    ''' Builds the base project query, with ID and NAME columns and no ORDER BY; GetProjects and
    ''' GetControlProject extend it. Allow_View_all_proj "True" lists projects by status, any other
    ''' value keeps only projects whose EmployeeID is the logged-in user.
    ''' </summary>
    Public Function GenerateQueryForProject() As String
        Dim ssql As String = String.Empty
        If Allow_View_all_proj = "True" Then
            ssql = "SELECT " & _FieldNames & " AS ID, ProjectName AS NAME FROM PROJECT  "

            ' With employee control on, an inner join to the user's ControlType 1 EmployeeControl
            ' rows keeps only projects linked to that user.
            If Not _SkipEmployeeControl Then
                ssql = ssql & "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & _CurrentUserLoggedIn & "') EC "
                ssql = ssql & "ON Project.ProjectID = EC.ControlID "
            End If

            ' Time-card pages drop projects flagged PreventTEEL and expense-log pages those
            ' flagged PreventEL, both with the value -1; other pages see every project of the
            ' chosen status.
            If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                ssql = ssql & " WHERE " & ActiveStatus()
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    ssql = ssql & " AND (PreventTEEL <> -1) "
                ElseIf CallingPage = BQWS_CallingPage.ExpenseLogPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    ssql = ssql & " AND (PreventEL <> -1) "
                End If

            ElseIf _Status = BQWS_Status.InActive Then
                ' InActive lists only projects whose status is exactly 'InActive', with the same
                ' page-specific prevention tests.
                ssql = ssql & " WHERE (ProjectStatus = 'InActive') "
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    ssql = ssql & " AND (PreventTEEL <> -1) "
                ElseIf CallingPage = BQWS_CallingPage.ExpenseLogPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    ssql = ssql & " AND (PreventEL <> -1) "
                End If

            ElseIf _Status = BQWS_Status.All Then
                ' With All there is no status test, yet a WHERE is still written so that appended
                ' " AND ..." clauses stay valid.
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    ssql = ssql & " WHERE (PreventTEEL <> -1) "
                ElseIf CallingPage = BQWS_CallingPage.ExpenseLogPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    ssql = ssql & " WHERE (PreventEL <> -1) "
                Else
                    ' 1=1 keeps every row while giving later AND clauses something to follow.
                    ssql = ssql & " WHERE 1=1 "
                End If
            End If

            Return ssql.ToString
        Else
            ' This branch writes WHERE up front, fills it from the status branches and then
            ' appends the EmployeeID test.
            ssql = "SELECT " & _FieldNames & " AS ID, ProjectName AS NAME FROM PROJECT WHERE "

            If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                ssql = ssql & " " & ActiveStatus() & " "
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    ssql = ssql & " AND (PreventTEEL <> -1) "
                ElseIf CallingPage = BQWS_CallingPage.ExpenseLogPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    ssql = ssql & " AND (PreventEL <> -1) "
                End If

            ElseIf _Status = BQWS_Status.All Then
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    ssql = ssql & " (PreventTEEL <> -1) "
                ElseIf CallingPage = BQWS_CallingPage.ExpenseLogPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    ssql = ssql & " (PreventEL <> -1) "
                End If
            End If

            ' Keeps only projects whose EmployeeID equals the logged-in user.
            ssql = ssql & " AND ( EmployeeID ='" & _CurrentUserLoggedIn & "')"

            Return ssql.ToString
        End If

    End Function
    ''' <summary>
    ''' Returns the project list: the base query from GenerateQueryForProject, possibly replaced by
    ''' the project-control union or narrowed to managed projects and saved filters, sorted by
    ''' ProjectID and read with the session's row setting.
    ''' </summary>
    Private Function GetProjects(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        Dim Temp_table As DataTable

        _ssql = GenerateQueryForProject()

        ' With employee control skipped, manager narrowing and project control are alternatives:
        ' manager narrowing applies when the user is not the supervisor, has manager security and
        ' works on another employee; otherwise project control applies when on and an employee is
        ' set.
        If _SkipEmployeeControl Then

            '----to populate project based on EmpManger---------------------

            If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" AndAlso ProjectManagerSecurity = True AndAlso ProjectManagerSecurity _
                AndAlso _CurrentEmployeeID <> "" AndAlso _CurrentEmployeeID <> _CurrentUserLoggedIn Then
                ' Simple time-card and expense pages narrow here whatever the view-by; other pages
                ' narrow only for view-by 0 or 2. Both limit projects to those whose EmployeeID is
                ' the logged-in user.
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.SimpleExpenseLog Then
                    If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" Then
                        If ProjectManagerSecurity Then
                            If _CurrentEmployeeID <> "" Then
                                If _CurrentEmployeeID <> _CurrentUserLoggedIn Then
                                    _ssql = _ssql & " AND (Project.EmployeeID='" & _CurrentUserLoggedIn & "') "
                                End If
                            End If
                        End If
                    End If
                ElseIf _TEViewBy = 0 Or _TEViewBy = 2 Then
                    If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" Then
                        If ProjectManagerSecurity Then
                            If _CurrentEmployeeID <> "" Then
                                If _CurrentEmployeeID <> _CurrentUserLoggedIn Then
                                    _ssql = _ssql & " AND (Project.EmployeeID='" & _CurrentUserLoggedIn & "') "
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf _ProjectControl AndAlso _CurrentEmployeeID <> "" Then
                ' The base query is replaced by a two-part UNION: projects whose ControlType 1
                ' ProjectControl rows name the employee, plus projects with no ControlType 1 rows
                ' at all. With P1 linked to E1 and E2 and P2 unlinked, E1 sees P1 and P2 while E3
                ' sees only P2.
                If _Arguments = "ByProjectName" Then
                    ' ByProjectName puts the name first in ID ("name |. ID |. client"); otherwise
                    ' the ID comes first. ProjectID and ProjectName follow as separate columns in
                    ' both forms.
                    _ssql = "SELECT Project.ProjectName + ' |. ' + Project.ProjectID + ' |. ' + Project.ClientID as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                Else
                    _ssql = "SELECT Project.ProjectID + ' |. ' + Project.ProjectName + ' |. ' + Project.ClientID as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                End If

                ' The left join pairs each project with its control rows; the conditions below
                ' keep only pairs naming this employee with ControlType 1.
                _ssql = _ssql & " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                ' Status handling matches GenerateQueryForProject, and All adds no status test.
                If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                    _ssql = _ssql & "WHERE " & ActiveStatus() & " "
                ElseIf _Status = BQWS_Status.All Then
                ElseIf _Status = BQWS_Status.InActive Then
                    _ssql = _ssql & "WHERE (ProjectStatus = 'InActive')  "
                End If

                ' Unlike the base query, every page that is not a time card applies the PreventEL
                ' test here.
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    _ssql = _ssql & " AND (PreventTEEL <> -1) "
                Else
                    _ssql = _ssql & " AND (PreventEL <> -1) "
                End If

                ' Quotes in the employee ID are doubled here because its setter stores it as
                ' given.
                _ssql = _ssql & " AND (((ProjectControl.ProjectID) Is Not Null) AND ((ProjectControl.ControlType)=1) AND ((ProjectControl.ControlID)='" & Replace(_CurrentEmployeeID, "'", "''") & "')) "

                ' The second part repeats the ID layout of the first so the UNION's columns line
                ' up.
                If _Arguments = "ByProjectName" Then
                    _ssql = _ssql & " UNION SELECT Project.ProjectName + ' |. ' + Project.ProjectID + ' |. ' + Project.ClientID as ID, Project.ProjectID, Project.ProjectName "
                Else
                    _ssql = _ssql & " UNION SELECT Project.ProjectID + ' |. ' + Project.ProjectName + ' |. ' + Project.ClientID as ID, Project.ProjectID, Project.ProjectName  "
                End If
                ' A derived table of project IDs that have ControlType 1 rows is left-joined and
                ' tested for null, which keeps only projects with no such rows; UNION then drops
                ' rows both parts produce.
                _ssql = _ssql & " FROM Project LEFT JOIN (SELECT ProjectControl.ProjectID FROM ProjectControl WHERE ControlType=1) dProjectControl ON Project.ProjectID = dProjectControl.ProjectID "

                If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                    _ssql = _ssql & " WHERE " & ActiveStatus() & "  "
                ElseIf _Status = BQWS_Status.All Then
                ElseIf _Status = BQWS_Status.InActive Then
                    _ssql = _ssql & " WHERE (ProjectStatus = 'InActive') "
                End If
                If CallingPage = BQWS_CallingPage.SimpleTimeCardPage OrElse CallingPage = BQWS_CallingPage.TimeCardPage Then
                    _ssql = _ssql & " AND (PreventTEEL <> -1) "
                Else
                    _ssql = _ssql & " AND (PreventEL <> -1) "
                End If
                _ssql = _ssql & "  AND  (((dProjectControl.ProjectID) Is  Null)) "

            End If
            ' Saved PROJ_FILTERS apply whether or not project control is on; the two branches
            ' differ only in the space before AND.
            If Not _ProjectControl Then
                If _FiltersONOFF Then
                    _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                    ' A trailing comma is trimmed so the IN list parses: 'P1','P2', becomes
                    ' 'P1','P2'.
                    If _FilterList.EndsWith(",") Then
                        _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                    End If
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql & "AND (Project.ProjectID IN(" & _FilterList & ")) "
                    End If
                End If
            ElseIf _FiltersONOFF Then
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.EndsWith(",") Then
                    _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                End If
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (Project.ProjectID IN(" & _FilterList & ")) "
                End If
            End If
        Else
            ' With employee control on, saved PROJ_FILTERS are the only narrowing added beyond the
            ' base query.
            If _FiltersONOFF Then
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.EndsWith(",") Then
                    _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                End If
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (Project.ProjectID IN(" & _FilterList & ")) "
                End If

            End If
        End If

        ' ProjectID sorting is added to whatever text was built, including the project-control
        ' union.
        If _ssql <> "" Then
            _ssql = _ssql & " ORDER BY Project.ProjectID ASC "
        End If


        ' The session's MaximumRecords overrides the property on every call, falling back to
        ' 10000, and the new value stays in the field for later lists from this instance.
        If Not HttpContext.Current.Session("MaximumRecords") Is Nothing Then
            _MaximumRecords = CInt(HttpContext.Current.Session("MaximumRecords"))
        Else
            _MaximumRecords = 10000
        End If

        Temp_table = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
        Return Temp_table

    End Function

    ''' <summary>
    ''' Returns the expense list: employee-control queries when _SkipEmployeeControl is False,
    ''' otherwise master or project-controlled expenses, then a budget-only or saved-filter clause
    ''' and ORDER BY. Any exception is logged and the method returns Nothing.
    ''' </summary>
    Private Function GetExpenses(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        Dim sBudgetID As String
        Dim sbudet As String = String.Empty
        Dim bUseEcFromBudgetOnly As Boolean = False
        Dim temp_table As DataTable
        Try

            ' "0" means no project-control rows were found; the budget and filter steps at the end
            ' test for it.
            sbudet = "0"
            sBudgetID = String.Empty

            If Not _SkipEmployeeControl Then

                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    ' On the ProjectControl page the value set as CurrentProjectID is matched
                    ' against EmployeeControl.EmployeeID, so the list is the expenses linked to
                    ' that employee plus the groups containing any of them.
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT  [Expense].[ExpID]& ' |. ' & [Expense].[ExpDescription] & ' |. ' &  " _
                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + " _
                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" _
                                & _CurrentProjectID & "')"
                        ' DISTINCT keeps one row per group even when several of its expenses are
                        ' linked; group rows carry 'Expenses' and 'IsGroup' where description and
                        ' flags would be.
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        ' With both flags on and ControlType 3 rows for the project, an expense
                        ' must be linked to the user and to the project; otherwise only the user's
                        ' links count. The B/NB flag comes from the user's EmployeeControl row,
                        ' not from the Expense record.
                        If _ProjectControlOnEmployeeControl And _ProjectControl = True Then
                            sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                            If sbudet <> "0" Then

                                _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & " _
                                                & "(IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' & " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                                _ssql = _ssql & " FROM (Expense "
                                _ssql = _ssql & " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Expense.ExpID)"
                                _ssql = _ssql & " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                                _ssql = _ssql & " WHERE EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & _CurrentUserLoggedIn & "'"
                                _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL)"
                                _ssql = _ssql & " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & _CurrentProjectID.Trim & "') "
                            Else
                                ' No project rows: the user's EmployeeControl links alone decide
                                ' the list, limited to active or unset expenses.
                                _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & " _
                                                & "(IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' & " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        Else
                            _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & " _
                                            & "(IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  " _
                                            & "[ExpMarkUp] & ' |. ' & " _
                                            & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                            _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                        End If
                    End If
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    ' The SQL Server forms CAST cost and markup to varchar because + between text
                    ' and a number would otherwise try to turn the text into a number.
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" _
                             & _CurrentProjectID & "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        If _ProjectControlOnEmployeeControl And _ProjectControl = True Then
                            sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                            If sbudet <> "0" Then

                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                                     & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM (Expense "
                                _ssql = _ssql & " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Expense.ExpID)"
                                _ssql = _ssql & " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                                _ssql = _ssql & " WHERE EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & _CurrentUserLoggedIn & "'"
                                _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL)"
                                _ssql = _ssql & " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" & _CurrentProjectID.Trim & "') "
                            Else
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                                 & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                                 & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        Else
                            _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                            _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                        End If
                    End If
                End If
            Else
                ' With employee control skipped, the project's budget and its Use_ECfromBudgetOnly
                ' flag are read first for the budget clause at the end.
                If _CurrentProjectID <> String.Empty Then
                    sBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection)
                    If sBudgetID.Length > 0 Then
                        bUseEcFromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ECfromBudgetOnly FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection))
                    End If
                End If

                ' The master list comes from ExpensesSQL, with expense groups added only for the
                ' ProjectControl page.
                _ssql = ExpensesSQL(_DataBaseType = BQWS_DataBaseType.MSAccess, pCallingPage = BQWS_CallingPage.ProjectControl)

                ' Reset to "0" so a missing project or disabled project control counts as no rows.
                sbudet = 0

                If _ProjectControl = True Then
                    If _CurrentProjectID <> String.Empty Then

                        ' Any ControlType 3 rows for the project replace the master list with the
                        ' project's own expenses.
                        sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                        If sbudet <> "0" Then
                            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                    ' On the ProjectControl page the list is the expenses named in
                                    ' those rows plus the groups that contain any of them.
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] +' |. ' & " _
                                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' + " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" _
                                                & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=3)) "
                                Else
                                    ' On other pages the B/NB flag comes from the ProjectControl
                                    ' row, so the project's setting, not Expense.ExpBillable,
                                    ' decides B or NB.
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] +' |. ' & " _
                                                & "(IIf([ProjectControl].[Billable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' + " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            Else
                                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                    _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                                     & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" _
                                     & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) +  ' |. ' + 'Expenses' +  ' |. ' +  'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=3)) "
                                Else
                                    _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                                     & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The budget clause applies only when no project-control rows were found. It keeps
            ' expenses named in the budget directly or through an expense group's members, and it
            ' has no leading space, so the text before it must end with one, as the base queries
            ' do.
            If sbudet = 0 And sBudgetID.Length <> 0 And bUseEcFromBudgetOnly = True Then
                Dim sExp As String = "AND ((ExpID IN (SELECT DISTINCT ExpID FROM BudgetExpense WHERE BudgetID = '" _
                      & sBudgetID & "')) OR (ExpID IN(SELECT ExpenseGroupDetail.ExpID FROM BudgetExpense INNER JOIN ExpenseGroupDetail ON BudgetExpense.XGID = ExpenseGroupDetail.XGID WHERE BudgetExpense.BudgetID = '" _
                         & sBudgetID & "'))) "
                _ssql = _ssql & sExp
            ElseIf sbudet = 0 And _FiltersONOFF = True Then

                ' Otherwise the user's saved EXPENSE_FILTERS, when non-empty, become an IN ( )
                ' list on ExpID.
                _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (ExpID IN(" & _FilterList & ")) "
                End If
            End If

            If _ssql <> "" Then
                ' The ProjectControl page sorts by the ID alias because its query is a UNION;
                ' other pages sort by Expense.ExpID.
                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                    _ssql = _ssql & " ORDER BY ID ASC ;"
                Else
                    _ssql = _ssql & " ORDER BY [Expense].[ExpID] ASC ;"
                End If
            End If

            ' temp_table stays Nothing if building or running the query throws, which Finally
            ' below turns into a Nothing result.
            temp_table = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so callers must handle a Nothing result.
            gp_LogExceptionHandler(ex, False, "")
        Finally
            ' Finally sets the result by assigning to the function name, returning the table when
            ' one was read and Nothing otherwise.
            If Not temp_table Is Nothing Then
                GetExpenses = temp_table
            Else
                GetExpenses = Nothing
            End If
        End Try

    End Function

    ''' <summary>Active expenses ("ID |. description |. B/NB |. cost |. markup |. R/NR"), with the expense groups after a UNION when pGroups (pJet: the Access form).</summary>
    Friend Shared Function ExpensesSQL(ByVal pJet As Boolean, ByVal pGroups As Boolean) As String
        Dim _ssql As String
        If pJet Then
            ' Each part returns two columns, the code and the ID text, so the UNION lines up.
            ' Access group rows read names from ExpenseGroup and skip inactive groups, while the
            ' SQL Server form lists every XGID in ExpenseGroupDetail with fixed text.
            If pGroups Then
                _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & " _
                            & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                            & "[ExpMarkUp] & ' |. ' & " _
                            & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null )UNION SELECT XGID , " _
                            & " XGID & ' |. ' & XGName  & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroup WHERE IsInActive<> -1  "
            Else
                _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & " _
                        & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                        & "[ExpMarkUp] & ' |. ' & " _
                        & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) "
            End If
        Else
            If pGroups Then
                ' The group part aliases XGID as ExpID to match the first part's column name.
                _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                     & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) UNION SELECT DISTINCT ExpenseGroupDetail.XGID as ExpID," _
                     & "(ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail  "
            Else
                _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                     & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) "
            End If
        End If
        Return _ssql
    End Function

    ''' <summary>
    ''' Mirrors GetExpenses for activities, with ControlType 2 and the Activity, ActivityGroupDetail
    ''' and BudgetActivity tables; IDs end with AC_MinHours instead of cost, markup and
    ''' reimbursable. It has no Try block, so errors reach the caller.
    ''' </summary>
    Private Function GetActivities(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable

        Dim sbudet As String = String.Empty
        Dim sBudgetID As String = String.Empty
        Dim bUseAcFromBudgetOnly As Boolean = False
        sBudgetID = String.Empty
        sbudet = "0"

        If Not _SkipEmployeeControl Then

            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                    ' As in GetExpenses, the ProjectControl page matches CurrentProjectID against
                    ' EmployeeControl.EmployeeID; this Access form returns ID alone while the SQL
                    ' Server form also returns ActivityID.
                    _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & " & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                            & _CurrentProjectID & "')"
                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID FROM ActivityGroupDetail"
                    _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2)) "
                Else
                    ' Both flags on and ControlType 2 rows for the project: an activity must be
                    ' linked to the user and to the project, with B/NB from EmployeeControl.
                    If _ProjectControlOnEmployeeControl And _ProjectControl Then
                        sbudet = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                        If sbudet <> "0" Then
                            _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & " _
                             & "(IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                            _ssql = _ssql & " FROM (Activity INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID) "
                            _ssql = _ssql & " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            _ssql = _ssql & " WHERE ((EmployeeControl.EmployeeID='" & _CurrentUserLoggedIn & "') AND (EmployeeControl.ControlType=2)) "
                            _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL) "
                            _ssql = _ssql & " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" & _CurrentProjectID.Trim & "') "
                        Else
                            _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & " _
                                     & "(IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    Else
                        _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & " _
                                      & "(IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If
            Else
                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                    ' cast(AC_MinHours as varchar) is needed for the same reason as the expense
                    ' costs: + would otherwise treat the joined text as a number.
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                      & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                      & _CurrentProjectID & "')"
                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID  + ' |. ' + 'Service'  + ' |. ' + 'IsGroup' AS ID FROM ActivityGroupDetail"
                    _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2)) "
                Else
                    If _ProjectControlOnEmployeeControl And _ProjectControl Then
                        sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                        If sbudet <> "0" Then
                            _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                              & " + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                            _ssql = _ssql & " FROM (Activity INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID) "
                            _ssql = _ssql & " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            _ssql = _ssql & " WHERE ((EmployeeControl.EmployeeID='" & _CurrentUserLoggedIn & "') AND (EmployeeControl.ControlType=2)) "
                            _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL) "
                            _ssql = _ssql & " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" & _CurrentProjectID.Trim & "') "
                        Else
                            _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                              & " + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    Else
                        _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                              & " + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If
            End If
        Else
            ' The budget lookup reads Use_ACfromBudgetOnly, the activity counterpart of the
            ' expense flag.
            If _CurrentProjectID <> String.Empty Then
                sBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection)
                If sBudgetID.Length > 0 Then
                    bUseAcFromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ACfromBudgetOnly FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection))
                End If
            End If

            ' The master list comes from ActivitiesSQL, with activity groups only for the
            ' ProjectControl page.
            _ssql = ActivitiesSQL(_DataBaseType = BQWS_DataBaseType.MSAccess, pCallingPage = BQWS_CallingPage.ProjectControl)

            sbudet = 0
            If _CurrentProjectID <> "" And _ProjectControl Then
                ' Any ControlType 2 rows for the project replace the master list with the
                ' project's own activities.
                sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                If sbudet <> "0" Then
                    If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                        If pCallingPage = BQWS_CallingPage.ProjectControl Then
                            _ssql = "SELECT ActivityID, ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                                  & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity " _
                                  & " where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" _
                                  & _CurrentProjectID & "')"
                            ' Group rows here are the groups holding any of the project's
                            ' activities, each listed once.
                            _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                            _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                            _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=2))"
                        Else
                            ' Other pages take B/NB from the ProjectControl row rather than from
                            ' Activity.ActivityBillable.
                            _ssql = "SELECT [Activity].[ActivityID], [Activity].[ActivityID] &' |. '& [Activity].[ActivityDescription] &' |. ' & " _
                                        & "(IIf([ProjectControl].[Billable]= -1,'B','NB')) &' |. ' &  AC_MinHours AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    Else
                        If pCallingPage = BQWS_CallingPage.ProjectControl Then
                            _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                            & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" _
                            & _CurrentProjectID & "')"
                            _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                            _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                            _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=2))"
                        Else
                            _ssql = "SELECT [Activity].[ActivityID], [Activity].[ActivityID] +' |. '+ [Activity].[ActivityDescription] +' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    End If
                End If
            End If
        End If

        ' The budget-only clause keeps activities named in the budget directly or through an
        ' activity group's members; it starts with a space so it can follow any base text.
        If sbudet = "0" And sBudgetID IsNot String.Empty And bUseAcFromBudgetOnly = True Then
            Dim sAct As String = " AND ((ActivityID IN(SELECT DISTINCT ActivityID FROM BudgetActivity WHERE BudgetID = '" _
                      & sBudgetID & "')) OR (ActivityID IN(SELECT ActivityGroupDetail.ActivityID FROM BudgetActivity INNER JOIN ActivityGroupDetail ON BudgetActivity.AGID = ActivityGroupDetail.AGID WHERE BudgetActivity.BudgetID = '" _
                         & sBudgetID & "')))"
            _ssql = _ssql & sAct
        Else
            ' With no project rows and no budget clause, saved ACTIVITY_FILTERS narrow the list by
            ' ActivityID.
            If sbudet = "0" And _FiltersONOFF = True Then

                _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (ActivityID IN(" & _FilterList & ")) "
                End If
            End If
        End If

        If _ssql <> "" Then

            ' The ProjectControl page sorts by ID because of its UNION; other pages sort by
            ' Activity.ActivityID.
            If pCallingPage = BQWS_CallingPage.ProjectControl Then
                _ssql = _ssql & " ORDER BY ID ASC "
            Else
                _ssql = _ssql & " ORDER BY Activity.ActivityID ASC "
            End If

        End If

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

    End Function

    ''' <summary>Active activities ("ID |. description |. B/NB |. minimum hours"), with the activity groups after a UNION when pGroups (pJet: the Access form).</summary>
    Friend Shared Function ActivitiesSQL(ByVal pJet As Boolean, ByVal pGroups As Boolean) As String
        Dim _ssql As String
        If pJet Then
            If pGroups Then
                ' Group rows put AGDesc in the description slot and 'IsGroup' where the B/NB flag
                ' would be, so that third part tells groups from activities.
                _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                          & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity WHERE IsInActive<>-1 " _
                          & "UNION Select AGID ,  AGID & ' |. ' & AGDesc & ' |. ' & 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
            Else
                _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                          & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  WHERE IsInActive<>-1"
            End If
        Else
            If pGroups Then
                _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                          & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity WHERE IsInActive<>-1 " _
                          & "UNION Select AGID ,  AGID  + ' |. ' + AGDesc + ' |. ' + 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
            Else
                _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                          & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  WHERE IsInActive<>-1"
            End If
        End If
        Return _ssql
    End Function
    Private Function GetIncomeExpenseAccount(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        ' The Shared builder reads the session's undeposited funds account; this wrapper only
        ' supplies the dialect and display option and runs the result.
        _ssql = IncomeExpenseAccountsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess, AccountDisplayType)
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    ''' <summary>The active accounts but undeposited funds, as "ID . name . type" (pJet: the Access form).</summary>
    Friend Shared Function IncomeExpenseAccountsSQL(ByVal pJet As Boolean, ByVal pAccountDisplayType As String) As String
        Dim _ssql As String
        If pJet Then
            If pAccountDisplayType = "-1" Then
                ' Both display forms join AccountID, AccountName and AccountTypeName with " . "
                ' and also return AccountID and the type name as separate columns.
                _ssql = "SELECT  AccountID & ' . ' & AccountName & ' . ' & AccountTypeName  AS ID, AccountID, AccountTypeName As [Account Type] "
            Else
                _ssql = "SELECT AccountID & ' . ' & AccountName & ' . ' & AccountTypeName  AS ID, AccountID, AccountTypeName As [Account Type] "
            End If
        Else
            If pAccountDisplayType = "-1" Then
                _ssql = "SELECT  AccountID + ' . ' + AccountName + ' . ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
            Else
                _ssql = "SELECT AccountID + ' . ' + AccountName + ' . ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
            End If
        End If
        _ssql = _ssql & "FROM AccountList "
        _ssql = _ssql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        _ssql = _ssql & " WHERE IsInActive <> -1"
        ' The undeposited funds account code is read from Session("cUnDepositedFundAccount") on
        ' each call, so this Shared builder needs a current HttpContext.
        _ssql += " AND AccountID <> '" + HttpContext.Current.Session("cUnDepositedFundAccount") + "'"
        _ssql = _ssql & " ORDER BY AccountID"
        _ssql = _ssql & ";"
        Return _ssql
    End Function
    Private Function GetBankAccounts(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        ' Runs the bank account list built by BankAccountsSQL for the current dialect.
        _ssql = BankAccountsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess, AccountDisplayType)
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    ''' <summary>The active bank and type 12 accounts but undeposited funds and 12010, as "ID . name | type" (pJet: the Access form).</summary>
    Friend Shared Function BankAccountsSQL(ByVal pJet As Boolean, ByVal pAccountDisplayType As String) As String
        Dim _ssql As String
        If pJet Then
            If pAccountDisplayType = "-1" Then
                _ssql = "SELECT  AccountID & ' . ' & AccountName & ' | ' & AccountTypeName  AS ID, AccountID, AccountTypeName As [Account Type] "
            Else
                _ssql = "SELECT AccountID & ' . ' & AccountName & ' | ' & AccountTypeName  AS ID, AccountID, AccountTypeName As [Account Type] "
            End If
        Else
            If pAccountDisplayType = "-1" Then
                _ssql = "SELECT  AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
            Else
                _ssql = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
            End If
        End If
        _ssql = _ssql & "FROM AccountList "
        _ssql = _ssql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ' Keeps active accounts of AccountTypeID 2 or 12, leaving out the session's undeposited
        ' funds account and account 12010.
        _ssql += " WHERE (AccountList.AccountTypeID=2 OR AccountList.AccountTypeID=12 ) AND IsInActive=0 AND AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "'" & " AND AccountID <> '" & "12010" & "' "
        _ssql = _ssql & "ORDER BY "
        ' The sort order comes from gf_SetAccountOrderBy(False), which the other account lists
        ' also use.
        _ssql = _ssql & gf_SetAccountOrderBy(False)
        _ssql = _ssql & ";"
        Return _ssql
    End Function

    Private Function GetAccounts(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable

        _ssql = AccountsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess, AccountDisplayType, _ExcludeZeroAccountType, _ShowActiveAccounts, _ExcludeUndepositedFundAccount)

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    ''' <summary>The accounts but type 10 and the selected account, as "ID . name | type"; the options default as the engine's own (pJet: the Access form).</summary>
    Friend Shared Function AccountsSQL(ByVal pJet As Boolean, ByVal pAccountDisplayType As String, Optional ByVal pExcludeZeroAccountType As Boolean = True,
                                       Optional ByVal pShowActiveAccounts As Boolean = False, Optional ByVal pExcludeUndepositedFundAccount As Boolean = True) As String
        Dim _ssql As String
        If pJet Then
            If pAccountDisplayType = "-1" Then
                _ssql = "SELECT  AccountID & ' . ' & AccountName &' | '& AccountTypeName  AS ID, AccountID, AccountName As [Account Type] "
            Else
                _ssql = "SELECT AccountID & ' . ' & AccountName  &' | '& AccountTypeName AS ID, AccountID, AccountName As [Account Type] "
            End If
        Else
            If pAccountDisplayType = "-1" Then
                _ssql = "SELECT  AccountID + ' . ' + AccountName +' | '+ AccountTypeName  AS ID, AccountID, AccountName As [Account Type] "
            Else
                _ssql = "SELECT AccountID + ' . ' + AccountName  +' | '+ AccountTypeName AS ID, AccountID, AccountName As [Account Type] "
            End If
        End If

        _ssql = _ssql & "FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
        ' Type 10 is always left out; type 0 only with pExcludeZeroAccountType, and inactive
        ' accounts only with pShowActiveAccounts.
        _ssql = _ssql & " WHERE AccountList.AccountTypeID <> 10  "
        If pExcludeZeroAccountType Then
            _ssql = _ssql & " AND  AccountList.AccountTypeID <> 0"
        End If
        If pShowActiveAccounts Then
            _ssql = _ssql & "  AND AccountList.IsInActive=0  "
        End If

        ' The account in Session("CurrentSelectedAccount") is left out when present and non-empty;
        ' the Nothing test comes first so a missing key adds nothing.
        If HttpContext.Current.Session("CurrentSelectedAccount") IsNot Nothing Then
            If HttpContext.Current.Session("CurrentSelectedAccount") <> "" Then
                _ssql += "  AND AccountList.AccountID <> '" & HttpContext.Current.Session("CurrentSelectedAccount") & "' "
            End If
        End If

        If pExcludeUndepositedFundAccount Then
            ' pExcludeUndepositedFundAccount False leaves that account in the list.
            _ssql += "  AND AccountList.AccountID <> '" + HttpContext.Current.Session("cUnDepositedFundAccount") + "'"
        End If

        _ssql = _ssql & " ORDER BY "
        _ssql = _ssql & gf_SetAccountOrderBy(False)
        _ssql = _ssql & ";"

        Return _ssql
    End Function

    Private Function GetDepositors(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        ' Runs the depositor list built by DepositorsSQL for the current dialect.
        _ssql = DepositorsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    ''' <summary>Active clients, employees and vendors, each row labelled with its kind (pJet: the Access form).</summary>
    Friend Shared Function DepositorsSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String
        If pJet Then
            ' Name rule: the company if set, else first and last name joined by a space with nulls
            ' as ''; if that gives a lone space the ID is shown instead. Client C1 with no company
            ' or names reads "C1 |. C1 |. label"; with first name Ann only, "C1 |. Ann  |. label".
            _ssql = "SELECT ClientID  , ClientID & ' |. ' & " _
                                 & "IIF( IIF(  IsNULL(ClientCompany),IIF( ISNULL( ClientFName),'',ClientFName) + ' ' + " _
                                 & "IIF( ISNULL( ClientLName),'',ClientLName)  , ClientCompany)=' ',ClientID , " _
                                 & "IIF(  IsNULL(ClientCompany),IIF( ISNULL( ClientFName),'',ClientFName) + ' ' + " _
                                 & "IIF( ISNULL( ClientLName),'',ClientLName)  , ClientCompany)) & ' |. ' &  '" & HttpContext.Current.Session("Client_CustomLabel") & "' AS ID " _
                                 & " FROM Client WHERE Status = 'Active'"
            ' UNION ALL appends active employees (isSUB = 0) and vendors (isSUB non-zero) under
            ' the same name rule, each labelled from its own session custom-label key, so equal
            ' IDs from different tables stay distinguishable.
            _ssql = _ssql & " UNION ALL "
            _ssql += "SELECT EmployeeID ,EmployeeID & ' |. ' & " _
                                 & "IIF( IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + " _
                                 & "IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany)=' ',EmployeeID , " _
                                 & "IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + " _
                                 & "IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany)) & ' |. ' &  '" & HttpContext.Current.Session("gs_Employee_CusLabels_0") & "'  " _
                                 & " AS ID  FROM Employee WHERE isSUB = 0 AND Status = 'Active'"
            _ssql = _ssql & " UNION ALL "
            _ssql += "SELECT EmployeeID  ,EmployeeID & ' |. ' & " _
                                 & "IIF( IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + " _
                                 & "IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany)=' ',EmployeeID , " _
                                 & "IIF(  IsNULL(EmpCompany),IIF( ISNULL( EmpFName),'',EmpFName) + ' ' + " _
                                 & "IIF( ISNULL( EmpLName),'',EmpLName)  , EmpCompany))  & ' |. ' &  '" & HttpContext.Current.Session("VNDRCustonLabel") & "' " _
                                 & " AS ID   FROM Employee WHERE isSUB <> 0 AND Status = 'Active'"
            _ssql = _ssql & ";"
        Else
            ' The SQL Server form nests ISNULL inside CASE to apply the same rule.
            _ssql = "SELECT ClientID  , ClientID + ' |. ' + CASE WHEN " _
                & "ISNull(ClientCompany,ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,''))=' ' THEN ClientID" _
                & " ELSE ISNull(ClientCompany,ISNull(ClientFName,'') + ' ' + ISNull(ClientLName,'')) END + ' |. ' +  '" & HttpContext.Current.Session("Client_CustomLabel") & "' AS ID FROM Client WHERE Status = 'Active'"
            _ssql = _ssql & " UNION ALL "
            _ssql += "SELECT EmployeeID ,EmployeeID + ' |. ' + CASE WHEN " _
                & "ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,''))=' ' THEN EMPloyeeID ELSE " _
                & "ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')) END + ' |. ' +  '" & HttpContext.Current.Session("gs_Employee_CusLabels_0") & "' AS ID FROM Employee WHERE isSUB = 0 AND Status = 'Active'"
            _ssql = _ssql & " UNION ALL "
            _ssql += "SELECT EmployeeID , EmployeeID + ' |. ' + CASE WHEN " _
                & "ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,''))=' ' THEN EMPloyeeID ELSE " _
                & "ISNull(EmpCompany,ISNull(EMPFName,'') + ' ' + ISNull(EMPLName,'')) END + ' |. ' +  '" & HttpContext.Current.Session("VNDRCustonLabel") & "' AS ID FROM Employee WHERE isSUB <> 0 AND Status = 'Active'"
            _ssql = _ssql & ";"
        End If

        Return _ssql
    End Function

    Private Function GetReconciliationAccounts(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        ' Runs the reconciliation list, which needs no dialect argument.
        _ssql = ReconciliationAccountsSQL()
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    ''' <summary>The active accounts that can be reconciled: not the tax, retainer, undeposited funds, 12010 and 3900 accounts nor the account types 0, 1, 3, 6, 8, 10, 14 and 15.</summary>
    Friend Shared Function ReconciliationAccountsSQL() As String
        Dim _ssql As String
        ' Written with + only and with no dialect switch, so both database types receive the same
        ' text.
        _ssql = "SELECT  AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID, AccountID, AccountName As [Account Type] FROM AccountList "
        _ssql = _ssql & " INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        _ssql = _ssql & " WHERE IsInActive=0 AND "
        ' Five account codes are read from session keys on each call, so the exclusions follow the
        ' current session's settings.
        _ssql += " AccountID <>'12010' AND  AccountID<>'" & HttpContext.Current.Session("cMainServiceTaxAccount") & "' AND  AccountID<>'" & HttpContext.Current.Session("cMainExpenseTaxAccount") & "' AND  AccountID<>'" & HttpContext.Current.Session("cServiceTaxAccount") & "' AND  AccountID<>'" & HttpContext.Current.Session("cExpenseTaxAccount") & "' AND  AccountID<>'" & HttpContext.Current.Session("cDefaultRetainerLiabilityAccount") & "' AND "
        ' The account type exclusions are fixed in the text and apply with every session.
        _ssql = _ssql & "AccountList.AccountTypeID <> 6 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 3 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 8 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 10 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 14 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 15 AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 0  AND "
        _ssql = _ssql & "AccountList.AccountTypeID <> 1  AND "
        _ssql += "AccountList.AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "' AND "
        _ssql = _ssql & "AccountList.AccountID <> '3900' "
        _ssql = _ssql & "ORDER BY "
        _ssql = _ssql & gf_SetAccountOrderBy(False)
        Return _ssql
    End Function
#End Region
    ''' <summary>
    ''' Builds one combined list: activity rows, optionally activity groups, UNION, expense rows,
    ''' optionally expense groups, sorted by ID. Each source follows employee control, project
    ''' control or saved filters like the separate lists, but no budget clause applies here.
    ''' </summary>
    Private Function GetItems() As DataTable
        Dim sbudet As String
        Dim sbudet1 As String
        If Not _SkipEmployeeControl Then
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                ' The third part is '1' for activities and '0' for expenses, followed by rate or
                ' cost, three tax rates, markup (blank for activities), the B/NB flag and the
                ' kind, so one split serves both row types.
                _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                    & " '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate  & " _
                    & " ' |. ' & case when ActivityBillable ='-1' then 'B' else 'NB' end & ' |. '& " _
                    & "'Activity' AS ID "
                _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
            Else
                _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + " _
                    & " '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                    & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + " _
                    & "' |. ' + case when ActivityBillable ='-1' then 'B' else 'NB' end + ' |. '+ " _
                    & "'Activity' AS ID "
                _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
            End If
        Else

            ' The ControlType 2 count is read before the project test, so it runs even with no
            ' project set; the condition below then ignores it.
            sbudet1 = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)

            ' Project-control rows replace the activity source with the project's own activities.
            If _CurrentProjectID <> "" And _ProjectControl And sbudet1 <> "0" Then
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                        & " '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. '" _
                        & " &  Tax3_Rate  &  ' |. ' & ' |. ' & case when ActivityBillable ='-1' then 'B' else 'NB' end & ' |. ' & " _
                        & "'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                Else
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + " _
                        & " '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                        & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + " _
                        & "' |. '+ case when ActivityBillable ='-1' then 'B' else 'NB' end + ' |. ' + " _
                        & "'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                End If
            Else
                ' Otherwise the active master activities, optionally narrowed by saved
                ' ACTIVITY_FILTERS, which attach to the activity part before the UNION.
                _ssql = ItemActivitiesSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)

                If _FiltersONOFF Then
                    _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn, False)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql & " AND (ActivityID IN(" & _FilterList & ")) "
                    End If
                End If
            End If

        End If

        ' The group helper starts with its own " UNION", so it can follow the activity part
        ' directly.
        If _ShowActivityExpenseGroup Then
            _ssql = _ssql & ItemActivityGroupsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)
        End If

        ' Plain UNION joins activities and expenses and removes identical rows; rows from the two
        ' parts never match, since their third parts and tags differ.
        _ssql = _ssql & " UNION "

        If Not _SkipEmployeeControl Then
            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' & " _
                    & " '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. '" _
                    & " &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' & case when ExpBillable ='-1' then 'B' else 'NB' end & ' |. ' & " _
                    & "'Expense' AS ID "
                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
            ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' + " _
                    & " '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                    & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' + " _
                    & " CAST(ExpMarkup AS nvarchar)  + ' |. ' + case when ExpBillable ='-1' then 'B' else 'NB' end + ' |. ' + " _
                    & " 'Expense' AS ID "
                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
            End If
        Else
            ' The expense part follows the same pattern with ControlType 3 and ProjectControl.
            sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
            If _CurrentProjectID <> "" And _ProjectControl And sbudet <> "0" Then
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' & " _
                        & " '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. '" _
                        & " &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' & case when ExpBillable ='-1' then 'B' else 'NB' end & ' |. ' & " _
                        & " 'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' + " _
                        & " '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                        & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' + " _
                        & " CAST(ExpMarkup AS nvarchar) + ' |. ' + case when ExpBillable ='-1' then 'B' else 'NB' end + ' |. ' + " _
                        & " 'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                End If
            Else
                ' Otherwise the active master expenses, optionally narrowed by saved
                ' EXPENSE_FILTERS attached to this part.
                _ssql = _ssql & ItemExpensesSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)

                If _FiltersONOFF Then
                    _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn, False)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql & " AND (ExpID IN(" & _FilterList & ")) "
                    End If
                End If
            End If
        End If

        If _ShowActivityExpenseGroup Then
            _ssql = _ssql & ItemExpenseGroupsSQL(_DataBaseType = BQWS_DataBaseType.MSAccess)
        End If

        If _ssql <> "" Then
            ' The whole union sorts by the ID alias, the only column name valid after a UNION.
            _ssql = _ssql & " ORDER BY ID ASC "
        End If

        _ssql = _ssql & ";"

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

    End Function

    ''' <summary>Active activities as items ("ID |. description |. 1 |. rate |. taxes |.  |. B/NB |. Activity"; pJet: the Access form).</summary>
    Friend Shared Function ItemActivitiesSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String
        If pJet Then
            _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                & " '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. '" _
                & " &  Tax3_Rate  &  ' |. ' & ' |. ' & case when ActivityBillable ='-1' then 'B' else 'NB' end & ' |. '  & " _
                & "'Activity' AS ID "
            ' Activities have no markup, so an empty part stands where expenses carry ExpMarkup,
            ' giving ten parts per row: ID, description, 1, rate, three taxes, blank, B/NB,
            ' Activity.
            _ssql = _ssql & " FROM Activity WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        Else
            _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + " _
                & " '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + " _
                & "' |. ' + case when ActivityBillable ='-1' then 'B' else 'NB' end + ' |. ' + " _
                & "'Activity' AS ID "
            _ssql = _ssql & " FROM Activity WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        End If
        Return _ssql
    End Function

    ''' <summary>The active activity groups as items, after a UNION (pJet: the Access form).</summary>
    Friend Shared Function ItemActivityGroupsSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String = ""
        If pJet Then
            ' Seven extra delimiters pad group rows to the same ten parts, so the 'ActivityGroup'
            ' tag lands in the tenth position like 'Activity'.
            _ssql = _ssql & " UNION SELECT AGID,AGID  & ' |. '  & 'Service'  & ' |. '  &" _
                & "  ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' & 'ActivityGroup' as ID  "
            _ssql = _ssql & " FROM ActivityGroup "

        Else
            _ssql = _ssql & " UNION SELECT AGID,AGID  + ' |. '  + 'Service' + ' |. '  +" _
                & "  ' |. ' + ' |. ' + ' |. ' + ' |. ' + ' |. ' + ' |. ' + ' |. ' + 'ActivityGroup' as ID  "
            _ssql = _ssql & " FROM ActivityGroup "
        End If
        ' One WHERE serves both dialects since it uses no dialect-specific syntax.
        _ssql = _ssql & "WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        Return _ssql
    End Function

    ''' <summary>Active expenses as items ("ID |. description |. 0 |. cost |. taxes |. markup |. B/NB |. Expense"; pJet: the Access form).</summary>
    Friend Shared Function ItemExpensesSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String = ""
        If pJet Then
            _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' & " _
                & " '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. '" _
                & " &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' & case when ExpBillable ='-1' then 'B' else 'NB' end & ' |. ' & " _
                & " 'Expense' AS ID "
            ' Expense rows also have ten parts: ID, description, 0, cost, three taxes, markup,
            ' B/NB, Expense.
            _ssql = _ssql & " FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        Else
            _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' + " _
                & " '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. '" _
                & " +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' + " _
                & " CAST(ExpMarkup AS nvarchar) + ' |. '  + case when ExpBillable ='-1' then 'B' else 'NB' end + ' |. ' + " _
                & " 'Expense' AS ID "
            _ssql = _ssql & " FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        End If
        Return _ssql
    End Function

    ''' <summary>The active expense groups as items, after a UNION (pJet: the Access form).</summary>
    Friend Shared Function ItemExpenseGroupsSQL(ByVal pJet As Boolean) As String
        Dim _ssql As String = ""
        If pJet Then
            ' Same padding as activity groups: 'Expense' in the second part and 'ExpenseGroup' in
            ' the tenth.
            _ssql = _ssql & " UNION SELECT XGID,XGID  & ' |. '  & 'Expense'  & ' |. '  &" _
                & "  ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' &  ' |. ' &  ' |. ' & 'ExpenseGroup' as ID  "
            _ssql = _ssql & " FROM ExpenseGroup "
        Else
            _ssql = _ssql & " UNION SELECT XGID,XGID  + ' |. '  + 'Expense'  + ' |. '  +" _
                & "  ' |. ' + ' |. ' + ' |. ' + ' |. ' +  ' |. ' + ' |. ' + ' |. ' + 'ExpenseGroup' as ID  "
            _ssql = _ssql & " FROM ExpenseGroup "
        End If
        _ssql = _ssql & "WHERE (IsInActive = 0 OR IsInActive IS NULL) "
        Return _ssql
    End Function

    ''' <summary>
    ''' Like GetExpenses, except that when employee control is skipped and project control is on,
    ''' Session("Viewby") decides whether CurrentProjectID names a project (ProjectControl) or an
    ''' employee (EmployeeControl). Errors are logged and Nothing is returned.
    ''' </summary>
    Private Function GetControlExpenses(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable
        Dim sBudgetID As String
        Dim sbudet As String = String.Empty
        Dim bUseEcFromBudgetOnly As Boolean = False
        Dim temp_table As DataTable
        Try

            sbudet = "0"
            sBudgetID = String.Empty

            If Not _SkipEmployeeControl Then
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT  [Expense].[ExpID]& ' |. ' & [Expense].[ExpDescription] & ' |. ' &  " _
                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + " _
                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" _
                                & _CurrentProjectID & "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & " _
                                        & "(IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  " _
                                        & "[ExpMarkUp] & ' |. ' & " _
                                        & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                        _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                    End If
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" _
                             & _CurrentProjectID & "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                        _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null) "
                    End If
                End If
            Else
                If _CurrentProjectID <> String.Empty Then
                    sBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection)
                    If sBudgetID.Length > 0 Then
                        bUseEcFromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ECfromBudgetOnly FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection))
                    End If
                End If

                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        ' This master form lists groups by XGName from ExpenseGroup without an
                        ' 'IsGroup' part.
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & " _
                                    & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                    & "[ExpMarkUp] & ' |. ' & " _
                                    & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null )UNION SELECT XGID , " _
                                    & " XGID & ' |. ' & XGName AS ID FROM ExpenseGroup WHERE IsInActive<> -1  "
                    Else
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & " _
                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                & "[ExpMarkUp] & ' |. ' & " _
                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) "
                    End If
                ElseIf _DataBaseType = BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) UNION SELECT DISTINCT ExpenseGroupDetail.XGID as ExpID," _
                             & "(ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail  "
                    Else
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                             & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                             & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) "
                    End If
                End If
                ' "0" until a control count is read.
                sbudet = 0

                If _ProjectControl = True Then
                    If _CurrentProjectID <> String.Empty Then
                        ' Viewby is compared with the project and employee custom labels held in
                        ' the session; if it matches neither, the count stays "0" and the master
                        ' list stands.
                        If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                            sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                        ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                            ' In employee view the count reads EmployeeControl rows whose
                            ' EmployeeID is the value passed as CurrentProjectID.
                            sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID ='" & _CurrentProjectID & "';", _Connection)
                        End If

                        If sbudet <> "0" Then
                            If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                    ' On the ProjectControl page, project view lists the project's
                                    ' expenses and their groups, and employee view lists the
                                    ' employee's linked expenses and their groups.
                                    If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                                        _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] +' |. ' & " _
                                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' + " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" _
                                                & _CurrentProjectID & "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                        _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=3)) "
                                    ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                                        _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] +' |. ' & " _
                                                & "(IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                                & "[ExpMarkUp] & ' |. ' + " _
                                                & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM employeeControl WHERE ControlType= 3 AND employeeID='" _
                                                & _CurrentProjectID & "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN employeeControl ON ExpenseGroupDetail.ExpID = employeeControl.ControlID"
                                        _ssql = _ssql & " WHERE (((employeeControl.employeeID)='" & _CurrentProjectID & "') AND ((employeeControl.ControlType)=3)) "
                                    End If
                                Else
                                    ' Other pages take the project's rows with B/NB from
                                    ' ProjectControl, whichever view is set.
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] +' |. ' & " _
                                               & "(IIf([ProjectControl].[Billable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  " _
                                               & "[ExpMarkUp] & ' |. ' + " _
                                               & "(IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            Else
                                If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                    If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                                            & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                                            & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" _
                                            & _CurrentProjectID & "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                        _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=3)) "
                                    ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END) " _
                                            & " + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + " _
                                            & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType= 3 AND  EmployeeID='" _
                                            & _CurrentProjectID & "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID =  EmployeeControl.ControlID"
                                        _ssql = _ssql & " WHERE ((( EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=3)) "
                                    End If
                                Else
                                    _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                                     & " + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + " _
                                     & "(CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The budget clause and saved filters follow the same rules as in GetExpenses.
            If sbudet = 0 And sBudgetID.Length <> 0 And bUseEcFromBudgetOnly = True Then
                Dim sExp As String = "AND ((ExpID IN (SELECT DISTINCT ExpID FROM BudgetExpense WHERE BudgetID = '" _
                      & sBudgetID & "')) OR (ExpID IN(SELECT ExpenseGroupDetail.ExpID FROM BudgetExpense INNER JOIN ExpenseGroupDetail ON BudgetExpense.XGID = ExpenseGroupDetail.XGID WHERE BudgetExpense.BudgetID = '" _
                         & sBudgetID & "'))) "
                _ssql = _ssql & sExp
            ElseIf sbudet = 0 And _FiltersONOFF = True Then

                _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (ExpID IN(" & _FilterList & ")) "
                End If
            End If

            If _ssql <> "" Then
                ' Every page sorts by the ID alias here.
                _ssql = _ssql & " ORDER BY ID ASC ;"
            End If

            temp_table = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            If Not temp_table Is Nothing Then
                GetControlExpenses = temp_table
            Else
                GetControlExpenses = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Activity counterpart of GetControlExpenses with ControlType 2; on error the Catch logs and
    ''' the function ends without a Return, so Nothing comes back.
    ''' </summary>
    Private Function GetControlActivities(Optional ByVal pCallingPage As BQWS_CallingPage = 100) As DataTable

        Dim sbudet As String = String.Empty
        Dim sBudgetID As String = String.Empty
        Dim bUseAcFromBudgetOnly As Boolean = False

        sBudgetID = String.Empty
        sbudet = "0"

        Try

            If Not _SkipEmployeeControl Then
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID, ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                            & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                            & _CurrentProjectID & "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID FROM ActivityGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2)) "
                    Else
                        _ssql = "SELECT Activity.ActivityID, Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & " _
                          & "(IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                Else
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID, ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                              & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                              & _CurrentProjectID & "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID  + ' |. ' + 'Service'  + ' |. ' + 'IsGroup' AS ID FROM ActivityGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2)) "
                    Else
                        _ssql = "SELECT Activity.ActivityID, Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END) " _
                              & " + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" & _CurrentUserLoggedIn & "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If
            Else
                If _CurrentProjectID <> String.Empty Then
                    sBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection)
                    If sBudgetID.Length > 0 Then
                        bUseAcFromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ACfromBudgetOnly FROM Project WHERE ProjectID =" & "'" & _CurrentProjectID & "';", _Connection))
                    End If
                End If
                If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        ' With groups, both master forms list ActivityGroup rows by AGDesc with no
                        ' 'IsGroup' part.
                        _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                                  & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity " _
                                  & "UNION Select AGID ,  AGID & ' |. ' & AGDesc AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                    Else
                        _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                                  & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  WHERE IsInActive<>-1"
                    End If
                Else
                    If pCallingPage = BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                                  & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity " _
                                  & "UNION Select AGID ,  AGID  + ' |. ' + AGDesc AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                    Else
                        _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                                  & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  WHERE IsInActive<>-1"
                    End If
                End If

                sbudet = 0
                If _CurrentProjectID <> "" And _ProjectControl Then
                    ' As in GetControlExpenses, Session("Viewby") picks ProjectControl or
                    ' EmployeeControl for the count.
                    If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                        sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" & _CurrentProjectID & "';", _Connection)
                    ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                        sbudet = gf_ExecuteQueryScalar("SELECT Count(*) FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID ='" & _CurrentProjectID & "';", _Connection)
                    End If

                    If sbudet <> "0" Then
                        If _DataBaseType = BQWS_DataBaseType.MSAccess Then
                            If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                                                & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" _
                                                & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=2))"
                                ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & " _
                                               & "(IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                                               & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID"
                                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2))"
                                End If
                            Else
                                ' Other pages take the project's activities with B/NB from
                                ' ProjectControl.
                                _ssql = "SELECT  [Activity].[ActivityID]&' |. '& [Activity].[ActivityDescription] &' |. ' & " _
                                        & "(IIf([ProjectControl].[Billable]= -1,'B','NB')) &' |. ' &  AC_MinHours AS ID "
                                _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                            End If
                        Else
                            If pCallingPage = BQWS_CallingPage.ProjectControl Then
                                If HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Project_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                                    & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" _
                                    & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" & _CurrentProjectID & "') AND ((ProjectControl.ControlType)=2))"
                                ElseIf HttpContext.Current.Session("Viewby") = HttpContext.Current.Session("gs_Employee_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) " _
                                    & "+ ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" _
                                    & _CurrentProjectID & "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID"
                                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" & _CurrentProjectID & "') AND ((EmployeeControl.ControlType)=2))"
                                End If
                            Else
                                _ssql = "SELECT  [Activity].[ActivityID]+' |. '+[Activity].[ActivityDescription] +' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                                _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" & _CurrentProjectID & "' AND (isInActive=0 OR isInActive Is Null)"
                            End If
                        End If
                    End If
                End If
            End If

            ' Budget-only clause or saved ACTIVITY_FILTERS, as in GetActivities.
            If sbudet = "0" And sBudgetID IsNot String.Empty And bUseAcFromBudgetOnly = True Then
                Dim sAct As String = " AND ((ActivityID IN(SELECT DISTINCT ActivityID FROM BudgetActivity WHERE BudgetID = '" _
                      & sBudgetID & "')) OR (ActivityID IN(SELECT ActivityGroupDetail.ActivityID FROM BudgetActivity INNER JOIN ActivityGroupDetail ON BudgetActivity.AGID = ActivityGroupDetail.AGID WHERE BudgetActivity.BudgetID = '" _
                         & sBudgetID & "')))"
                _ssql = _ssql & sAct
            ElseIf sbudet = "0" And _FiltersONOFF = True Then
                _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (ActivityID IN(" & _FilterList & ")) "
                End If
            End If

            If _ssql <> "" Then
                _ssql = _ssql & " ORDER BY ID ASC "
            End If

            Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Function

    ''' <summary>
    ''' Project list for control pages: starts from GenerateQueryForProject; the supervisor gets it
    ''' sorted and unfiltered, others may be limited to managed projects before project control and
    ''' saved filters apply as in GetProjects. It reads the user from Session("gs_UserID") and keeps
    ''' the MaximumRecords property.
    ''' </summary>
    Private Function GetControlProject() As DataTable

        Dim Temp_table As DataTable

        _ssql = GenerateQueryForProject()
        ' The supervisor check reads Session("gs_UserID") upper-cased, so any casing of
        ' "supervisor" returns the base list at once.
        If HttpContext.Current.Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            If _ssql <> "" Then
                _ssql = _ssql & " ORDER BY Project.ProjectID ASC "
            End If
            Temp_table = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
            Return Temp_table
        ElseIf RestrictToManager = False Then
            If HttpContext.Current.Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                _ssql += " AND  (Project.EmployeeID='" & HttpContext.Current.Session("gs_UserID").ToUpper & "') "
            End If
        End If
        If _SkipEmployeeControl Then
            If _ProjectControl Then
                If _CurrentEmployeeID <> "" Then

                    ' With project control and an employee set, the whole query is replaced by the
                    ' same two-part union as in GetProjects, without calling-page tests and always
                    ' ID first, so any manager clause added above is dropped.
                    _ssql = "SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                    _ssql = _ssql & " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                    If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                        _ssql = _ssql & "WHERE " & ActiveStatus() & " "
                    ElseIf _Status = BQWS_Status.All Then
                    ElseIf _Status = BQWS_Status.InActive Then
                        _ssql = _ssql & "WHERE (ProjectStatus = 'InActive')  "
                    End If
                    _ssql = _ssql & " AND (((ProjectControl.ProjectID) Is Not Null) AND ((ProjectControl.ControlType)=1) AND ((ProjectControl.ControlID)='" & Replace(_CurrentEmployeeID, "'", "''") & "')) "

                    _ssql = _ssql & " UNION SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID , Project.ProjectID, Project.ProjectName"
                    _ssql = _ssql & " FROM Project LEFT JOIN (SELECT ProjectControl.ProjectID FROM ProjectControl WHERE ControlType=1) dProjectControl ON Project.ProjectID = dProjectControl.ProjectID "
                    If _Status = BQWS_Status.Active OrElse _Status = BQWS_Status.ActiveAndPending Then
                        _ssql = _ssql & " WHERE " & ActiveStatus() & "  "
                    ElseIf _Status = BQWS_Status.All Then
                    ElseIf _Status = BQWS_Status.InActive Then
                        _ssql = _ssql & " WHERE (ProjectStatus = 'InActive') "
                    End If
                    _ssql = _ssql & "  AND  (((dProjectControl.ProjectID) Is  Null)) "

                End If
            End If
            ' Saved PROJ_FILTERS apply as in GetProjects.
            If Not _ProjectControl Then
                If _FiltersONOFF Then
                    _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                    If _FilterList.EndsWith(",") Then
                        _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                    End If
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql & "AND (Project.ProjectID IN(" & _FilterList & ")) "
                    End If

                End If
            ElseIf _FiltersONOFF Then
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.EndsWith(",") Then
                    _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                End If
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (Project.ProjectID IN(" & _FilterList & ")) "
                End If
            End If
        Else
            If _FiltersONOFF Then
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn, False)
                If _FilterList.EndsWith(",") Then
                    _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                End If
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql & " AND (Project.ProjectID IN(" & _FilterList & ")) "
                End If
            End If
        End If

        ' ProjectID sorting is added after every clause, including the union.
        If _ssql <> "" Then
            _ssql = _ssql & " ORDER BY Project.ProjectID ASC "
        End If

        Temp_table = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
        Return Temp_table

    End Function
    ''' <summary>
    ''' Public entry point: stores status, calling page, argument, view-by and group flag in fields
    ''' before dispatch, because the Get methods read those fields rather than parameters; each call
    ''' therefore replaces the previous call's values. An unmatched TableName returns Nothing.
    ''' </summary>
    Public Function GetDataTable(ByVal TableName As BQWS_TableName, ByVal Status As BQWS_Status, Optional ByVal pCallingPage As BQWS_CallingPage = BQWS_CallingPage.None, _
                                 Optional ByVal pArgument As String = "", Optional ByVal pViewBy As Integer = 999, _
                                 Optional ByVal pShowActivityGroup As Boolean = True) As DataTable
        _Status = Status
        _CallingPage = pCallingPage
        _Arguments = pArgument
        _TEViewBy = pViewBy
        ' pShowActivityGroup affects only GetItems.
        _ShowActivityExpenseGroup = pShowActivityGroup

        ' Each list name maps to one Get method; the employee-type lists share GetEmpVenData and
        ' differ only in the code passed.
        If TableName = BQWS_TableName.Activities Then
            Return GetActivities(_CallingPage)
        ElseIf TableName = BQWS_TableName.Employees Then
            Return GetEmpVenData("E", _CallingPage)
        ElseIf TableName = BQWS_TableName.EmpVen Then
            Return GetEmpVenData("EV", _CallingPage)
        ElseIf TableName = BQWS_TableName.EmpVenGroup Then
            Return GetEmpVenData("EVG", _CallingPage)
        ElseIf TableName = BQWS_TableName.EmpGroup Then
            Return GetEmpVenData("EG", _CallingPage)
        ElseIf TableName = BQWS_TableName.Expenses Then
            Return GetExpenses(_CallingPage)
        ElseIf TableName = BQWS_TableName.Projects Then
            Return GetProjects(_CallingPage)
        ElseIf TableName = BQWS_TableName.Vendors Then
            Return GetEmpVenData("V", _CallingPage)
        ElseIf TableName = BQWS_TableName.EmpVenClient Then
            Return GetEmpVenData("EVC", _CallingPage)
        ElseIf TableName = BQWS_TableName.Items Then
            ' GetItems takes no calling page; its result depends only on the context fields.
            Return GetItems()
        ElseIf TableName = BQWS_TableName.ControlActivity Then
            Return GetControlActivities(_CallingPage)
        ElseIf TableName = BQWS_TableName.ControlExpenses Then
            Return GetControlExpenses(_CallingPage)
        ElseIf TableName = BQWS_TableName.ControlProject Then
            Return GetControlProject()
        ElseIf TableName = BQWS_TableName.IncomeExpenseAccount Then
            Return GetIncomeExpenseAccount(_CallingPage)
        ElseIf TableName = BQWS_TableName.BankAccount Then
            Return GetBankAccounts(_CallingPage)
        ElseIf TableName = BQWS_TableName.Accounts Then
            Return GetAccounts(_CallingPage)
        ElseIf TableName = BQWS_TableName.Depositor Then
            Return GetDepositors(_CallingPage)
        ElseIf TableName = BQWS_TableName.ReconciliationAccounts Then
            Return GetReconciliationAccounts(_CallingPage)
        Else
            Return Nothing
        End If
    End Function

End Class

#End Region

End Namespace
