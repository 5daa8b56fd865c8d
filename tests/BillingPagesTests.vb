Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The billing pages (issues 10, 24), built from their own markup where it matters: the review builds, its row
' links find their row, processing bills the ticked rows with what the build gave them; the memorized invoice
' grids keep their counters where the code reads them; the invoice review and settings buttons reach their work.
Public Class BillingPagesTests

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Private Shared Function Member(ByVal pPage As Object, ByVal pName As String) As Object
        Dim t As Type = pPage.GetType()
        Do Until t.GetField(pName, Hidden) IsNot Nothing
            t = t.BaseType
        Loop
        Return t.GetField(pName, Hidden).GetValue(pPage)
    End Function

    ' A page as the host runs it: the current request is its own.
    Private Shared Function Served(Of T As Page)(ByVal pPage As T, ByVal pUrl As String) As T
        Run(pPage, "SetContext", NewContext(pUrl))
        Return pPage
    End Function

    Private Class ReviewDates
        Inherits WebSuite.br
        Public Function Dates(ByVal pPeriod As String, ByVal pFrom As Date, ByVal pTo As Date) As String
            cmbPeriod = New DropDownList
            cmbPeriod.Items.Add(pPeriod)
            txtDateFrom = New TextBox With {.Text = pFrom.ToShortDateString()}
            txtDateTo = New TextBox With {.Text = pTo.ToShortDateString()}
            Run(Me, "fp_FillDateTextBox")
            Return txtDateFrom.Text & "-" & txtDateTo.Text
        End Function
    End Class

    <Fact>
    Public Sub ReviewDatesFollowThePeriodAndCustomKeepsTheTypedOnes()
        Dim page = Served(New ReviewDates, "http://127.0.0.1/Billing/br.aspx")
        Dim first As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
        Try
            Assert.Equal(first.ToShortDateString() & "-" & first.AddMonths(1).AddDays(-1).ToShortDateString(), page.Dates("Last Month", #1/5/2020#, #1/5/2020#))
            Assert.Equal(#3/2/2021#.ToShortDateString() & "-" & #4/30/2021#.ToShortDateString(), page.Dates("Custom", #3/2/2021#, #4/30/2021#))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    Private Class InvoiceReviewPage
        Inherits WebSuite.InvReview
        Public Sub Memorize()
            lnkMemorize = New LinkButton
            Run(lnkMemorize, "OnClick", EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub MemorizingAnInvoiceOpensTheMemorizedInvoicesPageThatReturnsToTheReview()
        Dim page = Served(New InvoiceReviewPage, "http://127.0.0.1/Billing/InvReview.aspx")
        Dim context = HttpContext.Current
        Try
            context.Session("IR_TransID") = "{A1}"
            context.Session("IR_InvNum") = "INV 7"
            page.Memorize()
            Assert.EndsWith("MemorizedInvoicesMain.aspx?CalledFrom=IR&TransactionID=%7BA1%7D&TransactionInvNum=INV%207", context.Response.RedirectLocation)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' Rights as the reminders read them: bit 11 lets the review list every project; basic editions always do.
    <Fact>
    Public Sub InvoiceReviewOfABasicEditionListsEveryProject()
        Dim page = Served(New WebSuite.InvReview, "http://127.0.0.1/Billing/InvReview.aspx")
        Dim context = HttpContext.Current
        Try
            context.Session("MainSecurity_IR") = True
            context.Session("gb_SecurityOn") = True
            context.Session("gs_UserID") = "EMP1"
            context.Session("gs_ProdFlavor") = "BAS"
            page.GetType().GetMethod("fp_GetIRSecurity", Hidden).Invoke(page, {"EMP1"})
            Assert.Equal(True, context.Session("giIR_SkipEmployeeControl"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The session as the log-in leaves it (PageHost.LogIn, joined to data host pHost if given), with the labels, amount places and rights these pages read.
    Private Shared Sub LogIn(Optional ByVal pHost As DataHost = Nothing)
        PageHost.LogIn(pHost)
        PageHost.Session("gs_Project_CusLabels_0") = "Project"
        PageHost.Session("Client_CustomLabel") = "Client"
        PageHost.Session("DecimalPlacesForAmounts") = 2
        PageHost.Session("MainSecurity_IR") = True
        PageHost.Session("MainSecurity_MemorizedInvoice") = True
        PageHost.Session("MainSecurity_SYS_SETTINGS") = True
    End Sub

    <Fact>
    Public Sub SettingsCloseButtonLogsOut()
        InSite("005_WebSuite", AddressOf SettingsClose)
    End Sub
    Private Shared Sub SettingsClose()
        LogIn()
        ' Drawn from a post-back, as the load reads the data host first; a rates choice is posted, as Mono
        ' refuses a post-back whose radio group has none chosen.
        Dim r = Open("ApplicationSettings/GlobalSettings.aspx", New NameValueCollection From {{"__EVENTTARGET", ""}})
        Assert.Contains("LogoutNavigator(false)", PostBack(r, "", New NameValueCollection From {{"ApplyRates", "rdbApplyBlank"}, {"cmdClose.x", "1"}, {"cmdClose.y", "1"}}).Output)
    End Sub

    ' Refresh with no ID says which is missing; with only the last ID typed the build gets past its percent-complete
    ' check and fills the first ID.
    <Fact>
    Public Sub ReviewRefreshSaysAMissingIDOrGoesOnToBuildTheBills()
        InSite("005_WebSuite", AddressOf ReviewRefresh)
    End Sub
    Private Shared Sub ReviewRefresh()
        LogIn()
        Dim r = PostBack(Open("Billing/br.aspx"), "cmbViewBy", New NameValueCollection From {{"cmbViewBy", "Project"}})
        Assert.Contains("You must enter a Project ID before generating bills.", PostBack(r, "lnkRefresh").Output)
        r = PostBack(r, "lnkRefresh", New NameValueCollection From {{"txtIDTo", "P-1"}})
        Assert.Equal("P-1", r.Control(Of TextBox)("txtIDFrom").Text)
    End Sub

    ' The review page from its markup with two projects as the build leaves them: the build's per-row values
    ' set, its rows bound to the grid, the page rendered so for the row jobs' post-backs. Amounts show in the
    ' site's culture.
    Private Shared Function Reviewed(Optional ByVal pHost As DataHost = Nothing, Optional ByVal pRow As Action(Of DataRow) = Nothing) As PageHost.Response
        LogIn(pHost)
        PageHost.Session("gd_FromDate") = #1/1/1970# ' the start of the period "All", as the log-in leaves it
        Dim r = Open("Billing/br.aspx")
        For Each kv In New Dictionary(Of String, String()) From {{"fs_WUD", {"1", "0.8"}}, {"fs_ExpMarkup", {"1", "1.1"}},
                {"fs_VenServiceAmt", {"0", "12"}}, {"fs_VenServiceTaxAmt", {"0", "1.2"}}, {"fs_VenExpAmt", {"0", "3"}}, {"fs_VenExpTaxAmt", {"0", "0.3"}},
                {"fs_ExpensesPartOfContract", {"0", "1"}}, {"fs_RetainagePayAmtToDate", {"0", "40"}}}
            GetType(WebSuite.br).GetField(kv.Key, Hidden).SetValue(r.Page, kv.Value)
        Next
        ' The class and receivables lists the rows offer, as the page keeps them.
        Dim lo_State = CType(GetType(Control).GetProperty("ViewState", Hidden).GetValue(r.Page), StateBag)
        Dim lo_Classes As New DataTable, lo_Accounts As New DataTable
        lo_Classes.Columns.Add("ClassID") : lo_Classes.Columns.Add("ClassName")
        lo_Accounts.Columns.Add("AccountID") : lo_Accounts.Columns.Add("AccountName")
        lo_State("ClassIDTable") = lo_Classes
        lo_State("AccountsReceivable") = lo_Accounts
        Dim dt As DataTable = Member(r.Page, "f_dtBillingReview")
        For Each ls_Project In {"P-1", "P-2"}
            Dim dr = dt.NewRow()
            For Each c As DataColumn In dt.Columns
                If c.Expression = "" Then dr(c) = If(c.DataType Is GetType(Date), CObj(Today), If(c.DataType Is GetType(Boolean), CObj(False), CObj(0)))
            Next
            dr("ProjectID") = ls_Project
            dr("BSDCounter") = Guid.NewGuid().ToString()
            dr("AmtNextDue") = 100
            If pRow IsNot Nothing Then pRow(dr)
            dt.Rows.Add(dr)
        Next
        Dim grid = r.Control(Of GridView)("gridBR")
        grid.DataSource = dt
        grid.DataBind()
        Redrawn(r)
        Return r
    End Function

    ' The post-back name of the control pID in row pRow of the review's grid.
    Private Shared Function RowControl(ByVal r As PageHost.Response, ByVal pRow As Integer, ByVal pID As String) As String
        Return r.Control(Of GridView)("gridBR").Rows(pRow).FindControl(pID).UniqueID
    End Function

    ' The time, expense and write-up links and a Net Bill change, posted back, act on the row they are in; the
    ' write-up link counts that project's entries of this review.
    <Fact>
    Public Sub ReviewRowLinksAndNetBillFindTheirRow()
        InSite("005_WebSuite", AddressOf ReviewRowLinks)
    End Sub
    Private Shared Sub ReviewRowLinks()
        Dim lo_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Using host As New DataHost
                Dim r = Reviewed(host)
                Assert.Equal("1", PostBack(r, RowControl(r, 1, "gridTimeDetails")).Control(Of HiddenField)("CurrentRowIndex").Value)
                Assert.Equal("0", PostBack(r, RowControl(r, 0, "gridExpenseDetails")).Control(Of HiddenField)("CurrentRowIndex").Value)
                host.Answer("SELECT COUNT(TEID)", "n", "3")
                Assert.Contains("EditWUD.aspx", PostBack(r, RowControl(r, 1, "lnkWUD")).Output)
                Assert.Contains("BRID = '{" & CStr(PageHost.Session("BR_SessionGUID")) & "}')AND ProjectID='P-2'", host.Received())
                Dim grid = PostBack(r, RowControl(r, 1, "txtAmtNextDue"), New NameValueCollection From {{RowControl(r, 1, "txtAmtNextDue"), "90"}}).Control(Of GridView)("gridBR")
                Assert.Equal("$90.00", grid.Rows(1).Cells(WebSuite.mdlWebUI.GetIndexByHeaderText(grid, "OriginalNetBill")).Text)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lo_Culture
        End Try
    End Sub

    ' Processing, posted back, reads for a ticked row the Net Bill typed in it (as its change shows it, with the
    ' write-up factor the change gives), its amounts and what the build gave the row; its invoice, which can't be
    ' saved here (no data host), is not passed off as processed: the page says what failed.
    <Fact>
    Public Sub ProcessingTakesTheTickedRowsAsBuiltAndEntered()
        InSite("005_WebSuite", AddressOf ProcessingRows)
    End Sub
    Private Shared Sub ProcessingRows()
        Dim lo_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim r = Reviewed()
            r = PostBack(r, RowControl(r, 1, "txtAmtNextDue"), New NameValueCollection From {{RowControl(r, 1, "txtAmtNextDue"), "250"}}) ' a Net Bill typed
            r = PostBack(r, "lnkProcess", New NameValueCollection From {{RowControl(r, 1, "chkBill"), "on"}})
            Assert.Equal({"0", "-1"}, Member(r.Page, "fs_Bill"))
            Assert.Equal({"P-2", "$250.00", "1", "1.1", "12", "1.2", "3", "0.3", "1", "40"},
                {"fs_ProjID", "fs_AmtNextDue", "fs_WUD", "fs_ExpMarkup", "fs_VenServiceAmt", "fs_VenServiceTaxAmt", "fs_VenExpAmt", "fs_VenExpTaxAmt",
                 "fs_ExpensesPartOfContract", "fs_RetainagePayAmtToDate"}.Select(Function(a) CStr(Member(r.Page, a)(1))))
            Assert.True(r.Page.ClientScript.IsStartupScriptRegistered(GetType(WebSuite.BQJavaScriptGlobalLib), "Alertalert"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lo_Culture
        End Try
    End Sub

    ' A Percent Complete typed on a row with a retainer and a discount, posted back: the Net Bill is the contract's
    ' share less the retainer and the discount, each taken once.
    <Fact>
    Public Sub PercentCompleteNetBillTakesTheRetainerAndDiscountOffOnce()
        InSite("005_WebSuite", AddressOf PercentCompleteNetBill)
    End Sub
    Private Shared Sub PercentCompleteNetBill()
        Dim lo_Culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim r = Reviewed(pRow:=Sub(dr)
                                       dr("ContractAmount") = 1000
                                       dr("Retainer") = 10
                                       dr("Discount") = 5
                                   End Sub)
            r = PostBack(r, RowControl(r, 0, "txtPercentComplete"), New NameValueCollection From {{RowControl(r, 0, "txtPercentComplete"), "50"}})
            Assert.Equal("$485.00", CType(r.Control(Of GridView)("gridBR").Rows(0).FindControl("txtAmtNextDue"), TextBox).Text)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lo_Culture
        End Try
    End Sub

    ' A memorized schedule's grid as its page binds it from RecurringSchedules (one row of each named column).
    Private Shared Function Schedules(ByVal ParamArray pRow() As String) As DataTable
        Dim dt As New DataTable
        For k = 0 To pRow.Length - 1 Step 2
            dt.Columns.Add(pRow(k))
        Next
        dt.Rows.Add(Enumerable.Range(0, pRow.Length \ 2).Select(Function(k) CObj(pRow(2 * k + 1))).ToArray)
        Return dt
    End Function

    ' Unticking Inactive on an inactive schedule and updating it saves it (the process counter is read).
    <Fact>
    Public Sub ReactivatingAMemorizedScheduleSavesIt()
        InSite("005_WebSuite", AddressOf Reactivating)
    End Sub
    Private Shared Sub Reactivating()
        LogIn()
        Dim r = Open("Billing/MemorizedInvoicesMain.aspx")
        Dim grid = r.Control(Of DataGrid)("gridMI")
        grid.DataSource = Schedules("RecurringID", Guid.NewGuid().ToString(), "InvoiceNumber", "INV 7", "ProjID", "P-1", "ClientID", "C1", "RecurringName", "Rent",
            "Frequency", "Monthly", "StartDate", "1/1/2026", "TransactionID", Guid.NewGuid().ToString(), "ProcessCounter", "5", "Description", "d", "RecurOption", "1",
            "RecurValue", "0", "EmployeeID", "ADMIN", "TransactionOption", "1", "NextInvNo", ChrW(254) & "7" & ChrW(254), "RecMemo", "", "CreatedBy", "ADMIN",
            "isInActive", "True", "BQTableID", "0", "UseMemoOnInvoice", "False", "InvBillAmt", "100", "AlertType", "1", "ProcessAsDraft", "False")
        grid.DataBind()
        Run(grid.Items(0).FindControl("imgEdit"), "OnCommand", New CommandEventArgs("Select", ""))
        r.Control(Of CheckBox)("chkInactive").Checked = False
        Run(r.Control(Of LinkButton)("lnkUpdate"), "OnClick", EventArgs.Empty)
        Assert.Contains("Invoice updated successfully!", Redrawn(r).Output)
    End Sub

    ' Processing a due schedule writes back its frequency counter (cell 16) as the schedule's process counter.
    <Fact>
    Public Sub MemorizedListWritesBackTheFrequencyCounter()
        InSite("005_WebSuite", AddressOf ListCounter)
    End Sub
    Private Shared Sub ListCounter()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("cnGlobalSQLNative") = New SqlClient.SqlConnection()
            Dim r = Open("Billing/MemorizedInvoicesList.aspx") ' the data host holds no schedules
            Dim ls_ID = Guid.NewGuid().ToString()
            Dim grid = r.Control(Of DataGrid)("gridMI")
            grid.DataSource = Schedules("RecurringID", ls_ID, "InvoiceNumber", "R 7", "ProjID", "P-1", "ClientID", "C1", "RecurringName", "Rent",
                "Frequency", "Monthly", "Description", "d", "ScheduledDate", "1/31/2026", "ProcessAsDraft", "False", "BQTableID", "1", "AlertType", "1",
                "TransactionOption", "1", "NextInvNo", "", "RecMemo", "", "UseMemoOnInvoice", "False", "ProcessCounter", "30", "StartDate", "1/1/2026",
                "FrequencyCounter", "31", "TransactionID", Guid.NewGuid().ToString())
            grid.DataBind()
            CType(grid.Items(0).FindControl("chkB"), CheckBox).Checked = True
            host.Answer("PayID IS NULL", "ProjectID") ' the retainer invoice to copy: none
            Run(r.Control(Of LinkButton)("lnkProcess"), "OnClick", EventArgs.Empty)
            Assert.Contains("UPDATE RecurringSchedules SET ProcessCounter =  31 WHERE RecurringID= '{" & ls_ID & "}' AND ProcessCounter <=31;", host.Received())
        End Using
    End Sub

    ' A ticked schedule whose processing fails (a manual invoice whose project has no row) does not stop the
    ' ticked schedule after it.
    <Fact>
    Public Sub MemorizedListGoesOnToTheNextScheduleAfterOneFails()
        InSite("005_WebSuite", AddressOf ListAfterFailure)
    End Sub
    Private Shared Sub ListAfterFailure()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("cnGlobalSQLNative") = New SqlClient.SqlConnection()
            Dim r = Open("Billing/MemorizedInvoicesList.aspx")
            Dim ls_Retainer = Guid.NewGuid().ToString()
            Dim dt = Schedules("RecurringID", Guid.NewGuid().ToString(), "InvoiceNumber", "R 7", "ProjID", "P-1", "ClientID", "C1", "RecurringName", "Rent",
                "Frequency", "Monthly", "Description", "d", "ScheduledDate", "1/31/2026", "ProcessAsDraft", "False", "BQTableID", "0", "AlertType", "1",
                "TransactionOption", "1", "NextInvNo", "", "RecMemo", "", "UseMemoOnInvoice", "False", "ProcessCounter", "30", "StartDate", "1/1/2026",
                "FrequencyCounter", "31", "TransactionID", Guid.NewGuid().ToString())
            dt.Rows.Add(dt.Rows(0).ItemArray)
            dt.Rows(1)("RecurringID") = ls_Retainer
            dt.Rows(1)("BQTableID") = "1"
            Dim grid = r.Control(Of DataGrid)("gridMI")
            grid.DataSource = dt
            grid.DataBind()
            CType(grid.Items(0).FindControl("chkB"), CheckBox).Checked = True
            CType(grid.Items(1).FindControl("chkB"), CheckBox).Checked = True
            host.Answer("PayID IS NULL", "ProjectID") ' the retainer invoice to copy: none
            Run(r.Control(Of LinkButton)("lnkProcess"), "OnClick", EventArgs.Empty)
            Assert.Contains("WHERE RecurringID= '{" & ls_Retainer & "}'", host.Received())
        End Using
    End Sub

    ' The chosen invoice's attachments are opened under its number, as invoices file them.
    <Fact>
    Public Sub InvoiceAttachmentsOpenUnderTheInvoiceNumber()
        InSite("005_WebSuite", AddressOf InvoiceAttachments)
    End Sub
    Private Shared Sub InvoiceAttachments()
        LogIn()
        Dim r = Open("Billing/InvReview.aspx")
        PageHost.Session("IR_TransID") = "{A1}"
        PageHost.Session("IR_InvNum") = "INV 7"
        Assert.Contains("FileAttach.aspx?ID=INV%207&Type=9'", PostBack(r, "lnkAttachFiles").Output)
    End Sub

    ' Two projects typed into the review's filter stay chosen in its list after a post-back.
    <Fact>
    Public Sub InvoiceReviewKeepsTwoFilteredProjectsChosen()
        InSite("005_WebSuite", AddressOf TwoProjects)
    End Sub
    Private Shared Sub TwoProjects()
        LogIn()
        Dim r = PostBack(Open("Billing/InvReview.aspx"), "", New NameValueCollection From {{"chkProj", "on"}, {"txtProj", "P1 |. One||P2 |. Two"}})
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(r.Output, "<option selected=""selected"" value=""P[12] ").Count)
    End Sub

    ' Memorize with no invoice chosen stays on the review instead of opening an empty schedule.
    <Fact>
    Public Sub MemorizingWithNoInvoiceChosenStaysOnTheReview()
        InSite("005_WebSuite", AddressOf MemorizeNone)
    End Sub
    Private Shared Sub MemorizeNone()
        LogIn()
        Assert.Null(PostBack(Open("Billing/InvReview.aspx"), "lnkMemorize").RedirectLocation)
    End Sub

    ' The list's confirmation (PnlConfirmPanel) is not on the page until processing asks it: a ticked schedule
    ' after an unticked older one of the same schedule asks, the question and its Yes and No in the panel.
    <Fact>
    Public Sub MemorizedListAsksInItsPanelOnlyWhenAnOlderScheduleIsSkipped()
        InSite("005_WebSuite", AddressOf ListConfirm)
    End Sub
    Private Shared Sub ListConfirm()
        Using host As New DataHost
            LogIn(host)
            Dim r = Open("Billing/MemorizedInvoicesList.aspx")
            Assert.DoesNotContain("btnYesConfirm", r.Output)
            Dim dt = Schedules("RecurringID", Guid.NewGuid().ToString(), "InvoiceNumber", "R 7", "ProjID", "P-1", "ClientID", "C1", "RecurringName", "Rent",
                "Frequency", "Monthly", "Description", "d", "ScheduledDate", "1/1/2026", "ProcessAsDraft", "False", "BQTableID", "1", "AlertType", "1",
                "TransactionOption", "1", "NextInvNo", "", "RecMemo", "", "UseMemoOnInvoice", "False", "ProcessCounter", "0", "StartDate", "1/1/2026",
                "FrequencyCounter", "1", "TransactionID", Guid.NewGuid().ToString())
            dt.Rows.Add(dt.Rows(0).ItemArray)
            dt.Rows(1)("ScheduledDate") = "2/1/2026"
            Dim grid = r.Control(Of DataGrid)("gridMI")
            grid.DataSource = dt
            grid.DataBind()
            Redrawn(r)
            r = PostBack(r, "lnkProcess", New NameValueCollection From {{grid.Items(1).FindControl("chkB").UniqueID, "on"}})
            Assert.Matches("<div id=""PnlConfirmPanel"">\s*<span id=""lblConfirm"">You have skipped one or more invoices[^<]*</span>\s*<input [^>]*btnYesConfirm[^>]*/>\s*<input [^>]*btnNoConfirm[^>]*/>\s*</div>", r.Output)
        End Using
    End Sub

    ' A project's schedule locks its invoice-number options (pnlNotifySettings): ticked in the form, Update still
    ' writes the schedule's own, while Process as Draft, outside the lock, is taken.
    <Fact>
    Public Sub ProjectScheduleUpdateKeepsTheInvoiceOptionsItLocks()
        InSite("005_WebSuite", AddressOf ProjectScheduleLocks)
    End Sub
    Private Shared Sub ProjectScheduleLocks()
        Using host As New DataHost
            LogIn(host)
            Dim r = Open("Billing/MemorizedInvoicesMain.aspx")
            Dim grid = r.Control(Of DataGrid)("gridMI")
            grid.DataSource = Schedules("RecurringID", Guid.NewGuid().ToString(), "InvoiceNumber", "", "ProjID", "P-1", "ClientID", "C1", "RecurringName", "Rent",
                "Frequency", "Monthly", "StartDate", "1/1/2026", "TransactionID", Guid.NewGuid().ToString(), "ProcessCounter", "5", "Description", "d", "RecurOption", "1",
                "RecurValue", "0", "EmployeeID", "ADMIN", "TransactionOption", "1", "NextInvNo", ChrW(254) & "7" & ChrW(254), "RecMemo", "", "CreatedBy", "ADMIN",
                "isInActive", "False", "BQTableID", "2", "UseMemoOnInvoice", "False", "InvBillAmt", "100", "AlertType", "2", "ProcessAsDraft", "False")
            grid.DataBind()
            Redrawn(r)
            r = PostBack(r, grid.Items(0).FindControl("imgEdit").UniqueID, New NameValueCollection From {{"Expires", "optNeverExpires"}, {"Process", "optAutomaticallyProcess"}, {"InvoiceNo", "optNextInvoiceNo"}})
            PostBack(r, "lnkUpdate", New NameValueCollection From {{"chkUseMemo", "on"}, {"chkReleaseTime", "on"}, {"chkReleaseExpenses", "on"}, {"chkProcessAsDraft", "on"}})
            Assert.Matches("TransactionOption = 1, .*UseMemoOnInvoice = 0, ProcessAsDraft = 1,", host.Received())
        End Using
    End Sub

    ' An approved invoice, selected by a user without update rights who may not edit approved invoices, stays
    ' locked: Process and Preview is off.
    <Fact>
    Public Sub ApprovedInvoiceStaysLockedForAUserWithoutUpdateRights()
        InSite("005_WebSuite", AddressOf ApprovedLocked)
    End Sub
    Private Shared Sub ApprovedLocked()
        LogIn()
        Dim r = Open("Billing/InvReview.aspx")
        PageHost.Session("AllowUpdate_IR") = False
        PageHost.Session("AllowEditingofApprovedInvoice_IR") = False
        Dim dt As DataTable = PageHost.Session("dtIR")
        Dim dr = dt.NewRow()
        For Each c As DataColumn In dt.Columns
            dr(c) = If(c.DataType Is GetType(Date), CObj(Today), If(c.DataType Is GetType(Boolean), CObj(False), If(c.DataType Is GetType(String), CObj(""), CObj(0))))
        Next
        dr("Inv#") = "INV 7"
        dr("Row") = 1
        dr("TransactionID") = Guid.NewGuid().ToString()
        dr("ApprovalStatus") = "2"
        dt.Rows.Add(dr)
        Dim grid = r.Control(Of DataGrid)("gridIR")
        grid.DataSource = dt
        grid.DataBind()
        Redrawn(r)
        r = PostBack(r, grid.Items(0).FindControl("lstProjJournal").UniqueID)
        Assert.False(r.Control(Of LinkButton)("lnkProcessAndPreview").Enabled)
    End Sub

    ' Processed invoice numbers raise the stored last number to the highest among them: a number of digits
    ' followed by letters, after one with a prefix, is read whole.
    <Fact>
    Public Sub ProcessedInvoiceNumbersRaiseTheLastNumberToTheHighest()
        InSite("005_WebSuite", AddressOf LastInvoiceNumber)
    End Sub
    Private Shared Sub LastInvoiceNumber()
        Using host As New DataHost
            LogIn(host)
            Dim r = Open("Billing/br.aspx")
            PageHost.Session("LastInvNum") = "INV{100}"
            host.Answer("Count(VersionNum)", "n", "1")
            GetType(WebSuite.br).GetMethod("subUpdateLastInvNum", Hidden).Invoke(r.Page, {New String() {"INV100", "123456X"}})
            Assert.Equal("INV{123456}", PageHost.Session("LastInvNum"))
        End Using
    End Sub

    ' A check's amount in words reads a single digit after the decimal separator as tens of cents.
    <Fact>
    Public Sub CheckAmountInWordsReadsOneDecimalDigitAsTensOfCents()
        Dim ls_Separator = WebSuite.mdlGProc.gs_DecimalSeperator
        Try
            WebSuite.mdlGProc.gs_DecimalSeperator = "."
            Dim page As New WebSuite.APWriteChecks
            Assert.StartsWith("Twelve and 50 /100", CStr(GetType(WebSuite.APWriteChecks).GetMethod("SpellNumber", Hidden).Invoke(page, {"12.5"})))
        Finally
            WebSuite.mdlGProc.gs_DecimalSeperator = ls_Separator
        End Try
    End Sub

End Class
