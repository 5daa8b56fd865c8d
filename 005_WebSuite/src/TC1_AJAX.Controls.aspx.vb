' Declares the server-side fields of a time-entry page as hidden fields, a summary panel and a
' label, and sets up a custom-fields helper when the page initializes. The hidden fields hold
' state that travels between browser and server on each postback. In Page_Init the helper receives
' six custom text boxes, a module name and the page's postback flag.
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Hidden fields keep their values in the rendered form, so the browser can change them and the
    ''' server reads them back on postback.
    ''' </summary>
    Protected WithEvents hdnClassID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents CallFromFrmList As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hidSelectedRow As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnBatchChangeIDs As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlSummary As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblSummary As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hdnIsLocked As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsInEditMode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnTCSVScroll As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnisBilledSelected As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAccordionNodeState As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnClearQuickEntry As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEditBilledEntry As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIncomeAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnExpenseAccountID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSubmitClicked As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnTEMoreSectionState As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' A new helper is created on every request in Page_Init, so it holds no state from earlier
    ''' requests.
    ''' </summary>
    Private objCustomUITimeEntry As clsCustomFields

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'Custom Fields Implementation
        'Set gi_CustomCount to Specify the number of Custom fields
        gi_CustomCount = 6
        objCustomUITimeEntry = New clsCustomFields
        With objCustomUITimeEntry
            .CustomTextBoxes = New TextBox() {txtOther1, txtOther2, txtOther3, txtOther4, txtOther5, txtOther6}
            .CustomModuleID = "Time Entry"
            ' The postback flag is copied once at Init, so the helper can tell a first load from a
            ' postback.
            .IsPagePostBack = Page.IsPostBack
        End With
        InitializeComponent()
    End Sub
End Class
