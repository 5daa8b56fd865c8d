
' Members of the report centre that its files use and that no file held: the last report error,
' the cost-security bits of the report centre module, the session's settings when the centre is
' opened, the payment links and filter text of invoice templates, and file-name and URL helpers.
Partial Public Module mdlReports

    ''' <summary>Message of the last report that could not be printed.</summary>
    Public g_ReportErrMessage As String = ""

    ''' <summary>Bit numbers in the report centre's security string (SecurityModuleID.ReportCenter).</summary>
    Public Enum ReportCenterSecParam
        TimeCostRate = 1
        ExpenseLogCost = 2
        MasterFilesCost = 3
        BudgetCost = 4
    End Enum

    ''' <summary>
    ''' The session's settings once the connector has set the database and user: log folder and
    ''' error display from the settings file, culture separators, decimal places, custom labels and
    ''' the main security (all granted unless security is on), as the log-in sets them.
    ''' </summary>
    Public Sub gp_LoadInitialApplicationSetting()
        Dim sFile As String = HttpContext.Current.Session("gs_SettingPath")
        HttpContext.Current.Session("LogFilePath") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "LogPath", sFile)
        HttpContext.Current.Session("DisplayExceptions") = TimeLockRegLic.ff_GetSettings("APPSETTINGS", "ShowErrors", sFile)
        If HttpContext.Current.Session("DisplayExceptions") = "" Then HttpContext.Current.Session("DisplayExceptions") = 0
        gp_InitializeGlobilization()
        gp_SetDecFormat()
        gp_GetCustomLabels()
        HttpContext.Current.Session("MainSecurity_FileAttach") = True
        If CBool(HttpContext.Current.Session("gb_SecurityOn")) Then gp_GetMainSecurity(HttpContext.Current.Session("gs_UserID"))
    End Sub

    ''' <summary>Payment link of an invoice to the PayPal account set in the session (gs_Payment_Link_URL).</summary>
    Public Sub gp_CreatePayPal_PaymentLinkURL()
        HttpContext.Current.Session("gs_Payment_Link_URL") = "https://www.paypal.com/cgi-bin/webscr?cmd=_xclick&business=" & HttpUtility.UrlEncode(HttpContext.Current.Session("gs_PayPalAccountEmail") & "")
    End Sub

    ''' <summary>Payment link of an invoice to the card payment account set in the session (gs_Payment_Link_URL).</summary>
    Public Sub gp_CreatePlugNPay_PaymentLinkURL()
        HttpContext.Current.Session("gs_Payment_Link_URL") = "https://pay1.plugnpay.com/pay/?publisher-name=" & HttpUtility.UrlEncode(HttpContext.Current.Session("gs_CCAccountEmail") & "")
    End Sub

    ''' <summary>
    ''' The selection formula as a reader sees it on the report: fields without braces and table
    ''' names, double quotes as single ones (the text goes into a quoted formula).
    ''' </summary>
    Public Function gp_MakeFilterString(ByVal pSelectionFormula As String, ByVal pDSFilters As DataSet) As String
        Return Regex.Replace(pSelectionFormula, "\{(?:[^}.]*\.)?([^}]*)\}", "$1").Replace("""", "'").Trim
    End Function

    ''' <summary>The address of the report centre application, e.g. "http://host:8080/ReportCenter".</summary>
    Public Function gf_CurrentAppURL() As String
        Return HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) & HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
    End Function

    ''' <summary>The text with its trailing number raised by one, or "1" appended: "Report" gives "Report1", "Report1" gives "Report2".</summary>
    Public Function ff_AppendNextIncrementToString(ByVal pText As String) As String
        Dim m As Match = Regex.Match(pText, "\d+$")
        If Not m.Success Then Return pText & "1"
        Return pText.Substring(0, m.Index) & (CLng(m.Value) + 1)
    End Function

End Module
