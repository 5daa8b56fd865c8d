' Declares the server-side part of a vendor bills page derived from BasePage, holding control
' references and per-request fields, while the empty constructor leaves setup to field
' initializers and BasePage.
Imports System.Web
Imports System.Web.Mail
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpServerUtility

Imports BQTimeLock2017Netx64.BQTimeLockDB

Partial Public Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' WithEvents lets methods of this class attach to these controls' events through Handles
    ''' clauses.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkJournalReport As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkViewjournal As Global.System.Web.UI.WebControls.LinkButton

    Dim VendorGuid As System.Guid
    Dim ls_VBduedate As String
    Dim IsClosed As String
    Dim blnDeleteWholeVB As Boolean = False
    Dim da_TransactionDetails As OleDb.OleDbDataAdapter
    ''' <summary>
    ''' These initializers run whenever the page object is constructed, so the data set, table and
    ''' list start empty on each request.
    ''' </summary>
    Dim ds_TransactionDetails As New DataSet
    Dim fb_incomplete_Entry_split As Boolean = False
    Dim dt_DeleteAccount As New DataTable
    Dim fs_SystemELIDs As New ArrayList

    Public Sub New()
    End Sub
End Class
