Imports System.Data.OleDb
Imports System.Resources
Imports BQTimeLock2017Netx64

Partial Public Class BankRegister
    Inherits BasePage
    Private daAPTransaction As OleDbDataAdapter
    Private daAPTransactionDetails As OleDbDataAdapter
    Private daAPCheckDetails As OleDbDataAdapter
    Private daAPDeposit As OleDbDataAdapter
    Private daAPDepositDetails As OleDbDataAdapter
    Private daAPTransaction_Update As OleDbDataAdapter
    Private daAPTransactionDetails_Update As OleDbDataAdapter
    ''' <summary>
    ''' A new DataSet is created with each page instance, so every request starts with it empty.
    ''' </summary>
    Private dsAP As New DataSet


    Private fdRunningBalance As Decimal
    Private fdOpenningBalance As Decimal
    Private lo_TransactionType As mdlAP.TransactionType
    Private fs_LastVendorBillID As String
    Private dt_SplitGridDetails As DataTable

    ''''''''''''''''''''''''''''''''''''''''''''''
    'variable for storing total Sum of Split in the Grid
    ''''''''''''''''''''''''''''''''''''''''''''''
    Private fd_TotalSplitLineItemAmount As Decimal = Decimal.Zero
    Private fIsInvalidTransferAccounts As Integer = 0
    'variable for reconciliation mode
    Private fb_ReconEntry As Boolean

    'variable to store whether entry is Memorizing Transaction
    Private fb_DeleteMemorized As Boolean = False
    Private fGNJRNLNEGADJ As Double
    Private AP_AP_AccountCtr As Integer = 0
    ''' <summary>
    ''' Starts at UseDefault, a third state kept apart from True and False.
    ''' </summary>
    Private bCancel As TriState = TriState.UseDefault
    Private fNewJrnlEntryNumber As String
    Private fLastJnrlNumberUsed As String 'variable to save the last JNRLNO used to create JNRLENTRY

End Class
