' Declares the server controls and per-instance data holders of a page built on BasePage. These
' include link buttons and panels for page commands, labels and a text box for account and balance
' display, and hidden fields that travel with the form post. Paired OleDb adapters and datasets
' hold transaction, bill, item and discount data. Each data field is created with the page
' instance, so its contents last only for the request that created it.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class CreditCard
    Inherits BasePage

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses, and ASP.NET assigns these fields
    ''' from the markup controls with matching IDs.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Each link button raises a Click event on postback, which reaches code through a Handles
    ''' clause on its field.
    ''' </summary>
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkJournal As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDiscount As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkVoid As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkMemorize As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReturn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlSelector As System.Web.UI.WebControls.Panel

    Protected WithEvents lblBankAccount As System.Web.UI.WebControls.Label
    Protected WithEvents imgListBankAccount As System.Web.UI.WebControls.Image


    Protected WithEvents lblEndingBalance As System.Web.UI.WebControls.Label
    Protected WithEvents txtEndingBalance As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPreviousChecks As System.Web.UI.WebControls.Label

    ' Hidden Fields
    Protected WithEvents hdnAccountsOnly As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Hidden field values are posted back with the form, so unlike the instance fields below they
    ''' keep state between requests.
    ''' </summary>
    Protected WithEvents hdnReImbursableAmount As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldPayeeId As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsProjecStartDate As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCheckNo As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCancel As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCancel2 As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReImbursable As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPayeeCheck As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnRemGrid As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnRemTotal As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFromTxtPayee As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReconcileMode As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAccountType As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnClosingDate As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnHeaderText As System.Web.UI.WebControls.HiddenField


    ''' <summary>
    ''' Both tables start with no columns or rows, and columns must be added before rows can hold
    ''' values.
    ''' </summary>
    Dim dt_DeleteItems As New DataTable
    Dim dt_DeleteAccount As New DataTable


    ' global dataset variables for storing checks data
    Dim da_TransactionDetails As OleDbDataAdapter
    ''' <summary>
    ''' Friend makes this dataset reachable from other code in the same assembly. Its adapter stays
    ''' Nothing until assigned, so calling through it before then fails.
    ''' </summary>
    Friend ds_TransactionDetails As New DataSet

    ' global dataset variables for storing Vendor Bills data
    Private da_APTransactionTable As OleDbDataAdapter
    Dim ds_APTransactionTable As New DataSet

    ' global dataset variables for storing Vendor Bills data
    Private da_APItemTable As OleDbDataAdapter
    Dim ds_APItemTable As New DataSet

    ' global datable to add discount and automatically credit transations to check
    Private dt_Discount As DataTable

    ' global dataset variables for storing Vendor Bills Detail data related to Payments(Credits)
    Private da_DiscountAPTD As OleDbDataAdapter
    ''' <summary>
    ''' Unlike the datasets, the discount table above is not created here and stays Nothing until
    ''' assigned.
    ''' </summary>
    Dim ds_DiscountAPTD As New DataSet

    ' global dataset variables for storing Payments(Credits) for under payments of Vendor bill
    Private da_DiscountAPTT As OleDbDataAdapter
    Dim ds_DiscountAPTT As New DataSet

    ''' <summary>
    ''' Starting at UseDefault lets code tell an unset state apart from an explicit True or False.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault

    ''' <summary>
    ''' The body is empty, but the BasePage constructor still runs through the implicit MyBase.New
    ''' call.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
