' Declares the server controls and per-request fields of an ASP.NET page, and runs an
' initialization hook during the page's Init stage. The controls include link buttons, panels,
' radio buttons, drop-down lists, check boxes, text boxes, labels, an image and a hidden field.
' Page_Init calls InitializeComponent when the Init event fires.
Imports System.Web.UI

Partial Public Class SubmitForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each Protected WithEvents field is assigned by the page framework to the markup control with
    ''' the same ID, so renaming one side alone leaves the field Nothing. WithEvents lets methods in
    ''' this class attach to control events with Handles clauses.
    ''' </summary>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlTB As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkOK As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkCancel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlMain As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblSubmitTo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents divSubmitTo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rbClientmanager As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbProjManager As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbEmpManager As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbSubmitTo As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents cmbEmp As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chk_ShowVendors As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents divCustom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblCustom As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cmbCustomValidationDropDown As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rbApprove As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbReject As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rbUnSubmit As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblWorkFlowType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cmbSubmitType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlDisclaimer As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents chkDisclaimer As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtDisclaimer As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlMemo As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMemo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents memoTimeStamp As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents txtMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnDisplayName As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Starts at 0 and an empty string on every request, because a new page instance is created for
    ''' each request. Values set here are lost between postbacks unless they are stored elsewhere.
    ''' </summary>
    Dim _ReqPage As Integer = 0
    Dim ls_EmpEntryBelongTo As String = ""

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Bound to the page's own Init event, which runs before Load. At that point the control fields
    ''' are already assigned.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

End Class
