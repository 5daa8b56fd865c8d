Option Strict On
Option Explicit On

Partial Public Class GlobalSettings
    Inherits BasePage
    
    '''<summary>
    '''lblWorkingDays control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWorkingDays As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''chkDaysOfWeek control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDaysOfWeek As Global.System.Web.UI.WebControls.CheckBoxList
    
    '''<summary>
    '''Label88 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label88 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblMaxRecords control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaxRecords As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''itxtMaxRecords control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents itxtMaxRecords As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''lblReportCenter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReportCenter As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtReportCenterURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtReportCenterURL As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''lblBackup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblBackup As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtBackupURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBackupURL As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''pnlAccounting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAccounting As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''Label11 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''chkDuplicateVB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDuplicateVB As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lblLstVB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLstVB As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtLstVB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLstVB As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''txtLastPurchaseOrderNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLastPurchaseOrderNo As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''chkDuplicatePO control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkDuplicatePO As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lblLastPurchaseOrderNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLastPurchaseOrderNo As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lbleg3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbleg3 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lbleg2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbleg2 As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''lblPaymentTermVendor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPaymentTermVendor As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''ddPaymentTermVendor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddPaymentTermVendor As Global.System.Web.UI.WebControls.DropDownList
    
    '''<summary>
    '''chkAllowReceiveUnapprovedPO control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAllowReceiveUnapprovedPO As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''lblDefaultAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDefaultAccounts As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''pnlDefaultAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlDefaultAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnlTabOtherAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabOtherAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnlTabSystemAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabSystemAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnlTabTaxAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTabTaxAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''pnlOtherAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlOtherAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblWriteChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblWriteChecks As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtWriteChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWriteChecks As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgWriteChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgWriteChecks As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnWriteChecks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnWriteChecks As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblPayBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPayBills As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtPayBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPayBills As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgPayBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgPayBills As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnPayBills control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnPayBills As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblMakeDeposits control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMakeDeposits As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtMakeDeposits control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMakeDeposits As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgMakeDeposits control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgMakeDeposits As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnMakeDeposits control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnMakeDeposits As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblIncomeAccountWSI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIncomeAccountWSI As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtIncomeAccountWSI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIncomeAccountWSI As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgIncomeAccountWSI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgIncomeAccountWSI As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnIncomeAccountWSI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIncomeAccountWSI As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblIncomeAccountWEI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIncomeAccountWEI As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtIncomeAccountWEI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIncomeAccountWEI As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgIncomeAccountWEI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgIncomeAccountWEI As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnIncomeAccountWEI control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIncomeAccountWEI As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''pnlSystemAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlSystemAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblAccountReceivable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAccountReceivable As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtAccountReceivable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAccountReceivable As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgAccountReceivable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgAccountReceivable As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnAccountReceivable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAccountReceivable As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultAccountReceivable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultAccountReceivable As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''imgSystemAccountsApply control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSystemAccountsApply As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lblAccountsPayable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAccountsPayable As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtAccountsPayable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAccountsPayable As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgAccountsPayable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgAccountsPayable As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnAccountsPayable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnAccountsPayable As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultAccountsPayable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultAccountsPayable As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblUndepositedFunds control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUndepositedFunds As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtUndepositedFunds control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtUndepositedFunds As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgUndepositedFunds control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgUndepositedFunds As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnUndepositedFunds control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnUndepositedFunds As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultUndepositedFunds control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultUndepositedFunds As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblIncomeAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblIncomeAccount As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtIncomeAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIncomeAccount As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgIncomeAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgIncomeAccount As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnIncomeAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnIncomeAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultIncomeAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultIncomeAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblExpenseAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblExpenseAccount As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtExpenseAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtExpenseAccount As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgExpenseAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgExpenseAccount As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnExpenseAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnExpenseAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultExpenseAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultExpenseAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblRnLAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRnLAccount As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtRnLAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRnLAccount As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgRnLAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgRnLAccount As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnRnLAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnRnLAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultRnLAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultRnLAccount As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''pnlTaxAccounts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlTaxAccounts As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''lblMainServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMainServiceTP As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtMainServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMainServiceTP As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgMainServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgMainServiceTP As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnMainServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnMainServiceTP As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultMainServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultMainServiceTP As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''imgTaxAccountsApply control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgTaxAccountsApply As Global.System.Web.UI.WebControls.LinkButton
    
    '''<summary>
    '''lblMaineExpenseTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMaineExpenseTP As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtMaineExpenseTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMaineExpenseTP As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgMaineExpenseTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgMaineExpenseTP As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnMaineExpenseTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnMaineExpenseTP As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''hdnDefaultMaineExpenseTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnDefaultMaineExpenseTP As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''lblServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblServiceTP As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtServiceTP As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''imgServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgServiceTP As Global.System.Web.UI.WebControls.Image
    
    '''<summary>
    '''hdnServiceTP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnServiceTP As Global.System.Web.UI.WebControls.HiddenField
    
End Class
