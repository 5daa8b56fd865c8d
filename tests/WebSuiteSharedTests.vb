Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Threading
Imports Xunit

' Rules of 005's shared modules that need no database.
Public Class WebSuiteSharedTests

    <Fact>
    Public Sub SettingsValueWrittenByAdminSiteIsReadByWebSuite()
        ' The admin site seals INI values with its own cipher; the web suite opens them.
        Dim sealed = Run(New WebSuiteAdmin.frmNewdatabase, "DoEncrypt", "Pa55word")
        Assert.Equal("Pa55word", BQWCFAPIClass.mdlEncryption.DoDecrypt(sealed))
    End Sub

    <Fact>
    Public Sub QuickSearchJoinsTheStatementsOwnWhere()
        Dim search As New WebSuite.clsSearch.WSSearch(WebSuite.clsSearch.enModule.Client)
        Dim inner = "SELECT COUNT(*) FROM Client INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType =1) EC ON Client.ClientID = EC.ControlID"
        Assert.Equal(inner & " WHERE (Client.ClientID LIKE '%O''Hara%' OR Client.ClientCompany LIKE '%O''Hara%' OR Client.ClientFName LIKE '%O''Hara%' OR Client.ClientLName LIKE '%O''Hara%') ",
                     search.AddWhereClause(inner, "O'Hara", True))
        Assert.StartsWith("SELECT COUNT(*) FROM Client WHERE Status='Active' AND (Client.ClientID LIKE", search.AddWhereClause("SELECT COUNT(*) FROM Client WHERE Status='Active' ", "x", True))
        Assert.Equal("SELECT Employee.EmployeeID, Employee.EmpLName, Employee.EmpFName FROM Employee WHERE Employee.IsSub = -1 AND (Employee.EmployeeID LIKE '%V1%' OR Employee.EmpLName LIKE '%V1%' OR Employee.EmpFName LIKE '%V1%') ORDER BY Employee.EmployeeID;",
                     New WebSuite.clsSearch.WSSearch(WebSuite.clsSearch.enModule.Vendor).GetFullSearchSQL("V1", True))
    End Sub

    <Fact>
    Public Sub CleanStringDoublesQuotesForSqlLiterals()
        Assert.Equal("O''Hara''s", WebSuite.mdlGProc.gf_CleanString("O'Hara's"))
        Assert.Equal("", WebSuite.mdlGProc.gf_CleanString(Nothing))
    End Sub

    <Fact>
    Public Sub DatesForSqlKeepTheirFormInAnyCulture()
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim d As New DateTime(2017, 3, 5, 14, 7, 9)
            Assert.Equal("2017-03-05T14:07:09", WebSuite.mdlGProc.gf_ConvertDateToISOFormat(d))
            Assert.Equal("42799.5882", WebSuite.mdlGProc.gf_GetDecimalDate(d).Substring(0, 10))
            Assert.Equal(New DateTime(2016, 2, 29).ToShortDateString(), WebSuite.mdlGProc.gf_ConvertDateToString("31", "2", "2016"))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    ' Under a culture with a decimal comma (fi-FI) a currency literal keeps its ".", as a number's does.
    <Fact>
    Public Sub CurrencyLiteralsKeepTheDecimalPointInACommaCulture()
        Dim saved = Thread.CurrentThread.CurrentCulture
        NewContext("http://127.0.0.1/default.aspx")
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("fi-FI")
            WebSuite.mdlGProc.gp_InitializeGlobilization()
            Assert.Equal("1234.50", WebSuite.mdlGProc.gf_AppendSQLInsertString("1234,5", "currency"))
            Assert.Equal("Amount = -.25", WebSuite.mdlGProc.gf_AppendSQLUpdateString("Amount", "-0,25", "currency"))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
            WebSuite.mdlGProc.gp_InitializeGlobilization()
            HttpContext.Current = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub EmailSettingKeysFollowDocumentTypeAndField()
        Assert.Equal("EMAIL_ATTACHMENT_JINV", WebSuite.mdlGProc.gf_GetDefaultEmailSettingsKey(WebSuite.mdlGProc.EmailSettingType.Invoices, WebSuite.mdlGProc.EmailSettingFields.JointINVPDFFileName))
        Assert.Equal("EMAIL_MESSAGE_PAYMENTRECEIPT", WebSuite.mdlGProc.gf_GetDefaultEmailSettingsKey(WebSuite.mdlGProc.EmailSettingType.PaymentReceipt, WebSuite.mdlGProc.EmailSettingFields.Message))
        Assert.Equal("", WebSuite.mdlGProc.gf_GetDefaultEmailSettingsKey(WebSuite.mdlGProc.EmailSettingType.Statements, WebSuite.mdlGProc.EmailSettingFields.JointINVPDFFileName))
    End Sub

    <Fact>
    Public Sub AttachmentRecordIDsAreQuotedForTheirEntryType()
        Assert.Equal("'INV''7'", WebSuite.mdlGProc.gf_GetFileLinkedRecordIDFormat(WebSuite.mdlGProc.FileAttachmentEntryType.Invoice, "INV'7"))
        Assert.Equal("'{}UnsavedPaymentAttachments{}'", WebSuite.mdlGProc.gf_GetFileLinkedRecordIDFormat(WebSuite.mdlGProc.FileAttachmentEntryType.Payment, "{}UnsavedPaymentAttachments{}"))
    End Sub

    <Fact>
    Public Sub ScheduledDatesOnAWeekendMoveToMonday()
        Assert.Equal(New Date(2017, 3, 6), WebSuite.mdlGProc.gp_GetWorkingDay(New Date(2017, 3, 4)))
        Assert.Equal(New Date(2017, 3, 6), WebSuite.mdlGProc.gp_GetWorkingDay(New Date(2017, 3, 5)))
        Assert.Equal(New Date(2017, 3, 3), WebSuite.mdlGProc.gp_GetWorkingDay(New Date(2017, 3, 3)))
    End Sub

    <Fact>
    Public Sub SessionTimeoutMessageLinksToTheStartPage()
        WebSuite.mdlGProc.gp_DisplaySessionTimeOutMessage()
        Assert.Contains("parent.location.href=""../default.aspx""", WebSuite.mdlGProc.gs_SessionExpireMessage)
        Assert.Contains("parent.location.href=""default.aspx""", WebSuite.mdlGProc.gs_SessionExpireMessageRoot)
        WebSuite.mdlGProc.gp_DisplaySessionTimeOutMessage("../../default.aspx")
        Assert.Contains("parent.location.href=""../../default.aspx""", WebSuite.mdlGProc.gs_SessionExpireMessageRoot)
    End Sub

    <Fact>
    Public Sub AjaxIDsAreDecodedOnlyWhenPercentEncoded()
        Dim handler As New WebSuite.BRINOMEXAjax()
        Assert.Equal("P 1/A", handler.RemoveEncoding("P%201%2FA"))
        Assert.Equal("A+B", handler.RemoveEncoding("A+B"))
        Assert.Equal("50%off", handler.RemoveEncoding("50%off"))
    End Sub

    <Fact>
    Public Sub ReportExportNamesLoseFileSystemCharacters()
        Assert.Equal("A-B-C D  x  y", WebSuite.mdlReports.gf_CleanFileName(" A\B/C:D*?""x<>y "))
    End Sub

    <Fact>
    Public Sub ApprovalFilterOfTimeAndExpenseListsPicksTheirStatus()
        Dim filter As New System.Web.UI.WebControls.DropDownList
        WebSuite.mdlWebUI.gp_FillTimeExpenseMoreFiltersOptions(filter, "TE")
        filter.SelectedValue = "Show All"
        Assert.Equal("", WebSuite.mdlTimeExpense.gf_ApplyApprovalFilters(filter))
        filter.SelectedValue = "Un-Submitted"
        Assert.Equal(" AND ((TimeEntry.ApprovalStatus IS NULL) OR (TimeEntry.ApprovalStatus = 0)) ", WebSuite.mdlTimeExpense.gf_ApplyApprovalFilters(filter))
        filter.SelectedValue = "Submitted"
        Assert.Equal(" AND (ExpenseLog.ApprovalStatus IN (1,3)) ", WebSuite.mdlTimeExpense.gf_ApplyApprovalFiltersEL(filter))
        filter.SelectedValue = "Rejected"
        Assert.Equal(" AND (ExpenseLog.ApprovalStatus = 4) ", WebSuite.mdlTimeExpense.gf_ApplyApprovalFiltersEL(filter))
    End Sub

    <Fact>
    Public Sub EmptyFooterCellsJoinTheLabelOrTotalBeforeThem()
        Dim grid As New System.Web.UI.WebControls.DataGrid With {.ShowFooter = True, .AutoGenerateColumns = False}
        For Each field In {"A", "B", "C", "D", "E"}
            grid.Columns.Add(New System.Web.UI.WebControls.BoundColumn With {.DataField = field})
        Next
        Dim rows As New System.Data.DataTable
        For Each field In {"A", "B", "C", "D", "E"}
            rows.Columns.Add(field)
        Next
        rows.Rows.Add("1", "2", "3", "4", "5")
        grid.DataSource = rows
        grid.DataBind()
        Dim footer = grid.Controls(0).Controls.OfType(Of System.Web.UI.WebControls.DataGridItem)().Last()
        footer.Cells(0).Text = "Total"
        footer.Cells(3).Text = "5.00"
        WebSuite.mdlWebUI.gp_SpanDataGridFooter(grid)
        Assert.Equal(3, footer.Cells(0).ColumnSpan)
        Assert.False(footer.Cells(1).Visible OrElse footer.Cells(2).Visible)
        Assert.Equal(2, footer.Cells(3).ColumnSpan)
        Assert.False(footer.Cells(4).Visible)
    End Sub

    ' The pages' date ranges (MultiPurposeAJAXFunctions' GETDATES): "All", a range it does not know, and a fiscal
    ' quarter of a fiscal year begun over a year ago (which keeps the default end) end in 2099.
    <Fact>
    Public Sub DateRangesAllAndDefaultsEndIn2099()
        InSite("005_WebSuite", AddressOf DateRanges)
    End Sub
    Private Shared Sub DateRanges()
        PageHost.LogIn()
        PageHost.Session("gd_FromDate") = #1/1/1970# ' as the log-in leaves it
        PageHost.Session("gs_CoFYBeginDate") = New Date(Today.Year - 2, 1, 1)
        For Each ls_Value In {"&value=All", "", "&value=This Fiscal Quarter"}
            Assert.EndsWith("###" & New Date(2099, 1, 1).ToShortDateString, Open("MultiPurposeAJAXFunctions.aspx?operation=GETDATES" & ls_Value).Output)
        Next
    End Sub

    ' The project's groups (MultiPurposeAJAXFunctions' GETPROJECTGROUPDATA) as the page gets them: the groups
    ' matching the text typed, as check boxes, the project's own ticked.
    <Fact>
    Public Sub ProjectGroupsMatchingTheTextAreSentAsCheckBoxes()
        InSite("005_WebSuite", AddressOf ProjectGroups)
    End Sub
    Private Shared Sub ProjectGroups()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("FROM ProjectGroup where", "PG", "WEST", "WEB")
            host.Answer("FROM ProjectGroupDetail", "PGID", "WEB")
            Dim ls_Output = Open("MultiPurposeAJAXFunctions.aspx?operation=GETPROJECTGROUPDATA&ProjectGroupID=WE&ProjectID=P1").Output
            Assert.Contains("(PGID  Like '%WE%')", host.Received())
            Assert.Matches("<input [^>]*type=""checkbox""[^>]*/><label [^>]*>WEST</label>", ls_Output)
            Assert.Matches("<input [^>]*checked=""checked""[^>]*/><label [^>]*>WEB</label>", ls_Output)
        End Using
    End Sub

    ' A session lost and restored from the page's view state (gf_ValidateViewState, here ending at the settings
    ' file that names no company) has the start of "All" that the log-in gives: the reviewer opens on it.
    <Fact>
    Public Sub SessionRestoredFromViewStateStartsAllAsTheLogIn()
        InSite("005_WebSuite", AddressOf RestoredSession)
    End Sub
    Private Shared Sub RestoredSession()
        PageHost.LogIn()
        PageHost.Session("MainSecurity_TC") = True
        Dim r = Open("TimeExpense/Reviewer.aspx")
        PageHost.Session.Clear()
        PostBack(r, "")
        PageHost.Session("gs_UserID") = "ADMIN" ' restored (the settings stop it here)
        PageHost.Session("MainSecurity_TC") = True
        r = Open("TimeExpense/Reviewer.aspx")
        Assert.Equal(New Date(1970, 1, 1).ToShortDateString, r.Control(Of System.Web.UI.WebControls.TextBox)("txtDateFrom").Text)
    End Sub

    ' BRINOMEXAjax as the time card scripts ask it: the simple time card's employee/vendor list holds
    ' the employees as well as the vendors, and the expense account update with no filter option
    ' builds the list of filter 0.
    <Fact>
    Public Sub AjaxSimpleTimeCardListsEmployeesAndAnEmptyFilterOptionIsZero()
        InSite("005_WebSuite", AddressOf AjaxLists)
    End Sub
    Private Shared Sub AjaxLists()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("then 'VEN' ELSE 'EMP' END", "ID", "E1 |. Ann Lee |. EMP", "V1 |. Bob Ray |. VEN")
            host.Answer("Status = 'Active' AND IsSub = -1", "ID", "V1 |. Bob Ray") ' the vendors alone
            host.Answer("FROM AccountList", "ID", "1010 . Bank | Bank")
            Call New WebSuite.BRINOMEXAjax().ProcessRequest(PageHost.Serve("BRINOMEXAjax.ashx?operation=REFRESHACTIVITYCODELIST&senderid=SIMPLETC&employeeid=E1&projectid=P1&activityid=A1"))
            Assert.Equal({"E1 |. Ann Lee |. EMP", "V1 |. Bob Ray |. VEN"}, CType(PageHost.Session("TcSTEmpVenTableAJAX"), DataTable).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Call New WebSuite.BRINOMEXAjax().ProcessRequest(PageHost.Serve("BRINOMEXAjax.ashx?operation=UPDATENAME_EXPENSE_ACCOUNT_SESSIONS&AccountID=1000&FilterOption="))
            Assert.Equal("1010 . Bank | Bank", CType(PageHost.Session("BankAccounts"), DataTable).Rows(0)(0))
        End Using
    End Sub

    ' The configuration page shown when the settings name no product code masks the SQL log-in's
    ' password as well as the data file's, when both are set.
    <Fact>
    Public Sub ConfigurationMessageMasksTheSqlPasswordBesideTheFilePassword()
        Dim ls_Root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ls_Root)
        Dim ls_Ini = ls_Root & "\BQWEBIS2017.ini"
        Try
            For Each kv In {({"DataProvider", "SQL"}), ({"ServerName", "srv1"}), ({"InitialCatalog", "Acme"}), ({"UID", "bq"}),
                            ({"PWD", BQWCFAPIClass.mdlEncryption.DoEncrypt("Sql-Secret1")}), ({"Password", BQWCFAPIClass.mdlEncryption.DoEncrypt("File-Secret2")})}
                WebSuite.TimeLockRegLic.ff_WriteSettings("APPSETTINGS", kv(0), kv(1), ls_Ini)
            Next
            Dim lo_Output As New StringWriter
            Dim context = NewContext("http://127.0.0.1/default.aspx", lo_Output)
            context.Session("gs_SettingPath") = ls_Ini
            Try
                WebSuite.mdlGDataAccess.gp_cnGlobal(True)
            Catch ex As ThreadAbortException
                Thread.ResetAbort()
            End Try
            context.Response.Flush()
            Assert.Contains("User ID=bq;Password=*****", lo_Output.ToString())
            Assert.DoesNotContain("Sql-Secret1", lo_Output.ToString())
        Finally
            HttpContext.Current = Nothing
            Directory.Delete(ls_Root, True)
        End Try
    End Sub

    ' A delete by a field type other than GUID or Integer is refused: no statement without its
    ' WHERE reaches the table.
    <Fact>
    Public Sub DeleteByAnUnknownFieldTypeSendsNoStatement()
        InSite("005_WebSuite", AddressOf DeleteUnknownType)
    End Sub
    Private Shared Sub DeleteUnknownType()
        Using host As New DataHost
            PageHost.LogIn(host)
            Assert.Equal(1S, WebSuite.mdlGDataAccess.gf_DeleteRecord(Guid.NewGuid().ToString(), "Guid", "ELID", "ExpenseLog", "SQL", Nothing))
            Assert.DoesNotContain("DELETE FROM ExpenseLog", host.Received())
        End Using
    End Sub

    ' A secured session whose client rights can't be read (no user ID) is given none of them.
    <Fact>
    Public Sub ClientRightsAreWithheldWhenTheirCheckFails()
        Dim context = NewContext("http://127.0.0.1/Client/Client_Edit.aspx")
        Try
            context.Session("gb_SecurityOn") = True
            WebSuite.mdlGProc.gf_GetClientSecurity("", Nothing)
            Assert.False(CBool(context.Session("AllowUpdate_Client")))
            Assert.False(CBool(context.Session("AllowDelete_Client")))
            Assert.False(CBool(context.Session("giClient_SkipEmployeeControl")))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The employee look-up engine lists the session user's scope: the client's all-data flag or another
    ' user's ID (culi) doesn't widen it; a user with the right to all employees' data still lists them all.
    <Fact>
    Public Sub EmployeeLookupListsTheSessionUsersScope()
        InSite("005_WebSuite", AddressOf EmployeeLookupScope)
    End Sub
    Private Shared Sub EmployeeLookupScope()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gb_SecurityOn") = True
            PageHost.Session("giTERUDNUrTEs") = False
            Open("TimeExpense/Script/EmpVen_Engine.aspx?ids=A&tn=E&AED=true&SnName=EmpA")
            Assert.Contains("AND Employee.EmployeeID='ADMIN'", host.Received())
            Open("TimeExpense/Script/EmpVen_Engine.aspx?ids=A&tn=E&AED=false&culi=BOSS&SnName=EmpB")
            Dim ls_Sent = host.Received()
            Assert.Contains("AND Employee.EmployeeID='ADMIN'", ls_Sent)
            Assert.DoesNotContain("BOSS", ls_Sent)
            PageHost.Session("giTERUDNUrTEs") = True
            Open("TimeExpense/Script/EmpVen_Engine.aspx?ids=A&tn=E&AED=true&SnName=EmpC")
            ls_Sent = host.Received()
            Assert.Contains("FROM Employee", ls_Sent)
            Assert.DoesNotContain("Employee.EmployeeID='", ls_Sent)
        End Using
    End Sub

    ' A secured session whose check rights can't be read (no user ID) is given none of them.
    <Fact>
    Public Sub CheckRightsAreWithheldWhenTheirCheckFails()
        Dim context = NewContext("http://127.0.0.1/AccountsPayable/WriteChecks.aspx")
        Try
            context.Session("gb_SecurityOn") = True
            Dim lo_Page As New WebSuite.APWriteChecks
            Run(lo_Page, "SetContext", context)
            Run(lo_Page, "fp_GetSecurity")
            For Each ls_Right In {"AllowRead_Checks", "AllowAddNew_Checks", "AllowUpdate_Checks", "AllowDelete_Checks", "AllowDiscount_Checks"}
                Assert.False(CBool(context.Session(ls_Right)), ls_Right)
            Next
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' Write checks' print link opens the check of an account whose ID holds an apostrophe: the ID stays inside the script's string.
    <Fact>
    Public Sub WriteChecksPrintLinkKeepsTheAccountIDInItsString()
        InSite("005_WebSuite", AddressOf WriteChecksPrintLink)
    End Sub
    Private Shared Sub WriteChecksPrintLink()
        PageHost.LogIn()
        PageHost.Session("CurrencySymbol") = "$"
        Dim lo_Page = PageHost.Built("AccountsPayable/WriteChecks.aspx")
        CType(lo_Page.FindControl("hdnMode"), System.Web.UI.WebControls.HiddenField).Value = "Edit"
        CType(lo_Page.FindControl("hdnCheckId"), System.Web.UI.WebControls.HiddenField).Value = "C1"
        CType(lo_Page.FindControl("hdnPayAcctID"), System.Web.UI.WebControls.HiddenField).Value = "Owner's Bank"
        PageHost.PreRender(lo_Page)
        Assert.Contains("PrintChecks.aspx?checkId=C1&accountID=Owner%27s%20Bank','PrintChecks'", CType(lo_Page.FindControl("lnkPrint"), System.Web.UI.WebControls.WebControl).Attributes("onclick"))
    End Sub

    ' A numbering template whose braced field is no number is handed back as it is, not counted
    ' on from 0.
    <Fact>
    Public Sub TemplateWithoutANumberInItsBracesIsNotCountedFromZero()
        Assert.Equal("P-{AB}", WebSuite.mdlGProc.gf_AutoIncrement(Nothing, "P-{AB}", "LAST_PROJECTID", False, "PROJ"))
        Assert.Equal("P-{0100}", WebSuite.mdlGProc.gf_AutoIncrement(Nothing, "P-{0099}", "LAST_PROJECTID", False, "PROJ"))
    End Sub

End Class
