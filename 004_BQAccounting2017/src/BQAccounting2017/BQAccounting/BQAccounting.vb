' Holds the general-ledger account codes an accounting object posts to, beginning with built-in
' codes and replacing them with stored settings when the object is built. The constructor records
' the data provider, the OleDb connection and the log path, writes a log entry, then calls
' SetDefaultAccounts. Each cc field is both the starting value of its matching c field and the
' fallback passed to gf_GetSettings, so an account without a stored setting keeps the same code
' either way.
Imports Microsoft.VisualBasic


Namespace BQAccounting2017.BQAccounting
Partial Public Class BQAccounting
    Implements IDisposable

    ''' <summary>
    ''' Built-in codes, set once here and passed as the default argument to each settings read.
    ''' </summary>
    Dim ccAPAccount As String = "20000"
    Dim ccARAccount As String = "11000"
    Dim ccUnDepositedFundAccount As String = "12000"
    Dim ccDefaultIncomeAccount As String = "40000"
    Dim ccDefaultExpenseAccount As String = "60001"
    Dim ccDefaultRetainerLiabilityAccount As String = "2200"
    Private cLegacyPayments As String = "12010"

    Dim ccMainServiceTax As String = "25100"
    Dim ccMainExpenseTax As String = "25200"
    Dim ccServiceTax As String = "25300"
    Dim ccExpenseTax As String = "25400"

    ''' <summary>
    ''' Filled by SetDefaultAccounts; any field not yet read when a read throws keeps its built-in default.
    ''' </summary>
    Dim cAPAccount As String = ccAPAccount
    Dim cARAccount As String = ccARAccount
    Dim cUnDepositedFundAccount As String = ccUnDepositedFundAccount
    Dim cDefaultIncomeAccount As String = ccDefaultIncomeAccount
    Dim cDefaultExpenseAccount As String = ccDefaultExpenseAccount
    ''' <summary>
    ''' Starts from the general income code, so invoices without items post to the same income
    ''' account unless their own setting is found.
    ''' </summary>
    Dim cDefaultIncomeWithOutItemsAccount As String = ccDefaultIncomeAccount
    Dim cDefaultRetainerLiabilityAccount As String = ccDefaultRetainerLiabilityAccount

    Dim cMainServiceTax As String = ccMainServiceTax
    Dim cMainExpenseTax As String = ccMainExpenseTax
    Dim cServiceTax As String = ccServiceTax
    Dim cExpenseTax As String = ccExpenseTax

    Dim disposed As Boolean = False
    Dim _cnGlobalBQAccounting As System.Data.OleDb.OleDbConnection = Nothing      'Connection Object

    ''' <summary>
    ''' Stays "SUPERVISOR" until the UserID property is set, because the constructor does not assign
    ''' it.
    ''' </summary>
    Dim _gs_UserID As String = "SUPERVISOR"    'User ID
    Dim _gs_LogFilePath As String = Nothing      'LogfilePath
    Public Sub New(pDataProvider As String, pConnection As System.Data.OleDb.OleDbConnection, pLogFilePath As String)
        MyBase.New()
        Me.DataProvider = pDataProvider
        ' The properties are assigned before the log call and SetDefaultAccounts, so both calls
        ' run with the connection, provider and log path already in place.
        Me.Connection = pConnection
        Me.LogFilePath = pLogFilePath
        gp_LogExceptionHandler(Nothing, False, "BQACCOUNTING2016 DLL CONSTRUCTOR CALLED... ")
        SetDefaultAccounts()
    End Sub


    Public Property DataProvider() As String
        Get
            Return Me._gs_DataProvider
        End Get
        Set(value As String)
            ' Stored in upper case, so the getter returns the upper-case form whatever casing the
            ' caller passed.
            Me._gs_DataProvider = UCase(value)
        End Set
    End Property
    Public Property Connection() As System.Data.OleDb.OleDbConnection
        Get
            Return Me._cnGlobalBQAccounting
        End Get
        Set(value As System.Data.OleDb.OleDbConnection)
            Me._cnGlobalBQAccounting = value
        End Set
    End Property
    Public Property UserID() As String
        Get
            Return Me._gs_UserID
        End Get
        Set(value As String)
            Me._gs_UserID = value
        End Set
    End Property
    Public Property LogFilePath() As String
        Get
            Return Me._gs_LogFilePath
        End Get
        Set(value As String)
            Me._gs_LogFilePath = value
        End Set
    End Property




#Region "Set Default Account"
    Private Sub SetDefaultAccounts()
        Dim loException As Exception
        Try
            ' Every read uses the "AP" group and the "String" type. Appending "" makes the result
            ' a String, so a Nothing result becomes an empty code rather than the fallback.
            cAPAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_ACCOUNTSPAYABLE", "String", ccAPAccount) & ""
            cARAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_ACCOUNTSRECEIVABLE", "String", ccARAccount) & ""
            cUnDepositedFundAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS", "String", ccUnDepositedFundAccount) & ""

            cDefaultIncomeAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_INCOMEACCOUNT", "String", ccDefaultIncomeAccount) & ""
            cDefaultExpenseAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_EXPENSEACCOUNT", "String", ccDefaultExpenseAccount) & ""
            cDefaultRetainerLiabilityAccount = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_RETAINERANDLIABILITYACCOUNT", "String", ccDefaultRetainerLiabilityAccount) & ""


            cMainServiceTax = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_TAX_MSTP", "String", ccMainServiceTax) & ""
            cMainExpenseTax = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_TAX_METP", "String", ccMainExpenseTax) & ""
            cServiceTax = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_TAX_STP", "String", ccServiceTax) & ""
            cExpenseTax = gf_GetSettings("AP", "SYSTEM_DEFAULT_ACC_TAX_ETP", "String", ccExpenseTax) & ""


            ' Read last, so if an earlier read throws, this account keeps the general income code.
            cDefaultIncomeWithOutItemsAccount = gf_GetSettings("AP", "DEFAULT_INCOME_ACCOUNT_INVOICES_WO_ITEMS", "String", ccDefaultIncomeAccount) & ""


        Catch loException
            ' The exception is logged and not rethrown, so construction still completes with
            ' whatever codes were loaded up to that point.
            gp_LogExceptionHandler(loException, False, "")
        End Try
    End Sub
#End Region

End Class
End Namespace
