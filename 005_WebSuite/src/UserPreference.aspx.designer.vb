Partial Public Class UserPreference
    Inherits Global.System.Web.UI.Page

    Public Sub New()
    End Sub

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''pnlBottom control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkHelp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSave control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Panel2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Panel2 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTabTimeExp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabTimeExp As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTabMore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabMore As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTabFilters control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabFilters As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTabEmailSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabEmailSettings As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTabCalendarServerDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabCalendarServerDetails As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlTEMiddle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTEMiddle As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblTimeEntry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTimeEntry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ichkRBAddNewModeTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkRBAddNewModeTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax1FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax1FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax3FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax3FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax2FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax2FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther1FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther1FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther2FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther2FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther3FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther3FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther4FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther4FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther5FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther5FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther6FieldforTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther6FieldforTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkStartStopTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkStartStopTime As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAutoFillSimpleTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoFillSimpleTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAutoFillStartTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoFillStartTime As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkDefaultStartTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDefaultStartTime As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ddStartTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddStartTime As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''chkDefaultStopTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDefaultStopTime As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ddStopTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddStopTime As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddAutoFillSimpleTECount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddAutoFillSimpleTECount As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblDefaultAppointmentView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultAppointmentView As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddCalendarViews control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddCalendarViews As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblProject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblExpenseEntry0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExpenseEntry0 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblExpenseEntry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExpenseEntry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ichkRBAddNewModeEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkRBAddNewModeEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax1FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax1FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax2FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax2FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ichkTax3FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ichkTax3FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther1FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther1FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther2FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther2FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther3FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther3FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther4FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther4FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther5FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther5FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkbOther6FieldforEE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkbOther6FieldforEE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkDefaultCurrentWeekSimpleTE control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDefaultCurrentWeekSimpleTE As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pnlMoreMiddle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMoreMiddle As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''chkEmailMeInvoiceApproval control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMeInvoiceApproval As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMeMyInvoiceStatus control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMeMyInvoiceStatus As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMeTEApproval control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMeTEApproval As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMeTEReject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMeTEReject As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkNotifyViaEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkNotifyViaEmail As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMePOApproval control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMePOApproval As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMeVBApproval control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMeVBApproval As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMePTORequestSubmitMe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMePTORequestSubmitMe As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkEmailMePTORequestApprovalReject control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkEmailMePTORequestApprovalReject As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkToDoTasksAssignedToMe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkToDoTasksAssignedToMe As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAllocateHoursUnitsToMe control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllocateHoursUnitsToMe As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkNotifyProjectDueDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkNotifyProjectDueDate As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''ddNotifyProjectDueDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddNotifyProjectDueDate As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''chkMySubmittedBudget control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMySubmittedBudget As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkMySubmittedEstimate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMySubmittedEstimate As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkMeSubmittedBudget control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMeSubmittedBudget As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkMeSubmittedEstimate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkMeSubmittedEstimate As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDays As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblNotify control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNotify As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkSendEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSendEmail As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkSendWSMessages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSendWSMessages As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkShowProjectAssignTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkShowProjectAssignTab As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblEmail As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rInvoices control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rInvoices As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rStatements control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rStatements As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rReports control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rReports As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtEmailBdyReports control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmailBdyReports As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtEmailBdyStatements control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmailBdyStatements As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtEmailBdyInvoices control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmailBdyInvoices As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblTimeEntry0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTimeEntry0 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkRememberMyLastVisitedPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkRememberMyLastVisitedPage As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkAutoCompleteOff control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutoCompleteOff As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lblMessageWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMessageWindow As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblOpacity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOpacity As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddMessageOpacity control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddMessageOpacity As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDuration As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddMessageDuration control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddMessageDuration As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblSecs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSecs As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblShowAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblShowAccounts As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''radAccountDisplay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents radAccountDisplay As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''lblIncludeSubProjects control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIncludeSubProjects As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkIncludeSubProjects control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkIncludeSubProjects As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkSortByInvoiceDatePayment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkSortByInvoiceDatePayment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''pnlReminders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlReminders As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblReminder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReminder As Global.System.Web.UI.WebControls.Label

End Class
