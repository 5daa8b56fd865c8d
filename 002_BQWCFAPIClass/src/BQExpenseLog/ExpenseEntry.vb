' Keeps one expense log entry in fields, loads it from the ExpenseLog table, and inserts, updates
' or deletes it while shifting the project's stored expense totals by the difference. Before
' writing, inserts and updates apply date-window rules, project blocks, control-unit limits,
' expense-type and fee-schedule defaults, the charge calculation and the contract-amount lock;
' updates redo most defaults only when project or expense type changed. Callers set ProjectTable,
' ExpenseTable and EmployeeTable first, since their first rows supply IDs and rules. From version
' 16 writes also call an accounting object over a second OLE DB connection. Outcomes come back
' through ReturnMessage, ErrorMessage and a Boolean result.
Imports System.Web
Imports System.Data.SqlClient
Imports BQWCFAPIClass.BQTimeEntry
Namespace BQExpenseLog
Public Class ExpenseEntry

    ''' <summary>
    ''' Empty until loaded or saved; SaveRecord replaces it with the stored GUID text, and the
    ''' update, delete and totals queries all look the row up by it.
    ''' </summary>
    Private _ELID As String = String.Empty
    Public _ELNewEntry As Boolean = False
    Private _EmployeeID As String = String.Empty
    Private _ProjectID As String = String.Empty
    Private _ExpID As String = String.Empty
    Private _ELDescription As String = String.Empty
    Private _ELCost As Double = 0.0
    Private _ELMarkup As Double = 0.0
    ''' <summary>
    ''' Uses -1 for yes and 0 for no, as the other Integer flags here do; the default -1 makes a new
    ''' entry billable unless the caller or the project type turns it off.
    ''' </summary>
    Private _ELBillable As Integer = -1
    Private _ELChgAmt As Double = 0.0
    Private _ELMemo As String = String.Empty
    Private _ELBilled As String = String.Empty
    ''' <summary>
    ''' Nothing for a Date is DateTime.MinValue, so an unset ELDate lies far in the past and fails
    ''' the prior-days limit unless AllowExpenseEntryOverPriorPastDate is True.
    ''' </summary>
    Private _ELDate As Date = Nothing
    Private _TransactionID As String = String.Empty
    Private _ELUnits As Double = 0.0
    Private _TransNumOld As String = String.Empty
    ''' <summary>
    ''' -1 when a memo exists and 0 when not; the Memo setter, InsertExpenseLog and
    ''' UpdateExpenseEntry keep it in step with _ELMemo, and UpdateExpenseEntry reads it when
    ''' deciding on a journal note.
    ''' </summary>
    Private _ELMemoFlag As Integer = -1
    Private _ELPosted As Integer = 0
    Private _ELFlag1 As Integer = 0
    Private _ELFlag2 As Integer = 0
    Private _ELFlag3 As Integer = 0
    Private _ELTax1 As Double = 0.0
    Private _ELTax2 As Double = 0.0
    Private _ELTax3 As Double = 0.0
    Private _ELTaxFlag As Integer = -1
    Private _Reimbursable As Integer = 0
    Private _ELPaid As Double = 0.0
    Private _isSub As Integer = 0
    Private _IsProduct As Integer = 0
    Private _LastUpdated As Date = Nothing
    Private _QBLinkID As String = String.Empty
    Private _ApprovedBy As String = String.Empty
    Private _ApprovalStatus As Integer = 0
    ''' <summary>
    ''' Written unchanged into new rows by SaveRecord; GetExpenseEntryDetails sets it to 0.0 when
    ''' the stored column is null, not back to 1.0.
    ''' </summary>
    Private _WUD As Double = 1.0
    Private _SBALinkID As String = String.Empty
    Private _PTLinkID As String = String.Empty
    Private _MYOBLinkID As Integer
    Private _DatePaid As Date = Nothing
    ''' <summary>
    ''' 99 marks "not set": SaveRecord writes these two columns only when they differ from 99,
    ''' leaving the database default otherwise. Because any nonzero Integer converts to True, the
    ''' Boolean properties read 99 as True, and SaveRecord's journal test treats 99 as on.
    ''' </summary>
    Private _ShowMemoOnInvoice As Integer = 99
    Private _ShowMemoOnJournal As Integer = 99
    Private _VendorBillID As String = String.Empty
    ''' <summary>
    ''' Nothing until set; SaveRecord writes ExpType only when it is not Nothing, and
    ''' UpdateExpenseEntry stores NULL when it is empty.
    ''' </summary>
    Private _ExpType As String
    Private _Other1 As String = String.Empty
    Private _Other2 As String = String.Empty
    Private _Other3 As String = String.Empty
    Private _Other4 As String = String.Empty
    Private _Other5 As String = String.Empty
    Private _Other6 As String = String.Empty
    Private _CreatedOn As Date = Nothing
    Private _LineNumber As Integer = 0
    ''' <summary>
    ''' -1 marks a billable entry on a project whose expenses are not part of the contract; it
    ''' decides whether the entry counts in ff_ContractAmountSpentByCurrentEntry and
    ''' fp_OriginalAmount.
    ''' </summary>
    Private _ELXtra As Integer = 0


    Private _Connection As SqlConnection = Nothing
    ''' <summary>
    ''' Chooses the ELID literal in UpdateExpenseEntry and fp_RedoProjectAmtsChg: braced GUID syntax
    ''' for MSAccess, a quoted braced string for SQL.
    ''' </summary>
    Private _databaseType As DataBaseType = DataBaseType.MSAccess


    ''' <summary>
    ''' _ds_EL holds the table loaded by GetExpenseEntryDetails; _dt_EL, _da_EL and _cb_EL are the
    ''' working rows and the adapter and builder that write them, replaced together by
    ''' GetELDataTableSchema.
    ''' </summary>
    Private _ds_EL As DataSet = Nothing
    Private _dt_EL As DataTable = Nothing
    ''' <summary>
    ''' GetExpenseEntryDetails also replaces _da_EL, so the adapter UpdateExpenseEntry writes with
    ''' is the one built when it reloads the row.
    ''' </summary>
    Private _da_EL As SqlDataAdapter = Nothing
    Private _cb_EL As SqlCommandBuilder = Nothing

    ''' <summary>
    ''' Only row 0 of each table is read: ProjectTable supplies rule columns such as PreventEL,
    ''' NoTax, AutoApproveEL, ExpPartofContract and the stored totals; ExpenseTable supplies default
    ''' memo, rates, Other fields and ClassID; EmployeeTable supplies AutoApproveExpense.
    ''' </summary>
    Private _ProjectTable As DataTable = Nothing
    Private _ExpenseTable As DataTable = Nothing
    Private _EmployeeTable As DataTable = Nothing

    Private _ErrorMessage As String = String.Empty
    Private _ReturnMessage As String = String.Empty
    ''' <summary>
    ''' Comma-separated GUIDs handed out by InsertExpenseLog; each call clears it first, so
    ''' afterwards it holds that call's GUID.
    ''' </summary>
    Private _InsertedGUIDArray As String = String.Empty
    ''' <summary>
    ''' Chooses between counting all entries or only billable ones in the contract-spent checks, and
    ''' is passed on to gp_ContractAmountSpent.
    ''' </summary>
    Private _EvaluateTEBillableOnly As Boolean = False
    ''' <summary>
    ''' Set True when the contract-amount lock refuses a save; nothing in this class resets it.
    ''' </summary>
    Public lb_NeedsRefresh As Boolean = False

    ''' <summary>
    ''' A percentage treated as already included in ELCost; fp_CalcELChgAmt divides it out, so rate
    ''' 10 turns a cost×units of 110 into 100 before markup.
    ''' </summary>
    Private _PurchaseTaxRate As Double = 0.0
    Private _ELPurchaseTaxFlag As Boolean = False
    Private _Classification As String = String.Empty
    Private _gsUserID As String = String.Empty
    Private _IncomeAccountID As String = String.Empty
    Private _ExpenseAccountID As String = String.Empty
    ''' <summary>
    ''' Gates behaviour by level: above 12 account IDs and currency columns are written, above 14
    ''' Other4–Other6 are used, from 16 the control-unit limit, ClassID and accounting calls run,
    ''' and above 16 the project start-date rule applies.
    ''' </summary>
    Private _WebSuiteVersion As Integer = 12


    ''' <summary>
    ''' Holds "True" or "False" text behind a Boolean property; VB converts in both directions, so
    ''' the default reads as False.
    ''' </summary>
    Private __allowExpenseEntryOverPriorPastDate As String = "False"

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
            Billable = _ELBillable
        End Get
        Set(ByVal pELBillable As Integer)
            _ELBillable = pELBillable
        End Set
    End Property

    Public Property ProjectTable() As DataTable
        Get
            ProjectTable = _ProjectTable
        End Get
        Set(ByVal pProjectTable As DataTable)
            _ProjectTable = pProjectTable
            ' Also copies ProjectID from the first row, so the table needs at least one row and
            ' overrides any ProjectID set before it.
            _ProjectID = _ProjectTable.Rows(0)("ProjectID")

        End Set
    End Property

    Public Property ExpenseTable() As DataTable
        Get
            ExpenseTable = _ExpenseTable
        End Get
        Set(ByVal pExpenseTable As DataTable)
            ' An empty table is ignored, leaving the previous table and ExpenseID in place.
            If pExpenseTable.Rows.Count > 0 Then

                _ExpenseTable = pExpenseTable
                _ExpID = _ExpenseTable.Rows(0)("ExpID")
            End If
        End Set
    End Property


    Public Property EmployeeTable() As DataTable
        Get
            EmployeeTable = _EmployeeTable
        End Get
        Set(ByVal pEmployeeTable As DataTable)
            _EmployeeTable = pEmployeeTable
            ' Like ProjectTable, copies EmployeeID from the first row and needs that row to exist.
            _EmployeeID = _EmployeeTable.Rows(0)("EmployeeID")
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = _ELDescription
        End Get
        Set(ByVal pELDescription As String)
            _ELDescription = pELDescription
        End Set
    End Property
    Public Property ELID() As String
        Get
            ELID = _ELID
        End Get
        Set(ByVal pELID As String)
            _ELID = pELID
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            EmployeeID = _EmployeeID
        End Get
        Set(ByVal pEmployeeID As String)
            _EmployeeID = pEmployeeID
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
    Public Property ProjectID() As String
        Get
            ProjectID = _ProjectID
        End Get
        Set(ByVal pProjectID As String)
            _ProjectID = pProjectID
        End Set
    End Property
    Public Property ExpenseID() As String
        Get
            ExpenseID = _ExpID
        End Get
        Set(ByVal pExpID As String)
            _ExpID = pExpID
        End Set
    End Property
    Public Property ELDate() As Date
        Get
            ELDate = _ELDate
        End Get
        Set(ByVal pELDate As Date)
            _ELDate = pELDate
        End Set
    End Property

    Public Property CreatedOn() As Date
        Get
            CreatedOn = _CreatedOn
        End Get
        Set(ByVal pCreatedOn As Date)
            _CreatedOn = pCreatedOn
        End Set
    End Property
    Public Property DatePaid() As Date
        Get
            DatePaid = _DatePaid
        End Get
        Set(ByVal pDatePaid As Date)
            _DatePaid = pDatePaid
        End Set
    End Property
    Public Property Memo() As String
        Get
            Memo = _ELMemo
        End Get
        Set(ByVal pELMemo As String)
            _ELMemo = pELMemo
            ' Keeps the flag in step with the text: "" gives 0, any text gives -1.
            If _ELMemo.Length > 0 Then
                _ELMemoFlag = -1
            Else
                _ELMemoFlag = 0
            End If
        End Set
    End Property
    Public Property Flag1() As Integer
        Get
            Flag1 = _ELFlag1
        End Get
        Set(ByVal pELFlag1 As Integer)
            _ELFlag1 = pELFlag1
        End Set
    End Property
    Public Property Flag2() As Integer
        Get
            Flag2 = _ELFlag2
        End Get
        Set(ByVal pELFlag2 As Integer)
            _ELFlag2 = pELFlag2
        End Set
    End Property
    Public Property Flag3() As Integer
        Get
            Flag3 = _ELFlag3
        End Get
        Set(ByVal pELFlag3 As Integer)
            _ELFlag3 = pELFlag3
        End Set
    End Property
    Public Property Tax1() As Double
        Get
            Tax1 = _ELTax1
        End Get
        Set(ByVal pELTax1 As Double)
            _ELTax1 = pELTax1
        End Set
    End Property
    Public Property Tax2() As Double
        Get
            Tax2 = _ELTax2
        End Get
        Set(ByVal pELTax2 As Double)
            _ELTax2 = pELTax2
        End Set
    End Property
    Public Property Tax3() As Double
        Get
            Tax3 = _ELTax3
        End Get
        Set(ByVal pELTax3 As Double)
            _ELTax3 = pELTax3
        End Set
    End Property

    Public Property ExpenseLogTaxFlag() As Integer
        Get
            ExpenseLogTaxFlag = _ELTaxFlag
        End Get
        Set(ByVal pELTaxFlag As Integer)
            _ELTaxFlag = pELTaxFlag
        End Set
    End Property
    Public Property ApprovedBy() As String
        Get
            ApprovedBy = _ApprovedBy
        End Get
        Set(ByVal pApprovedBy As String)
            _ApprovedBy = pApprovedBy
        End Set
    End Property

    Public Property ApprovalStatus() As Integer
        Get
            ApprovalStatus = _ApprovalStatus
        End Get
        Set(ByVal _pApprovalStatus As Integer)
            _ApprovalStatus = _pApprovalStatus
        End Set
    End Property

    ''' <summary>
    ''' Backed by an Integer: True stores -1 and False 0, and reading turns any nonzero value, the
    ''' 99 default included, into True.
    ''' </summary>
    Public Property ShowMemoOnInvoice() As Boolean
        Get
            Return _ShowMemoOnInvoice
        End Get
        Set(ByVal value As Boolean)
            _ShowMemoOnInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Same Integer backing as ShowMemoOnInvoice; UpdateExpenseEntry adds a journal note when this
    ''' is nonzero and the memo flag is set.
    ''' </summary>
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
            VendorBillID = _VendorBillID
        End Get
        Set(ByVal pVendorBillID As String)
            _VendorBillID = pVendorBillID
        End Set

    End Property

    Public Property IsSub() As Integer
        Get
            IsSub = _isSub
        End Get
        Set(ByVal pIsSub As Integer)
            _isSub = pIsSub
        End Set
    End Property


    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get

    End Property
    Public ReadOnly Property ReturnMessage() As String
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
    Public Property ELChargeAmt() As Double
        Get
            Return _ELChgAmt
        End Get
        Set(ByVal pELChgAmt As Double)
            _ELChgAmt = pELChgAmt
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
    ''' <summary>
    ''' The field is Double but the property is Integer, so values are rounded to whole numbers on
    ''' the way in and out.
    ''' </summary>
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

    ''' <summary>
    ''' Backed by a Boolean: any nonzero value sets it True, and reading returns -1 or 0.
    ''' </summary>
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

    Public Property PurchaseTaxFlag() As Boolean
        Get
            Return _ELPurchaseTaxFlag
        End Get
        Set(ByVal value As Boolean)
            _ELPurchaseTaxFlag = value
        End Set
    End Property

    Public Property gsUserID() As String
        Get
            Return _gsUserID
        End Get
        Set(ByVal value As String)
            _gsUserID = value
        End Set
    End Property

    ''' <summary>
    ''' When True, fp_CheckExpenseEntryPriorPastDateRule passes every date without reading the day
    ''' limits.
    ''' </summary>
    Public Property AllowExpenseEntryOverPriorPastDate() As Boolean
        Get
            Return __allowExpenseEntryOverPriorPastDate
        End Get
        Set(ByVal value As Boolean)
            __allowExpenseEntryOverPriorPastDate = value
        End Set
    End Property

    ''' <summary>
    ''' Needs a usable connection at once: the always-false filter 1=2 fetches ExpenseLog's columns
    ''' with no rows into _dt_EL and prepares the adapter and builder. With this overload the
    ''' version stays at 12.
    ''' </summary>
    Public Sub New(ByVal Connection As SqlConnection, ByVal DatabaseType As DataBaseType)
        MyBase.new()

        _Connection = Connection
        _databaseType = DatabaseType

        _ds_EL = New DataSet
        _dt_EL = New DataTable
        GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE 1=2")

    End Sub


    Public Sub New(ByVal Connection As SqlConnection, ByVal DatabaseType As DataBaseType, ByVal WebSuiteVersion As Integer)
        ' Chains to the first constructor, so the schema load happens before the version is set.
        Me.New(Connection, DatabaseType)
        _WebSuiteVersion = WebSuiteVersion

    End Sub

    ''' <summary>
    ''' Replaces the adapter and command builder for the given query and fills _dt_EL with its rows.
    ''' </summary>
    Private Sub GetELDataTableSchema(ByVal sql As String)
        _da_EL = New SqlDataAdapter(sql, _Connection)
        ' Clear drops rows but keeps the columns already loaded, so each fill adds the queried
        ' rows to the existing layout.
        _dt_EL.Clear()
        Call _da_EL.Fill(_dt_EL)

        If Not _cb_EL Is Nothing Then _cb_EL = Nothing
        ' The builder derives INSERT, UPDATE and DELETE from the adapter's SELECT, which must
        ' return the key column; SELECT * does.
        _cb_EL = New SqlCommandBuilder(_da_EL)

        ' OverwriteChanges makes the generated UPDATE and DELETE match on the key alone, so a row
        ' changed elsewhere since loading is overwritten instead of raising a concurrency error.
        _cb_EL.ConflictOption = ConflictOption.OverwriteChanges

    End Sub
    ''' <summary>
    ''' Deletes by the given ELID without the billed, date, vendor-bill and paid-link checks of the
    ''' parameterless overload. Loading the row first fills the fields the totals adjustment needs;
    ''' an unknown ELID only sets ReturnMessage.
    ''' </summary>
    Public Sub DeleteExpenseEntry(ByVal ELID As Object)


        If GetExpenseEntryDetails(ELID) Then
            ' GetExpenseEntryDetails leaves _ELID alone, and fp_RedoProjectAmtsChg finds the
            ' stored row by it, so it is assigned before that call.
            _ELID = ELID
            Call gp_SetDecFormat(_Connection)

            ' Must run before the DELETE because it reads the stored billable flag, cost×units and
            ' charge to subtract; lb_Delete True adds nothing back. Starting totals come from
            ' ProjectTable, so it must hold this entry's project.
            Call fp_RedoProjectAmtsChg(False, True)
            ' The GUID is matched as braced text inside a quoted literal.
            Call gf_ExecuteQuery("DELETE FROM ExpenseLog WHERE ELID='{" & fp_SqlText(ELID) & "}'", _Connection, True, False)
            _ReturnMessage = "Data deleted successfully."

            ' Removes the entry's workflow records once the row is gone.
            gf_DeleteFromWorkFlow(_Connection, enTables.ExpenseLog, ELID, True, Nothing, Nothing)

        End If
    End Sub
    Public Sub DeleteExpenseEntry()
        ' Works on the ELID property, so it must be set first. Checks run in order, billed status,
        ' date window, linked vendor bill, paid accounting link, and the first failure sets
        ' ReturnMessage and changes nothing.
        If GetExpenseEntryDetails(ELID) Then

            ' "P" and "B" block deletion; a null stored value was loaded as "N" and passes.
            If Not ELBilled = "" AndAlso (ELBilled = "P" Or ELBilled = "B") Then
                _ReturnMessage = "Billed expense entry cannot be deleted."
                Exit Sub
            End If

            ' A failure leaves the rule's own message in ReturnMessage and deletes nothing.
            If fp_CheckExpenseEntryPriorPastDateRule() Then
                '++++ BQWebSuite Ver 16< changes
                '//These changes are made to avoid the situations in which Expense entry should not be deleted under below condition
                '//The Linked Vendor Bill is not deleted but the Expense entry is still being deleted which leads to error.
                'If BQWebSuite Ver 16<,  VendorBillID should be blank on ExpenseLog table for the Expense entry to be deleted.  
                If _WebSuiteVersion >= 16 Then
                    ' The join returns the VendorBillID only when the entry points to a bill whose
                    ' IsSystem is not -1; with no bill the NULL comparison drops the row, the
                    ' scalar is empty and deletion goes on.
                    If Not gf_ExecuteQueryScalar("SELECT ExpenseLog.VendorBillID From ExpenseLog LEFT JOIN VendorBill VB ON ExpenseLog.VendorBillID=VB.VendorBillID WHERE VB.IsSystem<>-1 AND ELID='{" & fp_SqlText(_ELID) & "}'", _Connection, True) = "" Then
                        _ReturnMessage = "Expense entry cannot be deleted as it is linked to  Vendor Bill"
                        Exit Sub
                    End If
                End If

                '++++ Remedy Ticket No: S0058611
                '//Prevention of Deleting Expense Entry that (even in WELLEZA 2022) is getting reimbursed by an AP Transaction that is
                '//linked to a Check Transaction by reading the AP Transaction record for the Expense Entry ELID
                If _WebSuiteVersion >= 16 Then
                    Dim oconn As OleDb.OleDbConnection

                    ' The accounting object takes an OleDbConnection, so one is built from the
                    ' same connection string with a provider prefix and closed again before the
                    ' result is acted on.
                    oconn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)
                    oconn.Open()
                    Dim objAccounts As BQAccounting2017.BQAccounting.BQAccounting
                    objAccounts = New BQAccounting2017.BQAccounting.BQAccounting("SQL", oconn, "C:\VelroVioData\AppLog\" & oconn.Database)
                    objAccounts.Connection = oconn
                    objAccounts.DataProvider = "SQL"
                    Dim lsVendorBillID As String = ""
                    Dim lsCheckID As String = ""
                    ' Fills lsVendorBillID or lsCheckID by reference; the message names the bill
                    ' when one came back, otherwise the check.
                    Dim lbLinkedToPaidAP As Boolean = objAccounts.IsLinkedToPaidAP(ELID, lsVendorBillID, lsCheckID)
                    oconn.Close()
                    oconn.Dispose()
                    If lbLinkedToPaidAP Then
                        If lsVendorBillID <> "" Then
                            _ReturnMessage = "Expense entry cannot be deleted as it is linked to paid Vendor Bill : " + lsVendorBillID
                        Else
                            _ReturnMessage = "Expense entry cannot be deleted as it is linked to Check : " + lsCheckID
                        End If
                        Exit Sub
                    End If


                End If
                Call gp_SetDecFormat(_Connection)

                Call fp_RedoProjectAmtsChg(False, True)
                Call gf_ExecuteQuery("DELETE FROM ExpenseLog WHERE ELID='{" & fp_SqlText(ELID) & "}'", _Connection, True, False)
                '++++ BQWebSuite Ver 16< changes
                If _WebSuiteVersion >= 16 Then
                    ' After the row is gone the accounting object regenerates reimbursable vendor
                    ' bills for this ELID, with its first flag True where UpdateExpenseEntry and
                    ' SaveRecord pass False.
                    Dim arlELIDs As New ArrayList
                    arlELIDs.Add(_ELID)
                    Dim oconn As OleDb.OleDbConnection

                    oconn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)
                    oconn.Open()
                    Dim objAccounts As BQAccounting2017.BQAccounting.BQAccounting
                    objAccounts = New BQAccounting2017.BQAccounting.BQAccounting("SQL", oconn, "C:\VelroVioData\AppLog\" & oconn.Database)
                    objAccounts.Connection = oconn
                    objAccounts.DataProvider = "SQL"
                    objAccounts.UserID = _gsUserID
                    objAccounts.InsertReimbursableVB(arlELIDs, True, False)
                    oconn.Close()
                    oconn.Dispose()
                End If
                '----------------------------


                _ReturnMessage = "Data deleted successfully."

                gf_DeleteFromWorkFlow(_Connection, enTables.ExpenseLog, ELID, True, Nothing, Nothing)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Looks up the project's fee schedule for this expense and employee and, from the first
    ''' matching row by priority, sets markup, Classification and the three rates. With no match the
    ''' fields keep their values; a failure stops the lookup with the fields as far as they were
    ''' set.
    ''' </summary>
    Private Sub fp_FeeSchedCheck(Optional ByVal lb_NewEntry As Boolean = False)

        Dim lsSQL As String

        Dim lcmdFS As New SqlCommand
        Dim lrdrFS As SqlDataReader = Nothing
        Try
            ' ExecuteReader needs an open connection, so a closed one is opened here and left
            ' open.
            If Not _Connection Is Nothing Then
                If _Connection.State = ConnectionState.Closed Then
                    _Connection.Open()
                End If
            End If
            Dim gsEmployeeID As String
            gsEmployeeID = _EmployeeID
            Dim gsProjectID As String
            gsProjectID = _ProjectID
            Dim gsExpID As String
            gsExpID = _ExpID


            Dim lsELFSExpID As String = ""
            If Not _ProjectTable Is Nothing Then
                ' The schedule id comes from the project's FSExpID; & "" turns a null into "",
                ' which matches no schedule rows.
                If _ProjectTable.Rows.Count > 0 Then lsELFSExpID = _ProjectTable.Rows(0)("FSExpID") & ""
            End If


            ' A row matches when its expense is this ExpID directly or through an expense group,
            ' and its employee is this EmployeeID directly or through an employee group;
            ' PriorityNumber ASC puts the preferred row first.
            lsSQL = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable,fsd.Classification,"
            lsSQL = lsSQL & "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID, "
            lsSQL = lsSQL & "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID "
            lsSQL = lsSQL & " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail "
            lsSQL = lsSQL & "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON "
            lsSQL = lsSQL & "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
            lsSQL = lsSQL & "fsd.EmployeeID = Employee_1.EmployeeID) ON "
            lsSQL = lsSQL & "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
            lsSQL = lsSQL & " WHERE ((FSExpID = '" & fp_SqlText(lsELFSExpID) & "') "
            lsSQL = lsSQL & " AND ((fsd.ExpID = '" & fp_SqlText(Trim(gsExpID)) & "' OR "
            lsSQL = lsSQL & "ExpenseGroupDetail.ExpID = '" & fp_SqlText(Trim(gsExpID)) & "') AND "
            lsSQL = lsSQL & "(fsd.EmployeeID = '" & fp_SqlText(Trim(gsEmployeeID)) & "' OR "
            lsSQL = lsSQL & "EmployeeGroupDetail.EmployeeID = '" & fp_SqlText(Trim(gsEmployeeID)) & "'))) Order By PriorityNumber ASC;"

            With lcmdFS
                .CommandType = CommandType.Text
                .Connection = _Connection
                .CommandText = lsSQL
                lrdrFS = .ExecuteReader()
            End With

            While lrdrFS.Read()
                ' A null markup becomes 0, so any matching row replaces the earlier markup;
                ' Classification is overwritten only when the row has one.
                If Not IsDBNull(lrdrFS("FSExpMarkup")) Then
                    _ELMarkup = lrdrFS("FSExpMarkup") & ""
                Else
                    _ELMarkup = 0
                End If
                If Not lrdrFS("Classification") Is System.DBNull.Value Then
                    _Classification = lrdrFS("Classification")
                End If
                ' Projects reported tax-exempt get zero rates even when the schedule has rates;
                ' otherwise null rates become 0.
                If gf_IsProjectTaxExempted(_ProjectID, _Connection) Then
                    _ELTax1 = 0
                    _ELTax2 = 0
                    _ELTax3 = 0
                Else
                    _ELTax1 = IIf(IsDBNull(lrdrFS("Tax1_Rate")), "0", lrdrFS("Tax1_Rate"))
                    _ELTax2 = IIf(IsDBNull(lrdrFS("Tax2_Rate")), "0", lrdrFS("Tax2_Rate"))
                    _ELTax3 = IIf(IsDBNull(lrdrFS("Tax3_Rate")), "0", lrdrFS("Tax3_Rate"))

                End If

                ' The flag is only raised here, never lowered; InsertExpenseLog lowers it before
                ' this call when all rates are zero, so a schedule with rates raises it again.
                If _ELTax1 > 0 Or _ELTax2 > 0 Or _ELTax3 > 0 Then
                    _ELTaxFlag = -1
                End If

                ' Only the first, highest-priority row is used: with matches at priorities 1 and
                ' 3, the priority 1 markup applies.
                Exit While
            End While
            Return
        Catch ex As Exception


        Finally
            ' The reader is closed whatever happened, since the connection cannot run another
            ' command while it is open.
            If Not lrdrFS Is Nothing Then
                If Not lrdrFS.IsClosed Then
                    lrdrFS.Close()
                    lrdrFS = Nothing
                End If
            End If

            lcmdFS.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Validates and saves a new entry, and the order matters. It runs date rules and project
    ''' blocks first, then expense-type defaults, then fee schedule and classification, then the
    ''' charge amount, the contract lock, the row and, once it is stored, project totals. It returns
    ''' True once SaveRecord has been called, and SaveRecord reports failures only through ErrorMessage.
    ''' ProjectTable, ExpenseTable and EmployeeTable must each hold a row.
    ''' </summary>
    Public Function InsertExpenseLog() As Boolean
        Dim lsGuid As String = ""
        ' Cleared on every call, even when a rule later refuses the entry.
        _InsertedGUIDArray = ""


        Call gp_SetDecFormat(_Connection)
        If Not fp_CheckProjectStartDateRule() Then
            Return False
        End If
        If Not fp_CheckExpenseEntryPriorPastDateRule() Then
            Return False
        End If

        If Not _ProjectTable Is Nothing Then
            ' PreventEL -1 refuses through ErrorMessage, while the other refusals use
            ' ReturnMessage.
            If _ProjectTable.Rows(0).Item("PreventEL") = -1 Then
                _ErrorMessage = "Prevent TimeEntry/ExpenseEntry rule has been set for this project. ExpenseEntry will not be saved."
                Return False
            End If
        End If


        If _WebSuiteVersion >= 16 Then

            Dim ldActualHours As Double = 0
            Dim ldUnits As Double = _ELUnits
            Dim ldControlTotalHours As Double = 0

            Dim lb_ContHoursExists As Boolean
            Dim lobjEmployeeProjectData As EmployeeProjectData


            lobjEmployeeProjectData = New EmployeeProjectData(_Connection, _databaseType)
            ' GetControlHoursUnits returns the units already recorded and the assigned total by
            ' reference. With a total of 10, 8 recorded and 3 new, 10 - 11 = -1 is below zero, and
            ' the entry is refused only when StopatCtrlExp is True. A total of 0 sets no limit.
            lobjEmployeeProjectData.GetControlHoursUnits(_ProjectID, _EmployeeID, _ExpID, -1, ldActualHours, ldControlTotalHours, lb_ContHoursExists, _ELID, _ELDate.ToString)

            If lb_ContHoursExists Then
                If ldControlTotalHours > 0 Then
                    If (ldControlTotalHours - (ldActualHours + ldUnits) < 0) Then

                        If _ProjectTable.Rows(0).Item("StopatCtrlExp") = True Then

                            Dim lsMessage As String = "By recording this expense you have exceeded the assigned " & ldControlTotalHours.ToString & " units "
                            lsMessage &= "by " & ldActualHours + ldUnits - ldControlTotalHours & " units." & vbCrLf & vbCrLf
                            lsMessage &= "The settings for this project prevent you from recording expense beyond the" & vbCrLf
                            lsMessage &= "assigned units. Please contact your supervisor." & vbCrLf
                            _ReturnMessage = lsMessage
                            Return False
                        End If

                    End If
                End If
            End If
        End If
        ' Either the project's AutoApproveEL or the employee's AutoApproveExpense posts the entry;
        ' Val of the text turns a null into 0.
        If Not _ProjectTable Is Nothing Then
            If _ProjectTable.Rows(0).Item("AutoApproveEL") = -1 Then
                _ELPosted = -1
            End If
        End If
        If Val(_EmployeeTable.Rows(0).Item("AutoApproveExpense") & "") <> 0 Then
            _ELPosted = -1
        End If

        ' MARKETING and OVERHEAD projects force a billable entry to non-billable; a caller's 0 is
        ' never turned back into -1 here.
        If _ELBillable = -1 Then
            Select Case CStr(_ProjectTable.Rows(0).Item("ProjectConType")).ToUpper
                Case Is = "MARKETING", "OVERHEAD"
                    _ELBillable = 0
            End Select
        End If

        ' An empty memo takes the expense type's Exp_Memo, and the flag follows the resulting
        ' text.
        If _ELMemo.Length > 0 Then
            _ELMemoFlag = -1
        Else
            _ELMemo = IIf(Not _ExpenseTable.Rows(0).Item("Exp_Memo") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Exp_Memo").ToString, "")
            If _ELMemo.Length > 0 Then
                _ELMemoFlag = -1
            Else

                _ELMemoFlag = 0
            End If
        End If


        ' Other1–Other6 are replaced by the expense type's values whenever ExpenseTable has a row,
        ' so values the caller set beforehand do not survive.
        If Not _ExpenseTable Is Nothing Then
            If _ExpenseTable.Rows.Count > 0 Then
                _Other1 = IIf(Not _ExpenseTable.Rows(0).Item("Other1") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other1").ToString, "")
                _Other2 = IIf(Not _ExpenseTable.Rows(0).Item("Other2") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other2").ToString, "")
                _Other3 = IIf(Not _ExpenseTable.Rows(0).Item("Other3") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other3").ToString, "")
                If _WebSuiteVersion > 14 Then
                    _Other4 = IIf(Not _ExpenseTable.Rows(0).Item("Other4") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other4").ToString, "")
                    _Other5 = IIf(Not _ExpenseTable.Rows(0).Item("Other5") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other5").ToString, "")
                    _Other6 = IIf(Not _ExpenseTable.Rows(0).Item("Other6") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Other6").ToString, "")
                End If

            End If
        End If

        ' Each rate the caller left at 0 takes the expense type's positive rate; a rate the caller
        ' set is kept.
        If _ELTax1 = 0.0 Then
            If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax1_Rate")) Then
                If _ExpenseTable.Rows(0).Item("Tax1_Rate") > 0 Then _ELTax1 = _ExpenseTable.Rows(0).Item("Tax1_Rate")
            End If
        End If
        If _ELTax2 = 0.0 Then
            If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax2_Rate")) Then
                If _ExpenseTable.Rows(0).Item("Tax2_Rate") > 0 Then _ELTax2 = _ExpenseTable.Rows(0).Item("Tax2_Rate")
            End If
        End If
        If _ELTax3 = 0.0 Then
            If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax3_Rate")) Then
                If _ExpenseTable.Rows(0).Item("Tax3_Rate") > 0 Then _ELTax3 = _ExpenseTable.Rows(0).Item("Tax3_Rate")
            End If
        End If
        ' A NoTax project clears all rates and the flag; otherwise the flag drops to 0 only when
        ' all three rates are zero.
        If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows(0).Item("NoTax") = -1 Then
            _ELTaxFlag = 0
            _ELTax1 = 0.0
            _ELTax2 = 0.0
            _ELTax3 = 0.0
        Else
            If _ELTax1 = 0.0 And _ELTax2 = 0.0 And _ELTax3 = 0.0 Then _ELTaxFlag = 0
        End If
        ' ELXtra is -1 only for a billable entry on a project whose expenses are not part of the
        ' contract; LockAtContractAmount may still raise it.
        If _ProjectTable.Rows(0).Item("ExpPartofContract") = 0 Then
            If _ELBillable = -1 Then
                _ELXtra = -1
            Else
                _ELXtra = 0
            End If
        Else
            _ELXtra = 0
        End If


        If _ELPosted = -1 Then
            ' A posted entry is approved by its own employee, upper-cased; an unposted one has no
            ' approver.
            _ApprovedBy = If(_EmployeeID Is Nothing, "", _EmployeeID)
            _ApprovedBy = _ApprovedBy.ToUpper
            _ApprovalStatus = ApprovalType.Approved
        Else
            _ApprovedBy = String.Empty
        End If
        ' An empty description takes the expense type's ExpDescription.
        If _ELDescription.Length <= 0 Then _ELDescription = _ExpenseTable.Rows(0).Item("ExpDescription")

        ' Runs after the expense-type and NoTax defaults, so a matching fee-schedule row replaces
        ' the markup and rates set above.
        fp_FeeSchedCheck(True)

        ' The fee schedule's Classification, if any, goes to gf_Classification_priority_Chk with
        ' project and employee, and its result is kept.
        _Classification = gf_Classification_priority_Chk(_Classification, _ProjectID, _EmployeeID, _Connection)

        ' Must follow the fee schedule step because the charge depends on the final markup, rates
        ' and tax flag.
        fp_CalcELChgAmt()


        ' Runs after the charge is known and before the row is built; when it lets an over-budget
        ' entry through it may set Billable and ELXtra to -1, and SaveRecord stores those values.
        If LockAtContractAmount() = True Then
            _ReturnMessage = "You cannot make Expense Entry to this Project. Lock at contract amount Rule has been set to this Project."
            lb_NeedsRefresh = True
            Return False
        End If


        ' A preset ELID is reused so the caller can choose the new row's key; otherwise a new GUID
        ' is made.
        If _ELID <> String.Empty Then
            lsGuid = _ELID
        Else
            lsGuid = System.Guid.NewGuid.ToString()
        End If
        If _InsertedGUIDArray = "" Then
            _InsertedGUIDArray = lsGuid
        Else
            _InsertedGUIDArray &= "," & lsGuid
        End If

        ' Repeats the auto-approval with ApprovalStatus 2 and an approver that is not upper-cased;
        ' SaveRecord writes a workflow record only when the status is 2.
        If Val(_ProjectTable.Rows(0).Item("AutoApproveEL") & "") <> 0 _
                            Or Val(_EmployeeTable.Rows(0).Item("AutoApproveExpense") & "") <> 0 Then

            _ELPosted = -1
            _ApprovedBy = If(_EmployeeID Is Nothing, "", _EmployeeID)

            _ApprovalStatus = "2"

        End If
        ' The defaults (new entry, not a delete) only add this entry's amounts and subtract
        ' nothing stored; they move only for a stored row.
        If SaveRecord(lsGuid) Then Call fp_RedoProjectAmtsChg()
        Return True


    End Function
    Public Function GetDataTable(ByRef pcnGlobal As SqlConnection, ByVal SQL As String, ByVal pCurrentPage As Int16, ByVal pPageSize As Int16, ByVal maxRecords As Integer, Optional ByVal GetAllRows As Boolean = False) As DataTable
        ' Passes straight to gf_GetDataTable and uses no field of this object.
        Return gf_GetDataTable(pcnGlobal, SQL, pCurrentPage, pPageSize, maxRecords, GetAllRows)
    End Function
    Public Function UpdateExpenseEntry() As Boolean


        ' Loads the stored row by ELID, compares it with the fields, redoes only the defaults
        ' whose inputs changed, writes the row back through the command builder and shifts project
        ' totals by the difference. Refused rules return False with a message; a missing row
        ' returns False with none.
        Dim lsSQL As String
        Dim ldrEL As DataRow
        Dim lsGuid As String = ""

        Call gp_SetDecFormat(_Connection)

        If Not fp_CheckProjectStartDateRule() Then
            Return False
        End If
        If Not fp_CheckExpenseEntryPriorPastDateRule() Then
            Return False
        End If


        ' Reloading through GetELDataTableSchema rebuilds _da_EL and _cb_EL on this single-row
        ' query, which the final _da_EL.Update relies on.
        If _databaseType = DataBaseType.MSAccess Then
            '** If Microsoft Access is Used as DataBase **
            '-----------------------------------------------------------------------------------------------
            GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE ELID = {guid {" & fp_SqlText(ELID) & "}};")
        ElseIf _databaseType = DataBaseType.SQL Then
            '** If SQL Server is Used as DataBase **
            '-----------------------------------------------------------------------------------------------
            GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE ELID = '{" & fp_SqlText(ELID) & "}';")
        End If

        If _dt_EL.Rows.Count <= 0 Then Return False


        ldrEL = _dt_EL.Rows(0)

        If _WebSuiteVersion >= 16 Then
            '++++ Remedy Ticket No: S0058611
            '//Preventing to update the Employee, Project or Expense ID, if Billing is being reimbursed by an AP Transaction
            '//that's linked to Check Transaction 
            If (ldrEL("ProjectID") <> _ProjectID Or ldrEL("ExpID") <> _ExpID Or ldrEL("EmployeeID") <> _EmployeeID Or ldrEL("ELCost") <> _ELCost Or ldrEL("ELUnits") <> _ELUnits) Then
                Dim oconn As OleDb.OleDbConnection
                oconn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)

                oconn.Open()

                Dim lsVendorBillID As String = ""
                Dim lsCheckID As String = ""

                Dim objAccounts As BQAccounting2017.BQAccounting.BQAccounting
                objAccounts = New BQAccounting2017.BQAccounting.BQAccounting("SQL", oconn, "C:\VelroVioData\AppLog\" & oconn.Database)
                objAccounts.Connection = oconn
                objAccounts.DataProvider = "SQL"
                objAccounts.UserID = _gsUserID
                Dim lbLinkedToPaidAP As Boolean = objAccounts.IsLinkedToPaidAP(ELID, lsVendorBillID, lsCheckID)
                oconn.Close()
                oconn.Dispose()
                If lbLinkedToPaidAP Then
                    If lsVendorBillID <> "" Then
                        _ReturnMessage = "Expense entry cannot be updated as it is linked to paid Vendor Bill : " + lsVendorBillID
                    Else
                        _ReturnMessage = "Expense entry cannot be updated as it is linked to Check :" + lsCheckID
                    End If
                    Return False
                End If

            End If
        End If

        If _WebSuiteVersion >= 16 Then

            Dim ldActualHours As Double = 0
            Dim ldUnits As Double = _ELUnits
            Dim ldControlTotalHours As Double = 0

            Dim lb_ContHoursExists As Boolean
            Dim lobjEmployeeProjectData As EmployeeProjectData


            lobjEmployeeProjectData = New EmployeeProjectData(_Connection, _databaseType)
            ' Same control-unit test as InsertExpenseLog, with this ELID passed to
            ' GetControlHoursUnits.
            lobjEmployeeProjectData.GetControlHoursUnits(_ProjectID, _EmployeeID, _ExpID, -1, ldActualHours, ldControlTotalHours, lb_ContHoursExists, _ELID, _ELDate.ToString)


            If lb_ContHoursExists Then
                If ldControlTotalHours > 0 Then
                    If (ldControlTotalHours - (ldActualHours + ldUnits) < 0) Then
                        If _ProjectTable.Rows(0).Item("StopatCtrlExp") = True Then
                            Dim lsMessage As String = "By recording this expense you have exceeded the assigned " & ldControlTotalHours.ToString & " units "
                            lsMessage &= "by " & ldActualHours + ldUnits - ldControlTotalHours & " units." & vbCrLf & vbCrLf
                            lsMessage &= "The settings for this project prevent you from recording expense beyond the" & vbCrLf
                            lsMessage &= "assigned units. Please contact your supervisor." & vbCrLf
                            _ReturnMessage = lsMessage
                            Return False
                        End If

                    End If
                End If
            End If
        End If

        ' PreventEL is checked only when the entry moves to another project; edits that keep the
        ' project are allowed.
        If ldrEL("ProjectID") <> _ProjectID Then

            If _ProjectTable.Rows(0).Item("PreventEL") = -1 Then
                _ErrorMessage = "Prevent TimeEntry/ExpenseEntry rule has been set for this project. ExpenseEntry will not be saved."
                Return False
            End If

        End If


        ' As on insert, MARKETING and OVERHEAD projects make a billable entry non-billable, here
        ' on every update.
        If _ELBillable = -1 Then
            Select Case CStr(_ProjectTable.Rows(0).Item("ProjectConType")).ToUpper
                Case Is = "MARKETING", "OVERHEAD"
                    _ELBillable = 0
            End Select
        End If


        ' Expense-type rate defaults apply only when the expense type changed; & "" lets a null
        ' stored ExpID compare as "".
        If _ExpID <> ldrEL("ExpID") & "" Then
            If _ELTax1 = 0.0 Then
                If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax1_Rate")) Then
                    If _ExpenseTable.Rows(0).Item("Tax1_Rate") > 0 Then _ELTax1 = _ExpenseTable.Rows(0).Item("Tax1_Rate")
                End If
            End If
            If _ELTax2 = 0.0 Then
                If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax2_Rate")) Then
                    If _ExpenseTable.Rows(0).Item("Tax2_Rate") > 0 Then _ELTax2 = _ExpenseTable.Rows(0).Item("Tax2_Rate")
                End If
            End If
            If _ELTax3 = 0.0 Then
                If Not IsDBNull(_ExpenseTable.Rows(0).Item("Tax3_Rate")) Then
                    If _ExpenseTable.Rows(0).Item("Tax3_Rate") > 0 Then _ELTax3 = _ExpenseTable.Rows(0).Item("Tax3_Rate")
                End If
            End If
        End If
        ' NoTax is applied only when the project changed, so an entry that stays on a NoTax
        ' project keeps its rates.
        If ldrEL("ProjectID") <> _ProjectID Then
            If _ProjectTable.Rows(0).Item("NoTax") = -1 Then
                _ELTaxFlag = 0
                _ELTax1 = 0.0
                _ELTax2 = 0.0
                _ELTax3 = 0.0
            Else
                If _ELTax1 = 0.0 And _ELTax2 = 0.0 And _ELTax3 = 0.0 Then _ELTaxFlag = 0
            End If
        End If


        ' Fee schedule and classification are redone only when project or expense type changed;
        ' otherwise markup, rates and Classification stay as the caller supplied them.
        If ldrEL("ProjectID") <> _ProjectID Or _ExpID <> ldrEL("ExpID") & "" Then

            fp_FeeSchedCheck(False)
            _Classification = gf_Classification_priority_Chk(_Classification, _ProjectID, _EmployeeID, _Connection)

        End If


        ' Only the project's AutoApproveEL posts here; the employee's AutoApproveExpense is not
        ' consulted on update.
        If _ProjectTable.Rows(0).Item("AutoApproveEL") = -1 Then
            _ELPosted = -1
        End If

        If _ELPosted = -1 Then
            _ApprovedBy = If(_EmployeeID Is Nothing, "", _EmployeeID)
            _ApprovedBy = _ApprovedBy.ToUpper
            _ApprovalStatus = ApprovalType.Approved

        Else
            _ApprovedBy = String.Empty
        End If

        ' The memo is reconsidered only when it differs from the stored text; clearing it brings
        ' back the expense type's Exp_Memo.
        If ldrEL("ELMemo") & "" <> _ELMemo Then
            If _ELMemo.Length > 0 Then
                _ELMemoFlag = -1
            Else
                _ELMemo = IIf(Not _ExpenseTable.Rows(0).Item("Exp_Memo") Is DBNull.Value, _ExpenseTable.Rows(0).Item("Exp_Memo").ToString, "")
                If _ELMemo.Length > 0 Then
                    _ELMemoFlag = -1
                Else
                    _ELMemoFlag = 0
                End If
            End If

        End If
        '++++ Remedy Ticket No: S0060631
        fp_CalcELChgAmt()


        ' Same ELXtra rule as on insert, applied on every update.
        If _ProjectTable.Rows(0).Item("ExpPartofContract") = 0 Then
            If _ELBillable = -1 Then
                _ELXtra = -1
            Else
                _ELXtra = 0
            End If
        Else
            _ELXtra = 0
        End If


        ' A non-reimbursable entry cannot keep a paid amount.
        If _Reimbursable = 0 Then
            _ELPaid = 0.0
        End If
        _ELChgAmt = ELChargeAmt

        ' BeginEdit holds the changes until EndEdit; the row's Original version stays as loaded,
        ' which the classification test below relies on.
        ldrEL.BeginEdit()

        If _WebSuiteVersion >= 16 Then
            ' ClassID is refreshed only on a project or expense change, with the project's ClassID
            ' preferred over the expense type's.
            If (ldrEL("ProjectID") <> _ProjectID Or ldrEL("ExpID") <> _ExpID) Then
                If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 AndAlso Not IsDBNull(_ProjectTable.Rows(0).Item("ClassID")) Then
                    ldrEL("ClassID") = _ProjectTable.Rows(0).Item("ClassID")
                ElseIf Not _ExpenseTable Is Nothing Then
                    If _ExpenseTable.Rows.Count > 0 Then
                        If Not IsDBNull(_ExpenseTable.Rows(0).Item("ClassID")) Then
                            ldrEL("ClassID") = _ExpenseTable.Rows(0).Item("ClassID")
                        End If
                    End If
                End If

            End If
        End If
        ' The row's EmployeeID column is not assigned here, so the stored employee stays.
        ldrEL("ProjectID") = _ProjectID
        ldrEL("ExpID") = _ExpID
        ldrEL("ELDescription") = _ELDescription
        ldrEL("ELCost") = _ELCost
        ldrEL("ELMarkup") = _ELMarkup
        ldrEL("ELBillable") = _ELBillable
        ldrEL("ELChgAmt") = _ELChgAmt
        ldrEL("ELMemo") = _ELMemo
        ldrEL("ELUnits") = _ELUnits
        ldrEL("ELMemoFlag") = _ELMemoFlag
        ldrEL("ELTax1") = _ELTax1
        ldrEL("ELTax2") = _ELTax2
        ldrEL("ELTax3") = _ELTax3
        ldrEL("ELTaxFlag") = _ELTaxFlag
        ldrEL("Reimbursable") = _Reimbursable
        ldrEL("ELPaid") = _ELPaid
        ldrEL("IsProduct") = _IsProduct
        ' An empty or Nothing ExpType is stored as NULL.
        If _ExpType <> "" Then
            ldrEL("ExpType") = _ExpType
        Else
            ldrEL("ExpType") = System.DBNull.Value
        End If

        ldrEL("Other1") = _Other1
        ldrEL("Other2") = _Other2
        ldrEL("Other3") = _Other3
        ' Empty Other values are stored as NULL rather than "".
        If ldrEL("Other1") = "" Then
            ldrEL("Other1") = System.DBNull.Value
        End If
        If ldrEL("Other2") = "" Then
            ldrEL("Other2") = System.DBNull.Value
        End If
        If ldrEL("Other3") = "" Then
            ldrEL("Other3") = System.DBNull.Value
        End If
        If _WebSuiteVersion > 14 Then
            ldrEL("Other4") = _Other4
            ldrEL("Other5") = _Other5
            ldrEL("Other6") = _Other6
            If ldrEL("Other4") = "" Then
                ldrEL("Other4") = System.DBNull.Value
            End If
            If ldrEL("Other5") = "" Then
                ldrEL("Other5") = System.DBNull.Value
            End If
            If ldrEL("Other6") = "" Then
                ldrEL("Other6") = System.DBNull.Value
            End If
        End If

        ' ProjectID and ExpID were already overwritten above, so the Original version is read to
        ' tell whether they changed.
        If ldrEL("ProjectID", DataRowVersion.Original) <> _ProjectID Or _ExpID <> ldrEL("ExpID", DataRowVersion.Original) & "" Then
            ldrEL("Classification") = _Classification
        End If

        ldrEL("ELDate") = _ELDate
        ldrEL("ELPosted") = _ELPosted
        ldrEL("ShowMemoOnInvoice") = _ShowMemoOnInvoice
        ldrEL("ShowMemoOnJournal") = _ShowMemoOnJournal


        ' Only a non-empty approver is written, so an unposted update leaves the stored ApprovedBy
        ' in place.
        If _ApprovedBy <> "" Then ldrEL("ApprovedBy") = _ApprovedBy
        ldrEL("ApprovalStatus") = _ApprovalStatus


        ' Times are stored in UTC.
        ldrEL("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

        ldrEL("PurchaseTaxRate") = _PurchaseTaxRate


        If _WebSuiteVersion > 12 Then
            If (_IncomeAccountID <> "") Then ldrEL("IncomeAccountID") = _IncomeAccountID
            If (_ExpenseAccountID <> "") Then ldrEL("ExpenseAccountID") = _ExpenseAccountID

            ' Uses the stored CurrencyMultiplier, which update never recomputes: multiplier 1.25
            ' and cost 40 give 50.
            ldrEL("ELCostForeign") = ldrEL("CurrencyMultiplier") * ldrEL("ELCost")
        End If


        ' Checked after the row is edited in memory but before anything is written, so a refusal
        ' leaves the database unchanged.
        If LockAtContractAmount() = True Then
            _ReturnMessage = "You cannot update Expense Entry to this Project.Lock at contract amount Rule has been set to this Project."
            lb_NeedsRefresh = True
            Return False
        End If

        ' Runs before _da_EL.Update so the old stored amounts can still be read and subtracted
        ' before the new ones are added. Example: stored non-billable 10×2 becoming billable 10×3
        ' with charge 36 lowers the non-reimbursable cost by 20, raises the reimbursable cost by
        ' 30, total and project cost by 10 and both bill totals by 36.
        fp_RedoProjectAmtsChg(False)

        ' Each qualifying update inserts a new journal row with a fresh JournalID; Status -1,
        ' JType 8 and LinkID set to the ELID tie it to this entry.
        If Not _ELMemoFlag = 0 And _ShowMemoOnJournal <> 0 Then
            If lsGuid.Trim = "" Then
                lsGuid = System.Guid.NewGuid.ToString()
            End If

            lsSQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
            lsSQL = lsSQL & "LinkID,LastUpdated) VALUES("
            ' gs_DataProvider picks the literal forms: JET gets braced GUID and #date# syntax, SQL
            ' gets quoted strings, and the timestamp is ISO text for SQL or a decimal date
            ' otherwise.
            If UCase(gs_DataProvider) = "JET" Then
                lsSQL = lsSQL & " {guid {" & lsGuid & "}},'"
            Else
                lsSQL = lsSQL & " '{" & lsGuid & "}','"
            End If
            lsSQL = lsSQL & fp_SqlText(_ProjectID) & "',"
            If UCase(gs_DataProvider) = "SQL" Then
                lsSQL = lsSQL & "'" & MakeUSDATE(_ELDate) & "','"
            Else
                lsSQL = lsSQL & "#" & MakeUSDATE(_ELDate) & "#,'"
            End If

            lsSQL = lsSQL & fp_SqlText(_EmployeeID) & "','"
            lsSQL = lsSQL & fp_SqlText(_ELMemo) & "',-1,8,'"
            lsSQL = lsSQL & fp_SqlText(_ELID) & "',"
            If UCase(gs_DataProvider) = "SQL" Then
                lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "')"
            Else
                lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ")"
            End If

            Call gf_ExecuteQuery(lsSQL, _Connection, True, False)
        End If
        ldrEL.EndEdit()

        ' Writes the edited row; the journal note above was already executed separately.
        Call _da_EL.Update(_dt_EL)


        '++++ BQWebSuite Ver 16< changes
        If _WebSuiteVersion >= 16 Then
            ' After the write the accounting object regenerates reimbursable vendor bills for this
            ' ELID.
            Dim arlELIDs As New ArrayList
            arlELIDs.Add(_ELID)
            Dim oconn As OleDb.OleDbConnection

            oconn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)
            oconn.Open()
            Dim objAccounts As BQAccounting2017.BQAccounting.BQAccounting
            objAccounts = New BQAccounting2017.BQAccounting.BQAccounting("SQL", oconn, "C:\VelroVioData\AppLog\" & oconn.Database)
            objAccounts.Connection = oconn
            objAccounts.DataProvider = "SQL"
            objAccounts.UserID = _gsUserID
            objAccounts.InsertReimbursableVB(arlELIDs, False, False)
            oconn.Close()
            oconn.Dispose()
        End If
        '----------------------------


        _ReturnMessage = "updated"

        Return True


    End Function
    Public Function GetExpenseEntryDetails(Optional ByVal ELID As String = "") As Boolean

        ' Loads one stored row into the fields; an empty argument uses the current ELID, and _ELID
        ' itself is not changed. Columns not copied, such as VendorBillID, PurchaseTaxRate,
        ' Classification and the account IDs, keep whatever the fields held before.
        Dim lodtEL As DataTable
        Dim lodrEL As DataRow


        If ELID = "" Then
            ' _da_EL is replaced with this single-row query; _dt_EL is left as it was.
            _da_EL = New SqlDataAdapter("SELECT * FROM ExpenseLog WHERE ELID='{" & fp_SqlText(_ELID) & "}'", _Connection)
        Else
            _da_EL = New SqlDataAdapter("SELECT * FROM ExpenseLog WHERE ELID='{" & fp_SqlText(ELID) & "}'", _Connection)
        End If

        lodtEL = New DataTable

        ' The named table is cleared first so a second load replaces the previous row instead of
        ' adding to it.
        If Not _ds_EL.Tables("ExpenseEntryDetails") Is Nothing Then _ds_EL.Tables("ExpenseEntryDetails").Clear()
        Call _da_EL.Fill(_ds_EL, "ExpenseEntryDetails")
        lodtEL = _ds_EL.Tables("ExpenseEntryDetails")

        With lodtEL
            If .Rows.Count <= 0 Then
                _ReturnMessage = "This Expense Entry does not exist."
                Return False
            End If

            lodrEL = .Rows(0)
            _EmployeeID = lodrEL("EmployeeID") & ""
            _ProjectID = lodrEL("ProjectID") & ""
            _ExpID = lodrEL("ExpID") & ""
            If Not IsDBNull(lodrEL("ELCost")) Then
                _ELCost = lodrEL("ELCost")
            Else
                _ELCost = 0.0

            End If
            If Not IsDBNull(lodrEL("ELUnits")) Then
                _ELUnits = lodrEL("ELUnits")
            Else
                _ELUnits = 0.0

            End If

            _ELDescription = lodrEL("ELDescription") & ""
            _ELDate = lodrEL("ELDate")

            ' A null ELBilled loads as "N", which the delete check treats as unbilled.
            If Not IsDBNull(lodrEL("ELBilled")) Then
                _ELBilled = lodrEL("ELBilled")
            Else

                ELBilled = "N"
            End If
            ' A null billable loads as 0, not the -1 default of a new object.
            If Not IsDBNull(lodrEL("ELBillable")) Then
                _ELBillable = lodrEL("ELBillable")
            Else
                _ELBillable = 0
            End If

            If Not IsDBNull(lodrEL("ELChgAmt")) Then
                _ELChgAmt = lodrEL("ELChgAmt")
            Else
                _ELChgAmt = 0.0
            End If


            _ELMemo = IIf(IsDBNull(lodrEL("ELMemo")), "", lodrEL("ELMemo") & "")
            _ELMarkup = IIf(IsDBNull(lodrEL("ELMarkup")), 0, lodrEL("ELMarkup"))

            If Not IsDBNull(lodrEL("ELMemoFlag")) Then
                _ELMemoFlag = lodrEL("ELMemoFlag")
            Else
                _ELMemoFlag = 0
            End If

            If Not IsDBNull(lodrEL("ELTax1")) Then
                _ELTax1 = lodrEL("ELTax1")
            Else
                _ELTax1 = 0.0
            End If

            If Not IsDBNull(lodrEL("ELTax2")) Then
                _ELTax2 = lodrEL("ELTax2")
            Else
                _ELTax2 = 0.0

            End If
            If Not IsDBNull(lodrEL("ELTax3")) Then
                _ELTax3 = lodrEL("ELTax3")

            Else
                _ELTax3 = 0.0
            End If


            If Not IsDBNull(lodrEL("ELFlag1")) Then
                _ELFlag1 = lodrEL("ELFlag1")
            Else
                _ELFlag1 = 0
            End If
            If Not IsDBNull(lodrEL("ELFlag2")) Then
                _ELFlag2 = lodrEL("ELFlag2")
            Else

                _ELFlag2 = 0
            End If


            If Not IsDBNull(lodrEL("ELFlag3")) Then
                _ELFlag3 = lodrEL("ELFlag3")
            Else
                _ELFlag3 = 0
            End If

            If Not IsDBNull(lodrEL("ELPosted")) Then
                _ELPosted = lodrEL("ELPosted")
            Else

                _ELPosted = 0

            End If


            If Not IsDBNull(lodrEL("IsSub")) Then _isSub = lodrEL("IsSub") Else _isSub = 0

            _Other1 = lodrEL("Other1") & ""
            _Other2 = lodrEL("Other2") & ""
            _Other3 = lodrEL("Other3") & ""
            If _WebSuiteVersion > 14 Then
                _Other4 = lodrEL("Other4") & ""
                _Other5 = lodrEL("Other5") & ""
                _Other6 = lodrEL("Other6") & ""
            End If

            If Not IsDBNull(lodrEL("DatePaid")) Then
                _DatePaid = lodrEL("DatePaid")
            Else

                _DatePaid = Nothing
            End If

            If Not IsDBNull(lodrEL("CreatedOn")) Then
                _CreatedOn = lodrEL("CreatedOn")
            Else

                _CreatedOn = Nothing
            End If
            _LastUpdated = lodrEL("LastUpdated")
            ' IIf yields Nothing for a null, which becomes 0 in the Integer field.
            _LineNumber = IIf(IsDBNull(lodrEL("LineNumber")), Nothing, lodrEL("LineNumber"))

            ' A null ELXtra loads as -1, unlike the 0 default of a new object.
            If Not IsDBNull(lodrEL("ELXtra")) Then
                _ELXtra = lodrEL("ELXtra")
            Else
                _ELXtra = -1
            End If

            _ApprovedBy = IIf(IsDBNull(lodrEL("ApprovedBy")), "", lodrEL("ApprovedBy"))
            ' A null status loads as ApprovalType.NotSubmitted.
            If Not IsDBNull(lodrEL("ApprovalStatus")) Then
                _ApprovalStatus = lodrEL("ApprovalStatus")
            Else
                _ApprovalStatus = ApprovalType.NotSubmitted
            End If
            _ExpType = IIf(IsDBNull(lodrEL("ExpType")), Nothing, lodrEL("ExpType"))

            ' Null memo flags load as True (-1) for the invoice and False (0) for the journal.
            If Not IsDBNull(lodrEL("ShowMemoOnInvoice")) Then
                _ShowMemoOnInvoice = lodrEL("ShowMemoOnInvoice")
            Else
                _ShowMemoOnInvoice = True
            End If
            If Not IsDBNull(lodrEL("ShowMemoOnJournal")) Then
                _ShowMemoOnJournal = lodrEL("ShowMemoOnJournal")
            Else
                _ShowMemoOnJournal = False
            End If

            If Not IsDBNull(lodrEL("ELTaxFlag")) Then
                _ELTaxFlag = lodrEL("ELTaxFlag")
            Else
                _ELTaxFlag = 0
            End If

            ' A null WUD loads as 0.0.
            If Not IsDBNull(lodrEL("WUD")) Then
                _WUD = lodrEL("WUD")
            Else
                _WUD = 0.0
            End If

            If Not IsDBNull(lodrEL("IsProduct")) Then
                _IsProduct = lodrEL("IsProduct")
            Else
                _IsProduct = 0
            End If

            If Not IsDBNull(lodrEL("Reimbursable")) Then
                _Reimbursable = lodrEL("Reimbursable")
            Else
                _Reimbursable = 0
            End If

            Return True
        End With

    End Function


    Private Sub fp_CalcELChgAmt()
        '++++ Remedy Ticket No: S0060631

        Try
            ' Computes ELChargeAmt from units, cost, purchase tax, markup and the three rates.
            ' Example: cost 10, units 3, no purchase tax, markup 20 and one rate of 5 with the
            ' flag set: 30 × 1.2 = 36, plus 5% gives 37.80. With purchase tax 10: 30 / 1.1 =
            ' 27.2727, × 1.2 = 32.7273, plus 5% = 34.3636, rounded to 34.36 at two places. A
            ' failure leaves ELChargeAmt as it was.
            Dim ldUnits As Double = _ELUnits
            Dim ldCost As Double = _ELCost
            Dim ldMarkup As Double = _ELMarkup * 0.01
            Dim _lbBillable As Boolean = (_ELBillable <> 0)
            Dim lTax1Perc As Double
            ' Zero or negative rates count as no tax.
            If _ELTax1 > 0 Then
                lTax1Perc = _ELTax1 * 0.01
            Else
                lTax1Perc = 0.0
            End If
            Dim lTax2Perc As Double
            If _ELTax2 > 0 Then
                lTax2Perc = _ELTax2 * 0.01
            Else
                lTax2Perc = 0.0
            End If
            Dim lTax3Perc As Double
            If _ELTax3 > 0 Then
                lTax3Perc = _ELTax3 * 0.01
            Else
                lTax3Perc = 0.0
            End If
            ' purchase tax
            Dim ldCostAfterPuchaseTax, ldCostMarkedUp, lDMarkedUpAndTaxed, LdMarkupTaxes As Decimal

            ' Purchase tax is divided out of cost × units before markup is applied.
            ldCostAfterPuchaseTax = (CDbl(ldCost * ldUnits) / (1 + (PurchaseTaxRate / 100)))
            ldCostMarkedUp = ldCostAfterPuchaseTax
            ldCostMarkedUp = ldCostAfterPuchaseTax
            lDMarkedUpAndTaxed = ldCostMarkedUp * (1 + ldMarkup)
            ' A tax flag of 0 ignores the rates, so the charge is cost × units × (1 + markup)
            ' only.
            If _ELTaxFlag = 0 Then
                LdMarkupTaxes = CDec(0)
                ldCostMarkedUp = lDMarkedUpAndTaxed
            Else
                LdMarkupTaxes = (lDMarkedUpAndTaxed * (lTax1Perc + lTax2Perc + lTax3Perc))
                ldCostMarkedUp = lDMarkedUpAndTaxed + LdMarkupTaxes
                '' ++++ Remedy Ticket No: S0060631
                ldCostMarkedUp = Decimal.Round(ldCostMarkedUp, DecimalPlaces, MidpointRounding.AwayFromZero)
            End If
            ' Rounds half away from zero to DecimalPlaces, so 2.345 becomes 2.35 at two places;
            ' the result goes through the ELChargeAmt property.
            ELChargeAmt = Decimal.Round(ldCostMarkedUp, DecimalPlaces, MidpointRounding.AwayFromZero)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new row built from the fields. A pGUID that is not GUID text raises an exception,
    ''' which ends up in ErrorMessage. It returns True once the row is stored; success shows as
    ''' "Data saved successfully." in ReturnMessage.
    ''' </summary>
    Private Function SaveRecord(Optional ByVal pGUID As String = "") As Boolean
        Dim dr As DataRow
        Dim lbSaved As Boolean

        Try
            ' Resets _dt_EL and the adapter to an empty ExpenseLog query, so the one row added
            ' below is sent as an INSERT.
            GetELDataTableSchema("SELECT * FROM ExpenseLog WHERE 1=2;")
            dr = _dt_EL.NewRow


            If pGUID <> "" Then
                ' New Guid rejects text that is not a GUID; the exception is caught below into
                ' ErrorMessage.
                dr("ELID") = New Guid(pGUID)
            Else
                dr("ELID") = System.Guid.NewGuid
            End If
            ' _ELID becomes the GUID's text without braces, which later queries wrap in braces
            ' themselves.
            _ELID = dr("ELID").ToString
            dr("EmployeeID") = _EmployeeID
            dr("ProjectID") = _ProjectID
            dr("ExpID") = _ExpID
            If _ELDescription <> "" Then
                dr("ELDescription") = _ELDescription
            End If
            dr("ELDate") = _ELDate
            dr("ELTax1") = _ELTax1
            dr("ELTax2") = _ELTax2
            dr("ELTax3") = _ELTax3
            dr("ELTaxFlag") = _ELTaxFlag
            dr("IsSub") = _isSub
            ' An unset billed status is saved as "N".
            If _ELBilled = "" Then _ELBilled = "N"
            dr("ELBilled") = _ELBilled
            dr("ELBillable") = _ELBillable
            dr("ELPosted") = _ELPosted
            dr("ELCost") = _ELCost
            dr("ELChgAmt") = _ELChgAmt
            dr("ELUnits") = _ELUnits
            dr("ELMarkup") = _ELMarkup
            dr("ELMemoFlag") = _ELMemoFlag

            ' 99 means not set and leaves the column to its database default.
            If _ShowMemoOnInvoice <> 99 Then dr("ShowMemoOnInvoice") = _ShowMemoOnInvoice
            If _ShowMemoOnJournal <> 99 Then dr("ShowMemoOnJournal") = _ShowMemoOnJournal

            If _ELMemo <> "" Then
                dr("ELMemo") = _ELMemo

                ' The journal note is inserted before the entry row, linked by LinkID to the new
                ' ELID; if the later insert fails the note remains.
                If _ShowMemoOnJournal Then
                    Dim lsGuid As String
                    Dim lsSQL As String
                    lsGuid = System.Guid.NewGuid.ToString()

                    lsSQL = "INSERT INTO ProjectJournal(JournalID,ProjectID,JDate,EmployeeID,Notes,Status,JType,"
                    lsSQL = lsSQL & "LinkID,LastUpdated) VALUES("
                    If UCase(gs_DataProvider) = "JET" Then
                        lsSQL = lsSQL & " {guid {" & lsGuid & "}},'"
                    Else
                        lsSQL = lsSQL & " '{" & lsGuid & "}','"
                    End If
                    lsSQL = lsSQL & fp_SqlText(_ProjectID) & "',"
                    If UCase(gs_DataProvider) = "SQL" Then
                        lsSQL = lsSQL & "'" & MakeUSDATE(_ELDate) & "','"
                    Else
                        lsSQL = lsSQL & "#" & MakeUSDATE(_ELDate) & "#,'"
                    End If

                    lsSQL = lsSQL & fp_SqlText(_EmployeeID) & "','"
                    lsSQL = lsSQL & fp_SqlText(_ELMemo) & "',-1,8,'"
                    lsSQL = lsSQL & _ELID & "',"
                    If UCase(gs_DataProvider) = "SQL" Then
                        lsSQL = lsSQL & "'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "')"
                    Else
                        lsSQL = lsSQL & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ")"
                    End If

                    Call gf_ExecuteQuery(lsSQL, _Connection, True, False)
                End If

            End If

            ' A non-empty VendorBillID must be GUID text; empty leaves the column null.
            If _VendorBillID <> "" Then
                dr("VendorBillID") = New Guid(_VendorBillID)

            End If

            dr("WUD") = _WUD
            dr("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

            If _ApprovedBy <> "" Then
                dr("ApprovedBy") = _ApprovedBy
            End If

            dr("ApprovalStatus") = _ApprovalStatus

            'ELFlag1 Boolean 
            dr("ELFlag1") = _ELFlag1
            'ELFlag2 Boolean 
            dr("ELFlag2") = _ELFlag2
            'ELFlag3 Boolean 
            dr("ELFlag3") = _ELFlag3

            dr("ELPaid") = _ELPaid

            ' CreatedOn is stamped with the current UTC time; the CreatedOn property is not used
            ' for new rows.
            dr("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)

            If Not _ExpType Is Nothing Then
                dr("ExpType") = _ExpType
            End If

            dr("Other1") = _Other1
            dr("Other2") = _Other2
            dr("Other3") = _Other3
            If _WebSuiteVersion > 14 Then
                dr("Other4") = _Other4
                dr("Other5") = _Other5
                dr("Other6") = _Other6
            End If
            dr("Classification") = _Classification

            If _WebSuiteVersion > 12 Then
                If (_IncomeAccountID <> "") Then dr("IncomeAccountID") = _IncomeAccountID
                If (_ExpenseAccountID <> "") Then dr("ExpenseAccountID") = _ExpenseAccountID
            End If

            ' Empty Other values become NULL after assignment.
            If dr("Other1") = "" Then
                dr("Other1") = System.DBNull.Value
            End If
            If dr("Other2") = "" Then
                dr("Other2") = System.DBNull.Value
            End If
            If dr("Other3") = "" Then
                dr("Other3") = System.DBNull.Value
            End If
            If _WebSuiteVersion > 14 Then
                If dr("Other4") = "" Then
                    dr("Other4") = System.DBNull.Value
                End If
                If dr("Other5") = "" Then
                    dr("Other5") = System.DBNull.Value
                End If
                If dr("Other6") = "" Then
                    dr("Other6") = System.DBNull.Value
                End If
            End If

            dr("IsProduct") = _IsProduct

            dr("Reimbursable") = _Reimbursable
            dr("ELXtra") = _ELXtra


            dr("PurchaseTaxRate") = _PurchaseTaxRate


            If _WebSuiteVersion > 12 Then

                ' The variable first holds the employee's CurrencyID, then the multiplier. No
                ' currency gives multiplier 1 and no CurrencyID; a currency with no multiplier row
                ' also gives 1. ELCostForeign is multiplier × cost, for example 0.8 × 50 = 40.
                Dim lsCurrencyMultiplier As String = gf_ExecuteQueryScalar("SELECT CurrencyID From Employee Where EmployeeID='" & fp_SqlText(_EmployeeID) & "'", _Connection, True) & ""
                If lsCurrencyMultiplier = "" Then
                    dr("CurrencyMultiplier") = 1
                Else
                    dr("CurrencyID") = lsCurrencyMultiplier
                    Dim SqlForDefaultInvSignature As String = "SELECT CurrentMultiplier From CurrencyMultiplier Where "
                    If UCase(gs_DataProvider) = "SQL" Then
                        SqlForDefaultInvSignature = SqlForDefaultInvSignature & "CurrencyID='{" & fp_SqlText(lsCurrencyMultiplier) & "}'"
                    Else
                        SqlForDefaultInvSignature = SqlForDefaultInvSignature & "CurrencyID={guid {" & fp_SqlText(lsCurrencyMultiplier) & "}}"
                    End If
                    lsCurrencyMultiplier = gf_ExecuteQueryScalar(SqlForDefaultInvSignature, _Connection, True) & ""
                    If lsCurrencyMultiplier.Trim = "" Then
                        lsCurrencyMultiplier = 1
                    End If
                    dr("CurrencyMultiplier") = CDbl(lsCurrencyMultiplier)
                End If
                dr("ELCostForeign") = dr("CurrencyMultiplier") * dr("ELCost")


            End If


            If _WebSuiteVersion >= 16 Then
                ' The project's ClassID wins; the expense type's is the fallback.
                If Not _ProjectTable Is Nothing AndAlso _ProjectTable.Rows.Count > 0 AndAlso Not IsDBNull(_ProjectTable.Rows(0).Item("ClassID")) Then
                    dr("ClassID") = _ProjectTable.Rows(0).Item("ClassID")
                ElseIf Not _ExpenseTable Is Nothing Then
                    If _ExpenseTable.Rows.Count > 0 Then
                        If Not IsDBNull(_ExpenseTable.Rows(0).Item("ClassID")) Then
                            dr("ClassID") = _ExpenseTable.Rows(0).Item("ClassID")
                        End If
                    End If
                End If
            End If

            _dt_EL.Rows.Add(dr)
            ' Sends the INSERT built by the command builder. lbSaved is set right after, so a
            ' later failure in the accounting step still returns True while ErrorMessage records
            ' it; workflow errors are caught without a message.
            Call _da_EL.Update(_dt_EL)
            lbSaved = True
            Try

                ' Only entries approved with status 2 get a workflow record, carrying date,
                ' employee, project, expense and units.
                If dr("ApprovalStatus").ToString = "2" Then
                    Call gf_WriteToWorkFlow(dr("ELID").ToString, ModuleName.ExpenseLog, EntryType.Add, _EmployeeID, dr("EmployeeID") & "", "", "Billing and Payroll", Nothing, Nothing, "", -1, New String() {dr("ELDate"), dr("EmployeeID"), dr("ProjectID"), dr("ExpID"), dr("ELUnits")}, _Connection)

                End If
            Catch ex As Exception
            End Try
            '----------------------------

            If _WebSuiteVersion >= 16 Then
                ' As on update, the accounting object regenerates reimbursable vendor bills for
                ' the new ELID.
                Dim arlELIDs As New ArrayList
                arlELIDs.Add(_ELID)
                Dim oconn As OleDb.OleDbConnection

                oconn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & _Connection.ConnectionString)
                oconn.Open()
                Dim objAccounts As BQAccounting2017.BQAccounting.BQAccounting
                objAccounts = New BQAccounting2017.BQAccounting.BQAccounting("SQL", oconn, "C:\VelroVioData\AppLog\" & oconn.Database)
                objAccounts.Connection = oconn
                objAccounts.DataProvider = "SQL"
                objAccounts.UserID = _gsUserID
                objAccounts.InsertReimbursableVB(arlELIDs, False, False)
                oconn.Close()
                oconn.Dispose()
            End If


            _ReturnMessage = "Data saved successfully."
        Catch objError As Exception
            _ErrorMessage = "Error:--- " & objError.Message

        End Try
        Return lbSaved
    End Function

    ''' <summary>
    ''' Adjusts the project's expense totals instead of re-summing them. For an existing entry it
    ''' first subtracts the stored cost × units (the stored charge from the bill totals), then
    ''' (unless deleting) adds the current entry.
    ''' Billable entries move calc_TotReimbExpCost and the two bill totals; non-billable ones move
    ''' calc_TotNonReimbExpCost; both move calc_TotalExpCostAmt and ProjectCost. Example: a new
    ''' billable entry with cost 10, units 3 and charge 36 raises the three cost figures by 30 and
    ''' the two bill figures by 36.
    ''' </summary>
    Private Sub fp_RedoProjectAmtsChg(Optional ByVal isNewEntry As Boolean = True, Optional ByVal lb_Delete As Boolean = False)
        ' A Boolean from 1 is True; the billable flags are compared with it below, so those
        ' branches run whenever the entry is billable.
        Dim lbExpense As Boolean = 1
        Dim lsSQL As String
        ' Totals are held as strings and converted by VB during arithmetic; one that is never
        ' assigned is written back as NULL.
        Dim lsProjectTotNonReimbExpCost, lsProjectTotReimbExpCost, lsProjectTotalExpCostAmt, lsProjectCost, lsProjectTotalExpBillAmt, lsProjectTotalAmtBillable As String
        Dim ldNewAmount, ldQuantity As Double
        Dim ldrTC() As DataRow
        Dim lbBillable As Short = _ELBillable
        Dim ldUnits As Double = _ELUnits
        Dim ldCost As Decimal = _ELCost
        Dim ldBill As Decimal = _ELChgAmt

        Dim lodsTimeCard As New DataSet
        Dim lodaTimeCard As SqlDataAdapter
        ' The project row is loaded only to have an updatable row for the write at the end; the
        ' starting figures come from ProjectTable, so that table must be current.
        lsSQL = "SELECT ProjectID,calc_TotNonReimbExpCost,calc_TotReimbExpCost,calc_TotalExpCostAmt,calc_TotalExpBillAmt,ProjectCost,calc_TotalAmtBillable FROM PROJECT WHERE ProjectID = '" & fp_SqlText(_ProjectID) & "';"
        lodaTimeCard = New SqlDataAdapter(lsSQL, _Connection)

        Dim lodcbTimeCard As SqlCommandBuilder
        lodcbTimeCard = New SqlCommandBuilder(lodaTimeCard)

        Call lodaTimeCard.Fill(lodsTimeCard, "Proj")

        Try
            With _ProjectTable
                If Not _ProjectTable Is Nothing Then
                    If _ProjectTable.Rows.Count > 0 Then
                        If Not IsDBNull(.Rows(0).Item("calc_TotNonReimbExpCost")) Then
                            lsProjectTotNonReimbExpCost = CDbl(.Rows(0).Item("calc_TotNonReimbExpCost"))
                        End If
                        If Not IsDBNull(.Rows(0).Item("calc_TotReimbExpCost")) Then
                            lsProjectTotReimbExpCost = CDbl(.Rows(0).Item("calc_TotReimbExpCost"))
                        End If
                        If Not IsDBNull(.Rows(0).Item("calc_TotalExpCostAmt")) Then
                            lsProjectTotalExpCostAmt = CDbl(.Rows(0).Item("calc_TotalExpCostAmt"))
                        End If
                        If Not IsDBNull(.Rows(0).Item("ProjectCost")) Then
                            lsProjectCost = CDbl(.Rows(0).Item("ProjectCost"))
                        End If
                        If Not IsDBNull(.Rows(0).Item("calc_TotalExpBillAmt")) Then
                            lsProjectTotalExpBillAmt = CDbl(.Rows(0).Item("calc_TotalExpBillAmt"))
                        End If
                        If Not IsDBNull(.Rows(0).Item("calc_TotalAmtBillable")) Then
                            lsProjectTotalAmtBillable = CDbl(.Rows(0).Item("calc_TotalAmtBillable"))
                        End If
                    End If
                End If

            End With

            Dim lbBillableExpense As Boolean
            Dim lbSkipTimeCard As Boolean
            Dim ldOldAmount As Double
            Dim ldOldBill As Double

            lbBillableExpense = CBool(lbBillable)
            ' + Rmedy Ticket No: S0078571

            If CStr(ldUnits) = "" Then
                ldQuantity = CDbl("1")
            Else
                ldQuantity = ldUnits
            End If

            ' + Rmedy Ticket No: S0078571

            ldNewAmount = CDbl(FormatNumber(ldQuantity * ldCost, DecimalPlaces))

            ' For a stored entry the old billable flag, cost×units and charge are read; with no
            ' stored row they stay False and 0, so nothing is subtracted.
            If isNewEntry = False Then
                lsSQL = "SELECT ELBillable,(ELCost*ELUnits) AS OrginalAmount,ELChgAmt FROM ExpenseLog WHERE "
                If _databaseType = DataBaseType.MSAccess Then
                    lsSQL = lsSQL & "ELID={guid {" & fp_SqlText(_ELID) & "}};"
                ElseIf _databaseType = DataBaseType.SQL Then
                    lsSQL = lsSQL & "ELID='{" & fp_SqlText(_ELID) & "}';"
                End If

                Dim lsqlReader As SqlDataReader
                Dim lsqlCmd As New SqlCommand(lsSQL, _Connection)

                lsqlReader = lsqlCmd.ExecuteReader()

                While lsqlReader.Read
                    lbSkipTimeCard = CBool(lsqlReader(0))
                    ' The old amount is rounded to DecimalPlaces, and a null charge counts as 0.
                    ldOldAmount = CDbl(FormatCurrency(CDbl(lsqlReader(1)), DecimalPlaces)) ' + Rmedy Ticket No: S0078571
                    ldOldBill = If(IsDBNull(lsqlReader(2)), 0.0, CDbl(lsqlReader(2)))
                End While

                lsqlCmd.Dispose()
                lsqlReader.Close()

                ' The stored billable flag, not the current one, picks which totals lose the old
                ' amount, so switching between billable and non-billable moves the amount between
                ' the two cost totals.
                If lbSkipTimeCard Then
                    If lbSkipTimeCard = lbExpense Then
                        lsProjectTotNonReimbExpCost = lsProjectTotNonReimbExpCost
                        lsProjectTotReimbExpCost = lsProjectTotReimbExpCost - ldOldAmount
                        lsProjectTotalExpCostAmt = lsProjectTotalExpCostAmt - ldOldAmount
                        lsProjectCost = lsProjectCost - ldOldAmount
                        lsProjectTotalExpBillAmt = lsProjectTotalExpBillAmt - ldOldBill
                        lsProjectTotalAmtBillable = lsProjectTotalAmtBillable - ldOldBill

                    End If

                Else
                    lsProjectTotNonReimbExpCost = CDbl(lsProjectTotNonReimbExpCost) - ldOldAmount
                    lsProjectTotReimbExpCost = lsProjectTotReimbExpCost
                    lsProjectTotalExpCostAmt = CDbl(lsProjectTotalExpCostAmt) - ldOldAmount
                    lsProjectCost = CDbl(lsProjectCost) - ldOldAmount
                    lsProjectTotalExpBillAmt = lsProjectTotalExpBillAmt
                    lsProjectTotalAmtBillable = lsProjectTotalAmtBillable

                End If

            End If

            ' On delete nothing is added back; otherwise the current flag picks the totals that
            ' gain the new amount and, for billable entries, the charge.
            If Not lb_Delete Then
                If lbBillableExpense Then
                    If lbBillableExpense = lbExpense Then
                        lsProjectTotNonReimbExpCost = lsProjectTotNonReimbExpCost
                        lsProjectTotReimbExpCost = lsProjectTotReimbExpCost + ldNewAmount
                        lsProjectTotalExpCostAmt = lsProjectTotalExpCostAmt + ldNewAmount
                        lsProjectCost = lsProjectCost + ldNewAmount
                        lsProjectTotalExpBillAmt = lsProjectTotalExpBillAmt + (ldBill)
                        lsProjectTotalAmtBillable = lsProjectTotalAmtBillable + (ldBill)

                    End If

                Else
                    lsProjectTotNonReimbExpCost = CDbl(lsProjectTotNonReimbExpCost) + ldNewAmount
                    lsProjectTotReimbExpCost = lsProjectTotReimbExpCost
                    lsProjectTotalExpCostAmt = CDbl(lsProjectTotalExpCostAmt) + ldNewAmount
                    lsProjectCost = CDbl(lsProjectCost) + ldNewAmount
                    lsProjectTotalExpBillAmt = lsProjectTotalExpBillAmt
                    lsProjectTotalAmtBillable = lsProjectTotalAmtBillable

                End If
            End If


            ' If the project row is missing nothing is written.
            ldrTC = lodsTimeCard.Tables("Proj").Select("ProjectID = '" & fp_SqlText(_ProjectID) & "'")

            If Not ldrTC Is Nothing Then
                If ldrTC.Length > 0 Then
                    ldrTC(0).BeginEdit()
                    ' A total left empty is stored as NULL.
                    ldrTC(0)("calc_TotNonReimbExpCost") = If(lsProjectTotNonReimbExpCost <> "", lsProjectTotNonReimbExpCost, DBNull.Value)
                    ldrTC(0)("calc_TotReimbExpCost") = If(lsProjectTotReimbExpCost <> "", lsProjectTotReimbExpCost, DBNull.Value)
                    ldrTC(0)("calc_TotalExpCostAmt") = If(lsProjectTotalExpCostAmt <> "", lsProjectTotalExpCostAmt, DBNull.Value)
                    ldrTC(0)("ProjectCost") = If(lsProjectCost <> "", lsProjectCost, DBNull.Value)
                    ldrTC(0)("calc_TotalExpBillAmt") = If(lsProjectTotalExpBillAmt <> "", lsProjectTotalExpBillAmt, DBNull.Value)
                    ldrTC(0)("calc_TotalAmtBillable") = If(lsProjectTotalAmtBillable <> "", lsProjectTotalAmtBillable, DBNull.Value)

                    ldrTC(0).EndEdit()

                    Try
                        lodaTimeCard.Update(lodsTimeCard.Tables("Proj"))
                    Catch
                    End Try

                End If
            End If

        Catch ex As Exception

        Finally
            Erase ldrTC
        End Try
    End Sub

    Private Function LockAtContractAmount() As Boolean

        ' Returns True to refuse the entry, setting ReturnMessage. PreventEL refuses at once; with
        ' a non-zero contract amount, the spent figure from gp_ContractAmountSpent plus this
        ' entry's share minus its stored share is compared with the contract. Example: contract
        ' 1000, spent 980, this entry 30, stored share 0 gives 1010; a non-zero StopatLimit
        ' refuses, otherwise the entry passes. A zero contract amount or an exception returns
        ' False.
        Dim ldContractAmount, ldSpentWOExtra, ldELAmt, ldSpentWITHExtra As Double

        Dim ldSpentMainConAmnt, ldExpCostAmt As Double


        Try

            If Not _ProjectTable Is Nothing Then
                If _ProjectTable.Rows.Count > 0 Then
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotalLaborBillAmtWOExtra")) Then
                        ldSpentMainConAmnt = CDbl(_ProjectTable.Rows(0).Item("calc_TotalLaborBillAmtWOExtra"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost")) Then
                        ldExpCostAmt = CDbl(_ProjectTable.Rows(0).Item("calc_TotNonReimbExpCost"))
                    End If
                    If Not IsDBNull(_ProjectTable.Rows(0).Item("ProjectConAmt")) Then
                        ldContractAmount = CDbl(_ProjectTable.Rows(0).Item("ProjectConAmt"))
                    Else
                        ldContractAmount = 0.0
                    End If

                    If Not IsDBNull(_ProjectTable.Rows(0).Item("calc_TotReimbExpCost")) Then
                        ldSpentWOExtra = CDbl(_ProjectTable.Rows(0).Item("calc_TotReimbExpCost"))
                    End If

                    If Not _ProjectTable Is Nothing Then
                        If _ProjectTable.Rows(0).Item("PreventEL") = -1 Then
                            _ReturnMessage = "You cannot record entries, because Prevent EL rule is set ON for the selected project."
                            Return True
                        End If

                    End If

                    If ldContractAmount <> 0.0 Then

                        Call gp_ContractAmountSpent(_ProjectTable.Rows(0).Item("ProjectID"), _EvaluateTEBillableOnly, _ProjectTable.Rows(0).Item("ExpPartofContract"), ldSpentWITHExtra, ldELAmt, _Connection)

                        ' Subtracting fp_OriginalAmount keeps an update from counting the entry's
                        ' old and new amounts together; for an ELID with no stored row it
                        ' subtracts 0.
                        ldSpentWITHExtra = ldSpentWITHExtra + ff_ContractAmountSpentByCurrentEntry(_ProjectTable.Rows(0).Item("ExpPartofContract")) - fp_OriginalAmount(_ProjectTable.Rows(0).Item("ProjectID"), _ProjectTable.Rows(0).Item("ExpPartofContract"), _ELID)

                        If ldContractAmount < ldSpentWITHExtra Then

                            If _ProjectTable.Rows(0).Item("StopatLimit") <> 0 Then
                                _ReturnMessage = "Settings for this project prevent entries when over-budget."
                                Return True
                            ElseIf _ProjectTable.Rows(0).Item("StopatLimit") = 0 And _ProjectTable.Rows(0).Item("SkipELEVal") = 0 Then
                                If _ProjectTable.Rows(0).Item("ExpPartofContract") = 0 Then
                                    If _ELBillable = 0 Then
                                        _ELBillable = -1
                                    End If
                                    If _ELBillable = -1 Then
                                        _ELXtra = -1
                                    End If
                                End If
                                Return False
                            ElseIf _ProjectTable.Rows(0).Item("StopatLimit") = 0 And _ProjectTable.Rows(0).Item("SkipELEVal") <> 0 Then
                                Return False
                            End If
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            _ErrorMessage = ex.Message
        End Try
    End Function


    Function fp_OriginalAmount(ByVal ls_ProjectID As String, ByVal lb_ExpPartOfContractAmt As Boolean, ByVal ls_CurELID As String) As Double

        ' Returns the stored entry's share of contract spending under the same four cases as
        ' ff_ContractAmountSpentByCurrentEntry; an empty result gives 0.
        Dim _temSqlStatement, _tempAmount As String
        Dim _gldOriginalAmount As Double = 0.0
        ' Expenses outside the contract count cost×units only while ELXtra is 0, and with
        ' EvaluateTEBillableOnly only for billable entries.
        If Not lb_ExpPartOfContractAmt Then
            If Not Me._EvaluateTEBillableOnly Then
                _temSqlStatement = "SELECT SUM(ELCost*ELUnits) as Amount"
                _temSqlStatement = _temSqlStatement + " From ExpenseLog"
                _temSqlStatement = _temSqlStatement + " Where ELXtra=0 AND ProjectID='" & fp_SqlText(ls_ProjectID) & "'"
                If gs_DataProvider = "JET" Then
                    _temSqlStatement = _temSqlStatement + " AND ELID={guid {" & fp_SqlText(ls_CurELID) & "}};"
                Else
                    _temSqlStatement = _temSqlStatement + " AND ELID='{" & fp_SqlText(ls_CurELID) & "}';"

                End If
                _tempAmount = gf_ExecuteQueryScalar(_temSqlStatement, _Connection, True)
                If _tempAmount <> "" Then
                    _gldOriginalAmount = CDbl(_tempAmount)
                End If
            Else
                _temSqlStatement = "SELECT SUM(ELCost*ELUnits) as Amount"
                _temSqlStatement = _temSqlStatement + " From ExpenseLog"
                _temSqlStatement = _temSqlStatement + " Where ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fp_SqlText(ls_ProjectID) & "'"
                If gs_DataProvider = "JET" Then
                    _temSqlStatement = _temSqlStatement + " AND ELID={guid {" & fp_SqlText(ls_CurELID) & "}};"
                Else
                    _temSqlStatement = _temSqlStatement + " AND ELID='{" & fp_SqlText(ls_CurELID) & "}';"

                End If
                _tempAmount = gf_ExecuteQueryScalar(_temSqlStatement, _Connection, True)
                If _tempAmount <> "" Then
                    _gldOriginalAmount = CDbl(_tempAmount)
                End If

            End If
        Else
            ' Expenses in the contract count non-billable entries at cost×units and billable
            ' non-extra ones at cost×units×(1+markup/100)×(1+rates/100), the two SELECTs joined by
            ' UNION ALL. With cost 10, units 3, markup 20 and rates totalling 5: 30 × 1.2 × 1.05 =
            ' 37.8.
            If Not Me._EvaluateTEBillableOnly Then

                _temSqlStatement = "SELECT SUM(ELCost*ELUnits)  as Amount"
                _temSqlStatement = _temSqlStatement + " From ExpenseLog"
                _temSqlStatement = _temSqlStatement + " Where ELBillable=0 AND ProjectID='" & fp_SqlText(ls_ProjectID) & "'"
                If gs_DataProvider = "JET" Then
                    _temSqlStatement = _temSqlStatement + " AND ELID={guid {" & fp_SqlText(ls_CurELID) & "}}"
                Else
                    _temSqlStatement = _temSqlStatement + " AND ELID='{" & fp_SqlText(ls_CurELID) & "}'"
                End If

                _temSqlStatement = _temSqlStatement & " UNION ALL"

                _temSqlStatement = _temSqlStatement + " SELECT SUM((ELCost*ELUnits) + (ELCost*ELUnits*(ELMarkup/100)) + (((ELCost*ELUnits)+ (ELCost*ELUnits*(ELMarkup/100)))*((ELTax1+ELTax2+ELTax3)/100))  )  as Amount"
                _temSqlStatement = _temSqlStatement + " From ExpenseLog"
                _temSqlStatement = _temSqlStatement + " Where ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fp_SqlText(ls_ProjectID) & "'"
                If gs_DataProvider = "JET" Then
                    _temSqlStatement = _temSqlStatement + " AND ELID={guid {" & fp_SqlText(ls_CurELID) & "}};"
                Else
                    _temSqlStatement = _temSqlStatement + " AND ELID='{" & fp_SqlText(ls_CurELID) & "}';"
                End If
                _tempAmount = gf_ExecuteQueryScalar(_temSqlStatement, _Connection, True)

                If _tempAmount <> "" Then
                    _gldOriginalAmount = CDbl(_tempAmount)
                End If
            Else

                ' With EvaluateTEBillableOnly only the billable non-extra form is counted.
                _temSqlStatement = "SELECT SUM((ELCost*ELUnits) + (ELCost*ELUnits*(ELMarkup/100)) + (((ELCost*ELUnits)+ (ELCost*ELUnits*(ELMarkup/100)))*((ELTax1+ELTax2+ELTax3)/100))  )  as Amount"
                _temSqlStatement = _temSqlStatement + " From ExpenseLog Where ELBillable=-1 AND ELXtra=0 AND ProjectID='" & fp_SqlText(ls_ProjectID) & "'"
                If gs_DataProvider = "JET" Then
                    _temSqlStatement = _temSqlStatement + " AND ELID={guid {" & fp_SqlText(ls_CurELID) & "}};"
                Else
                    _temSqlStatement = _temSqlStatement + " AND ELID='{" & fp_SqlText(ls_CurELID) & "}';"

                End If
                _tempAmount = gf_ExecuteQueryScalar(_temSqlStatement, _Connection, True)
                If _tempAmount <> "" Then
                    _gldOriginalAmount = CDbl(_tempAmount)
                End If

            End If

        End If

        Return _gldOriginalAmount


    End Function

    Private Function ff_ContractAmountSpentByCurrentEntry(ByVal lb_ExpPartOfContractAmt As Boolean) As Double

        ' Applies the same rules to the current fields: a billable, non-extra entry with cost 10,
        ' units 3, markup 20 and rates totalling 5 counts 30 + 6 + 1.8 = 37.8 when expenses are in
        ' the contract and 30 when they are outside it; any other combination counts 0.
        Dim _gldContractAmtByCurrEntry As Double = 0.0

        If Not lb_ExpPartOfContractAmt Then

            If Not Me._EvaluateTEBillableOnly Then

                If Me._ELXtra = 0 Then
                    _gldContractAmtByCurrEntry = (Me._ELCost * Me._ELUnits)

                End If
            Else
                If Me._ELBillable = -1 And Me._ELXtra = 0 Then
                    _gldContractAmtByCurrEntry = Me._ELCost * Me._ELUnits

                End If
            End If
        Else

            If Not Me._EvaluateTEBillableOnly Then
                If Me._ELBillable = 0 Then
                    _gldContractAmtByCurrEntry = Me._ELCost * Me._ELUnits
                ElseIf Me._ELBillable = -1 And Me._ELXtra = 0 Then
                    _gldContractAmtByCurrEntry = (Me._ELCost * Me._ELUnits) + (Me._ELCost * Me._ELUnits * (Me._ELMarkup / 100)) + ((Me._ELCost * Me._ELUnits) * (1 + Me._ELMarkup / 100) * ((Me._ELTax1 + Me._ELTax2 + Me._ELTax3) / 100))

                End If
            Else
                If Me._ELBillable = -1 And Me._ELXtra = 0 Then
                    _gldContractAmtByCurrEntry = (Me._ELCost * Me._ELUnits) + (Me._ELCost * Me._ELUnits * (Me._ELMarkup / 100)) + ((Me._ELCost * Me._ELUnits) * (1 + Me._ELMarkup / 100) * ((Me._ELTax1 + Me._ELTax2 + Me._ELTax3) / 100))

                End If
            End If

        End If

        Return _gldContractAmtByCurrEntry

    End Function

    Private Function fp_CheckProjectStartDateRule() As Boolean
        ' Applies only above version 16, and only when FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD is
        ' "1" (blank counts as "0"). Then an entry dated before the project start is refused, e.g.
        ' start on the 10th and entry on the 9th; a start value that is not a date skips the test.
        If _WebSuiteVersion <= 16 Then Return True

        Dim lsAllowEntryOnPostPS As String = clsGlobalProc.GetSettings("FRMTIMECARD_ALLOW_ENTRY_ONANDAFTER_PSD", "0", _Connection)

        If lsAllowEntryOnPostPS.Trim = "" Then lsAllowEntryOnPostPS = "0"
        If lsAllowEntryOnPostPS = "1" Then
            If IsDate(ProjectTable.Rows(0).Item("ProjectStartDate")) Then
                If ELDate < CDate(ProjectTable.Rows(0).Item("ProjectStartDate")) Then
                    _ReturnMessage = "Expense entry date cannot be less than project start date"
                    Return False
                End If

            End If
        End If

        Return True
    End Function

    Public Function fp_CheckExpenseEntryPriorPastDateRule() As Boolean
        ' Compares ELDate with today in whole days. Past dates must lie within
        ' FRMEXPLOG_ELDATELIMIT days and future ones within FRMEXPLOG_ELDATELIMITFORWARD, both "0"
        ' by default, so with defaults only today passes. Example: limit 7, an entry 10 days old
        ' gives 10 > 7 and is refused, 7 days old passes. Any exception lets the entry pass.
        Try
            Dim ldELDate As Date
            ldELDate = Me.ELDate
            If Me.AllowExpenseEntryOverPriorPastDate Then Return True
            Dim liExpenseEntryPriorPastDaysLimit As Integer
            liExpenseEntryPriorPastDaysLimit = clsGlobalProc.GetSettings("FRMEXPLOG_ELDATELIMIT", "0", _Connection)

            Dim liExpenseEntryInAdvPastDaysLimit As Integer
            liExpenseEntryInAdvPastDaysLimit = clsGlobalProc.GetSettings("FRMEXPLOG_ELDATELIMITFORWARD", "0", _Connection)

            ' Positive means ELDate is in the past, negative in the future.
            Dim liDaysDiff As Long = DateDiff(DateInterval.Day, ldELDate, Today)

            Select Case liDaysDiff
                Case Is = 0

                Case Is > 0

                    If liDaysDiff > liExpenseEntryPriorPastDaysLimit Then
                        _ReturnMessage = "Your security settings restrict you from recording an expense entry" & vbCrLf
                        _ReturnMessage &= "that is more than " & liExpenseEntryPriorPastDaysLimit & " days old." & vbCrLf
                        Return False
                    End If
                Case Is < 0
                    If -liDaysDiff > liExpenseEntryInAdvPastDaysLimit Then
                        _ReturnMessage = "Your security settings restrict you from recording an expense entry" & vbCrLf
                        _ReturnMessage &= "that is more than " & liExpenseEntryInAdvPastDaysLimit & " days in advance." & vbCrLf
                        Return False
                    End If

            End Select
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    Private Shared Function fp_SqlText(ByVal value As Object) As String
        ' Prepares text for a single-quoted SQL literal by doubling quotes, so it's becomes it''s;
        ' Nothing and DBNull give "".
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function
End Class
End Namespace
