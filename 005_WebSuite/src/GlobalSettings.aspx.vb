' Declares the server-side controls of a settings page that arranges options under tab panels:
' time and expense entry, activities and projects, billing and invoices, default email subjects
' and messages, a connection form with a test button, and two small panels that take passwords.
' ASP.NET fills each Protected WithEvents field with the control whose ID in the page markup
' matches the field name, so the field holds that control by the time page events run. Handles
' clauses on the class's methods can then attach to its events. Values typed or chosen in the
' browser come back on postback through these same fields. The one private field, bCancel, holds a
' three-state flag.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Partial Public Class GlobalSettings
    Inherits BasePage

    ''' <summary>
    ''' The Global. prefix makes each type name resolve from the root namespace, so a project
    ''' namespace or class named System or Web cannot capture these declarations. A field must keep
    ''' exactly the ID of its markup control. If one is renamed without the other, the field stays
    ''' Nothing and the first member access on it throws NullReferenceException.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlTop As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' A LinkButton renders an anchor that posts the form back through client script. Click
    ''' handlers for lnkHelp, lnkAddInvoice and lnkSave therefore run only when the browser runs
    ''' script; each click is a full postback that re-runs the page lifecycle before the handler.
    ''' </summary>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddInvoice As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlSideNavigation As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' A Panel whose Visible is False renders nothing, and controls inside it submit no values on
    ''' the next postback. A panel hidden only through CSS still posts its inputs. Whichever way the
    ''' tab panels are switched decides whether settings on hidden tabs reach the server.
    ''' </summary>
    Protected WithEvents pnlTabActivity As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabTimeExp As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabMisc As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabTemplate As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabAccounting As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabMore As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlFolders As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabOptions As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabMailSettings As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabSecurity As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlCalendarSettings As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTE As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblExpenseEntry0 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTimeEntry As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A CheckBox reads Checked from the posted form. An unchecked box sends nothing, which the
    ''' control reads as False. Without AutoPostBack a change is seen only on the next postback,
    ''' where CheckedChanged fires before the Click handler of the control that caused the postback.
    ''' </summary>
    Protected WithEvents chkTEAuto As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Several settings here pair a check box with a cmd ImageButton, such as chkTEAuto with
    ''' cmdApplyAutoApproveTE. An ImageButton posts back and passes the click position to its Click
    ''' handler as X and Y in ImageClickEventArgs, so its handler signature differs from a
    ''' LinkButton's.
    ''' </summary>
    Protected WithEvents cmdApplyAutoApproveTE As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents ichkAllowNegTE As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ichkDoNotShowTotals As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEvalTEBillableHrs As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ichkShowBHrs As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ichkShowAHrs As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAllowZeroHrTE As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTnEentryEval As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdTnEentryEval As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblPTOProj As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' imgList is an Image, not an ImageButton. It renders a plain img tag and has no server-side
    ''' Click, so any action when it is clicked comes from client script, and txtPTOProj holds
    ''' whatever that script or the user wrote.
    ''' </summary>
    Protected WithEvents txtPTOProj As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgList As Global.System.Web.UI.WebControls.Image
    Protected WithEvents chkAllowTEAfterPSD As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkCompareAmountSpentWithBudget As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowMemoOnJournal As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkStartStopBHrs As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblTEDateBefore As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' TextBox.Text is always a String and is empty when the box is left blank. Code that treats
    ''' these day counts as numbers must parse them and decide what blank or non-numeric input
    ''' means. For example, Integer.TryParse on "" or "3.5" returns False and leaves 0, the same
    ''' value as a typed "0". The same holds for the increment boxes and amount boxes further down.
    ''' </summary>
    Protected WithEvents itxtDateEntOlder As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblTENumberDays1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTEDateAfter As Global.System.Web.UI.WebControls.Label
    Protected WithEvents itxtDateEntGreater As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblTENumberDays2 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Numbered labels such as Label58 carry captions from the markup. They are declared here so
    ''' server code can set their Text or Visible; a label posts nothing back, and its Text survives
    ''' postback only through view state.
    ''' </summary>
    Protected WithEvents Label58 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label59 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtSSTimeIncr As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label40 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMinTIncVal As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label43 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkBHrsOnly As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblExpenseEntry As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkAppExpLog As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdApplyAutoApproveEL As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblELDateBefore As Global.System.Web.UI.WebControls.Label
    Protected WithEvents itxtDateEntOlderexp As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblELNumberDays1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblELDateAfter As Global.System.Web.UI.WebControls.Label
    Protected WithEvents itxtDateEntGreaterexp As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblELNumberDays2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkSortRecentProjectInSTC As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAutoApproveTEEmp As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTEMemoRequired As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdTEMemoRequired As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents chkPromptSubmitTEEntries As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowXtra As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAutoApproveELEmp As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkELMemoRequired As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkELShowPurchaseTax As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowELForeignAmt As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdELMemoRequired As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmdAutoApproveELEmp As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmdAutoApproveTEEmp As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' A HiddenField's Value goes to the browser and returns with every postback as plain form
    ''' data. Client script can change it, so the server reads whatever string the browser sent,
    ''' which may be empty on the first postback if nothing set it.
    ''' </summary>
    Protected WithEvents HiddenTETab As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlActivity As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label81 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkAutoIncrProjCode As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtAutoIncrProjCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInvoiceNo1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbleg4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkContAmtIncTax As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAutoTrackProjectChanges As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkExpensePartOfContractAmt As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkUseRatesInActivityCodes As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdUseRatesInActivityCodes As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents chkAllowZeroRatesSFS As Global.System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' The text box, the image and the three hidden fields are separate posted values. Nothing in
    ''' these declarations ties txtExpenseTP to hdnExpenseTP or to the default fields, so code that
    ''' reads one cannot assume the others changed with it.
    ''' </summary>
    Protected WithEvents hdnDefaultServiceTP As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lblExpenseTP As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtExpenseTP As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgExpenseTP As Global.System.Web.UI.WebControls.Image
    Protected WithEvents hdnExpenseTP As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDefaultExpenseTP As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lblVoucherStyle As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' When no item of a RadioButtonList is selected, SelectedIndex is -1 and SelectedValue is an
    ''' empty string. Code reading radVoucherStyle or radReportBasis must handle that case as well
    ''' as the listed item values.
    ''' </summary>
    Protected WithEvents radVoucherStyle As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents lblReportBasis As Global.System.Web.UI.WebControls.Label
    Protected WithEvents radReportBasis As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents pnlMisc As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblBillingInvoice As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ichkAutoCompleteProject As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblInvoiceNo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents itxtLastPrintInvoice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label20 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMinBillAmt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label21 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtAgingPeriod As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPaymentTermClient As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' DropDownList items persist in view state between postbacks. Setting SelectedValue to a value
    ''' that is not among the Items throws ArgumentOutOfRangeException, so a stored choice for
    ''' ddPaymentTermClient or ddDefClass must be checked against the loaded items before it is
    ''' selected.
    ''' </summary>
    Protected WithEvents ddPaymentTermClient As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddDefClass As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtInactiveDefClass As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' An HtmlGenericControl renders the element named in the markup, such as a div, with runat set
    ''' to server. Setting Visible to False drops the element and everything inside it from the
    ''' output, so its inner inputs also stop posting back.
    ''' </summary>
    Protected WithEvents divLocations As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblShowFields As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkLogPath As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblLogPath As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtLogPath As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' cmdBrowseLogPath and cmdBrowseLinkFilePath are Image controls despite the cmd prefix. They
    ''' raise no server events; the paths reach the server only as the text in txtLogPath and
    ''' txtLinkFilePath, which the link buttons below post back.
    ''' </summary>
    Protected WithEvents cmdBrowseLogPath As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblLinkFilePath As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtLinkFilePath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdBrowseLinkFilePath As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lnkSetLogFileLocation As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkSetLinkFileLocation As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label74 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblRetainerInvoiceNo As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Prefix, suffix and number are three independent text boxes. Any combined retainer invoice
    ''' number has to be built from their three strings, and a blank prefix or suffix arrives as an
    ''' empty string, not Nothing.
    ''' </summary>
    Protected WithEvents txtRIPrefix As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRISuffix As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRetainerInvoiceNumber As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblRInvoiceSuffix As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblRInvoiceNo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblRInvoicePrefix As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbleg1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label82 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label76 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCurrencyExRatesURL As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label66 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddCalculationMethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label67 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkShowReferenceNoOnInvoices As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkRevWrtUpWrtDwnWenInvRev As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAutoApplyRet As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkApplyDiscountToPreTaxAmount As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkAddjointInvToParentProj As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTElnkInv As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkELlnkInv As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSkipWUDForExtraTE As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMrkProCompWenBilled As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label64 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label63 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInterestRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIntrestDays As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' These are separate RadioButton controls, each with its own Checked property. They exclude
    ''' each other in the browser only when the markup gives them the same GroupName, so code
    ''' reading them should handle both being False.
    ''' </summary>
    Protected WithEvents rdbApplyBlank As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdbApplyNonBlankRates As Global.System.Web.UI.WebControls.RadioButton
    ''' <summary>
    ''' cmdApplyRates is an ImageButton, so pressing it posts back every field on the form; its
    ''' handler sees the current state of both rate radio buttons and of any other edited setting in
    ''' the same request.
    ''' </summary>
    Protected WithEvents cmdApplyRates As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents chkShowBillingThruOnInv As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEmailRetainerReceipt As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowAccountSummary As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdApplyAccountSummary As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents chkShowGST As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdGST As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Like every ImageButton here, cmdClose submits the whole form, so validators on the page run
    ''' first unless the markup sets CausesValidation to False.
    ''' </summary>
    Protected WithEvents cmdClose As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents chkShowRetainerSummary As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkEmailInvoiceOnPaymentReceive As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPreprintStatement As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowProjMemoOnInv As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowTEMemo As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowCountryInClientAddress As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkHNBEEI As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkShowMemoOnInvoice As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkHNBTEI As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label89 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlMore As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents chkDntDelInv As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblShowFields1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMainExpenseTaxCT As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMainServiceTaxCT As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMainServiceTax As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMainServiceTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblMainExpenseTax As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMainExpenseTax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMainServiceTaxCT As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMainExpenseTaxCT As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblShowFields2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents cmdApplyTaxes As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' divSettingTest is a server-side element like divLocations, so its contents can be shown or
    ''' removed from code on each request.
    ''' </summary>
    Protected WithEvents divSettingTest As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Label83 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label16 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlDefaultEmailSettings As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabInvoices As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabStatements As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabReports As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlTabPaymentR As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlInvoices As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblInvoiceSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInvoiceSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInvPDFFName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInvPDFFName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblJInvPDFFName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtJInvPDFFName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblInvoiceMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInvoiceMessage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblAvailableFields As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Each email section pairs subject, file name and message boxes with a DropDownList of
    ''' available fields: invoices here, then statements, reports and payments. The list's selection
    ''' is posted like any other value; nothing shown links it to the text boxes.
    ''' </summary>
    Protected WithEvents ddlInvoiceAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlStatements As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblStatementSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStatementSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStatmentPDFName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStatmentPDFName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStatementMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtStatementMessage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlStatementsAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlReports As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' One ddlReportsType list sits beside paired boxes whose names end in G and PO for subject,
    ''' file name and message. Both boxes of each pair exist on every request, so code must read the
    ''' one that matches the list's selected value.
    ''' </summary>
    Protected WithEvents ddlReportsType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblReportsSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportsSubjectG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportsSubjectPO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblReportPDFFName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportPDFFNameG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportPDFFNamePO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblReportMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtReportMessageG As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportMessagePO As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlReportAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlPaymentR As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblPaymentRSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaymentRSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPaymentRMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPaymentRMessage As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlPaymentAvailableFields As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlCalendar As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblEWSHeading1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblEWSURL As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The URL, domain, account and user name boxes post their raw text. An empty or malformed URL
    ''' is only a string at this point and is not checked by these declarations.
    ''' </summary>
    Protected WithEvents txtEWSURL As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEWSVersion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddEWSVersion As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDomainName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDomainName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEWSHeading2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblEWSEmailAccount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtEWSEmailAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEWSUserName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtEWSUserName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblEWSPassword As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' If the markup sets TextMode to Password, ASP.NET never renders the Text back to the browser.
    ''' A postback where the user does not retype the password then submits an empty string for
    ''' txtEWSPassword.
    ''' </summary>
    Protected WithEvents txtEWSPassword As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' A Button submits the form in the normal way, so btnTestConnection's Click handler receives
    ''' the connection fields as currently typed, not as last saved.
    ''' </summary>
    Protected WithEvents btnTestConnection As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label97 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlChangeDCAASetting As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Panel2 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkHelpDCCA As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' This panel offers OK and close both as an ImageButton and as a LinkButton, such as cmdDACCOk
    ''' and lnkDACCOk. Each raises its own Click, so both controls of a pair must be wired to the
    ''' same logic.
    ''' </summary>
    Protected WithEvents cmdDACCOk As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkDACCOk As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdDCAAClose As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkDCAAClose As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label68 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDCAAPass As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlChangePassword As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkChangePassOk As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkChangePassClose As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' The current, new and confirm boxes are posted as three independent strings, each empty when
    ''' left blank; any comparison between new and confirm has to be made by server code.
    ''' </summary>
    Protected WithEvents txtChangeCurrentPass As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtConfirmPass As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewPass As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label69 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label70 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label71 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtpnl As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' hdnCurrentTab returns on postback with the value last written to it, so the server can read
    ''' which tab was current when the form was submitted. Writing it during a request sends the new
    ''' value back to the browser.
    ''' </summary>
    Protected WithEvents hdnCurrentTab As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' currentDateString holds plain text; any date arithmetic on it needs parsing, and the result
    ''' depends on the format in which the value was written.
    ''' </summary>
    Protected WithEvents currentDateString As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAcctDisplayType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDefaultIncomeID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDefaultIncomeName As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Dim at class level declares a Private field. TriState has the members True (-1), False (0)
    ''' and UseDefault (-2); the field starts at 0, TriState.False. A new page instance is built for
    ''' each request and this field is not kept in view state, so it returns to False on every
    ''' postback unless code restores it.
    ''' </summary>
    Dim bCancel As TriState
End Class
