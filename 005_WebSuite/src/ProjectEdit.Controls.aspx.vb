' Wires up the project edit page's seven custom-field text boxes to a clsCustomFields helper
' during page initialization, and declares the page's hidden fields, links, panels and buttons for
' use in event handlers. Page_Init runs on every request. It sets gi_CustomCount, builds a fresh
' helper, hands it the boxes txtOther1 through txtOther7 in order, and gives it the module ID
' "Project" and the current postback flag. Any later code that reads objCustomUIProject depends on
' Page_Init having run first.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64
Imports System.Math
Imports System.Web.UI.HtmlControls
Imports Microsoft.Exchange.WebServices.Data

Partial Class Project_ProjectEdit
    Inherits BasePage

    ''' <summary>
    ''' Each control field is declared Protected WithEvents, so handlers elsewhere in the partial
    ''' class can attach with a Handles clause. ASP.NET binds each field to the markup control whose
    ''' ID matches the field name, so renaming either one breaks that link.
    ''' </summary>
    Protected WithEvents lnkRetainerInvoice3 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents hiddenconfirmRetainerInvoice As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents txtRulesPanelFlag As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnOldClient As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSetFocus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrjPhasesStatusChange As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContractAmountChanged As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrjPhasesCustomInvoicenoChange As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrevContractAmtValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContAmtChangeForPhases As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContractAmountPhaseChanged As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ContractAmountValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents currentDateCulture As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContractTypeChanged As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrevContractType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnProjectStatusChanged As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrevProjectStatus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnUpdatePhases As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnProjectChangeTrackFields As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnProjectChangeTrackPrevValues As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCurrentTab As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsPhasedProject As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnInvoiceChange As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPrevInvTempVal As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldProjectStatus As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' These numbered pairs run from 1 to 7, the same count as the custom text boxes registered in
    ''' Page_Init, so adding or removing a custom field means keeping both counts in step.
    ''' </summary>
    Protected WithEvents blnProjectOther1 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther1 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther3 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther3 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther4 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther4 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther5 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther5 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther6 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther6 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnProjectOther7 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ls_ProjectOther7 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents strCustomFieldMatchedProjects As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnUpdatePhases As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents blnPhaseCustomFieldMatch As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents popDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlUpdateCustomFields As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents LblMsgUnbilledTendEl As Global.System.Web.UI.WebControls.Label
    Protected WithEvents BtnOkPnlUpdateCustomFields As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancelUpdateCustomFields As Global.System.Web.UI.WebControls.Button
    Protected WithEvents HiddenField2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnTrackChangesInAccounting As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldMangerID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnChangePhasesManager As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldClassID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnChangeClass As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' A new instance is created in every Page_Init, so it holds state for one request only and is
    ''' Nothing until Init has run.
    ''' </summary>
    Private objCustomUIProject As clsCustomFields

    ''' <summary>
    ''' Runs in the Init stage, before view state is loaded, so the helper is configured before any
    ''' Load or control event handler can use it.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' A VB array bound of 6 gives seven slots, indexes 0 through 6, one for each text box from
        ' txtOther1 to txtOther7.
        Dim tmpArray(6) As TextBox

        ' Set to 7 to match the seven slots filled below; if the number of text boxes changes,
        ' this value and the array bound must change with it.
        gi_CustomCount = 7
        objCustomUIProject = New clsCustomFields()
        ' Slot order follows the field number, so index 0 holds txtOther1 and index 6 holds
        ' txtOther7.
        tmpArray(0) = txtOther1
        tmpArray(1) = txtOther2
        tmpArray(2) = txtOther3
        tmpArray(3) = txtOther4
        tmpArray(4) = txtOther5
        tmpArray(5) = txtOther6
        tmpArray(6) = txtOther7
        ' The array is assigned only after all seven slots are filled, so the helper never
        ' receives an array with unfilled entries.
        objCustomUIProject.CustomTextBoxes = tmpArray
        objCustomUIProject.CustomModuleID = "Project"
        ' Page.IsPostBack is already known during Init, so the helper gets the real postback state
        ' for this request; the value is copied once and is not refreshed later.
        objCustomUIProject.IsPagePostBack = Page.IsPostBack
    End Sub

End Class
