Imports BQTimeLock2017Netx64
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.Services

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Each field is filled in by the page's generated class, which sets the protected field whose
    ''' name matches the control's ID in the markup. A renamed field or ID leaves the field as
    ''' Nothing, and a mismatched type fails when the page builds its controls. Keep these Protected
    ''' so the generated subclass can assign them.
    ''' </summary>
    Protected WithEvents lnkHelp As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkWorkFlow As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAttachFiles As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these controls. Assigning a different control to a
    ''' WithEvents field moves those handlers to the new control.
    ''' </summary>
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSubmit As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkApprove As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkFind As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkReturn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintEL5 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkFilters As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowTotals As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowControlUnits As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMatchByName As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblRows As System.Web.UI.WebControls.Label
    Protected WithEvents ddRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkClear As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkChange As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton

    '************ Panel Selection Objets  *******************
    Protected WithEvents pnlSelection As System.Web.UI.WebControls.Panel
    Protected WithEvents LnkEmpProjFilters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblViewBy As System.Web.UI.WebControls.Label
    Protected WithEvents lblEmpProj As System.Web.UI.WebControls.Label
    Protected WithEvents cmbViewBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtEmpProj As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstcmbEmp1 As System.Web.UI.WebControls.Image
    ''' <summary>
    ''' HtmlGenericControl fields need an element with runat="server" and the same ID; a plain HTML
    ''' element in the markup is not bound.
    ''' </summary>
    Protected WithEvents pnlinnerSelection As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblPeriod As System.Web.UI.WebControls.Label
    Protected WithEvents lblPeriodIncl As System.Web.UI.WebControls.Label
    Protected WithEvents cmbPeriod As System.Web.UI.WebControls.DropDownList
    Protected WithEvents periodIncludingDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents ddApplyFilters As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDateFromEL As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateToEL As System.Web.UI.WebControls.TextBox
    Protected WithEvents divLink As System.Web.UI.HtmlControls.HtmlAnchor
    ''' <summary>
    ''' Paging and row handling for this grid depend on it keeping this DataGrid type; changing it
    ''' to a GridView in the markup also requires changing this declaration.
    ''' </summary>
    Protected WithEvents gridEL As System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlEdit As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTEDate As System.Web.UI.WebControls.Label
    Protected WithEvents txtNewDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEmpProj2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtEmpProj2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstcmbEmp2 As System.Web.UI.WebControls.Image
    Protected WithEvents lnkEmpProj2Filters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblExpenseID As System.Web.UI.WebControls.Label
    Protected WithEvents txtExpense As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstExpense As System.Web.UI.WebControls.Image
    Protected WithEvents lnkExpenseFilters As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblUnits As System.Web.UI.WebControls.Label
    Protected WithEvents txtUnits As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCost As System.Web.UI.WebControls.Label
    Protected WithEvents txtForeignCost As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCost As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblmu As System.Web.UI.WebControls.Label
    Protected WithEvents txtMU As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblchgAmt As System.Web.UI.WebControls.Label
    Protected WithEvents txtchgAmt As System.Web.UI.WebControls.TextBox

    Protected WithEvents lblELDescription As System.Web.UI.WebControls.Label
    Protected WithEvents txtELDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCostAmt As System.Web.UI.WebControls.Label
    Protected WithEvents txtCostAmt As System.Web.UI.WebControls.TextBox

    Protected WithEvents lblCreditCard As System.Web.UI.WebControls.Label
    Protected WithEvents ddCreditCard As System.Web.UI.WebControls.DropDownList

    ' Controls for memos
    Protected WithEvents pnlMemo As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents memoTimeStamp As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents txtELMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkShowELMemoOnInvoice As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowELMemoOnJournal As System.Web.UI.WebControls.CheckBox

#End Region

End Class
