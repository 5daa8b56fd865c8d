Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The time card and reviewer pages (005): their links and lists, clicked as the user does, with no
' database behind them (each page handles that failure itself).
Public Class TimeCardPagesTests

    ' The page with the controls its markup declares, serving the current request (Mono's host
    ' hands it the request so).
    Private Shared Function Declared(Of T As {Page, New})() As T
        Dim lo_Page As New T
        Run(lo_Page, "SetContext", HttpContext.Current)
        DeclareControls(lo_Page)
        Return lo_Page
    End Function

    Private Shared Function Ctl(Of T)(ByVal pPage As Page, ByVal pID As String) As T
        Return CType(pPage.GetType().GetProperty(pID, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pPage), T)
    End Function

    ' Where a click on link pID sends the browser.
    Private Shared Function Click(ByVal pPage As Page, ByVal pID As String) As String
        Dim lo_Link = Ctl(Of LinkButton)(pPage, pID)
        lo_Link.CausesValidation = False
        Try
            CType(lo_Link, IPostBackEventHandler).RaisePostBackEvent("")
        Catch ex As ThreadAbortException ' Response.Redirect ends the request
            Thread.ResetAbort()
        End Try
        Return HttpContext.Current.Response.RedirectLocation
    End Function

    Private Shared Sub Choose(ByVal pPage As Page, ByVal pID As String, ByVal pItem As String)
        Dim lo_List = Ctl(Of DropDownList)(pPage, pID)
        lo_List.SelectedValue = pItem
        CType(lo_List, IPostBackDataHandler).RaisePostDataChangedEvent()
    End Sub

    Private Shared Function TimeCard() As WebSuite.TC1_AJAX
        Dim lo_Page = Declared(Of WebSuite.TC1_AJAX)()
        For Each ls_View In {"Employee", "Project", "Vendor"}
            Ctl(Of DropDownList)(lo_Page, "cmbViewBy").Items.Add(ls_View)
        Next
        Return lo_Page
    End Function

    <Fact>
    Public Sub FilterLinksOpenTheFilterPageOfTheirBoxForTheViewAndComeBack()
        Dim ctx = NewContext("http://127.0.0.1/TimeExpense/TC1_AJAX.aspx")
        Dim lo_Page = TimeCard()
        Assert.Equal("/Filters/FilterPageEmployee.aspx", Click(lo_Page, "LnkEmpProjFilters"))
        Assert.Equal("TimeExpense/TC1_AJAX.aspx", ctx.Session("ReturnURL"))
        Assert.Equal("/Filters/FilterPageProjectBI.aspx", Click(lo_Page, "lnkEmpProj2Filters"))
        Assert.Equal("/Filters/FilterPageActivity.aspx", Click(lo_Page, "lnkActivityFilters"))
        Ctl(Of DropDownList)(lo_Page, "cmbViewBy").SelectedIndex = 1 ' project view: the first box holds the project
        Assert.Equal("/Filters/FilterPageProjectBI.aspx", Click(lo_Page, "LnkEmpProjFilters"))
        Assert.Equal("/Filters/FilterPageEmployee.aspx", Click(lo_Page, "lnkEmpProj2Filters"))
    End Sub

    ' The session as the log-in leaves it for a supervisor (the data host away), in the site's application.
    Private Shared Sub LogIn()
        PageHost.Session.Clear()
        PageHost.Session("ID") = "s" ' the session's ID
        PageHost.Session("gs_UserID") = "SUPERVISOR"
        PageHost.Session("gs_DataProvider") = "SQL"
        PageHost.Session("cnGlobalSQLNative") = New SqlClient.SqlConnection()
        PageHost.Session("MainSecurity_TC") = True
        PageHost.Session("MainSecurity_PTO") = True
        PageHost.Session("gs_Employee_CusLabels_0") = "Employee"
        PageHost.Session("gs_Project_CusLabels_0") = "Project"
        PageHost.Session("VNDRCustonLabel") = "Vendor"
        PageHost.Session("UserLocaleTodayDate") = Today.ToShortDateString
    End Sub

    <Fact>
    Public Sub PTOReviewPeriodGivesTheDatesOfItsList()
        InSite("005_WebSuite", AddressOf PTOReviewPeriod)
    End Sub
    Private Shared Sub PTOReviewPeriod()
        LogIn()
        Dim r = PostBack(Open("PTO/PTOReview.aspx"), "ddPTOPeriod", New NameValueCollection From {{"ddPTOPeriod", "This Month"}})
        Dim ld_First As New Date(Today.Year, Today.Month, 1)
        Assert.Equal(ld_First.ToShortDateString, r.Control(Of TextBox)("txtDateFrom").Text)
        Assert.Equal(ld_First.AddMonths(1).AddDays(-1).ToShortDateString, r.Control(Of TextBox)("txtDateTo").Text)
        r = PostBack(r, "ddPTOPeriod", New NameValueCollection From {{"ddPTOPeriod", "All"}})
        Assert.True(CDate(r.Control(Of TextBox)("txtDateTo").Text) > Today) ' All takes today's requests too
    End Sub

    ' A user with the right to all employees changes the view twice: the look-up list keeps the last view's filter alone.
    <Fact>
    Public Sub PTOReviewViewByKeepsOnlyTheLastViewsFilter()
        InSite("005_WebSuite", AddressOf PTOReviewViewBy)
    End Sub
    Private Shared Sub PTOReviewViewBy()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_PTO") = True
            PageHost.Session("gs_Employee_CusLabels_0") = "Employee"
            PageHost.Session("VNDRCustonLabel") = "Vendor"
            Dim r = PostBack(Open("PTO/PTOReview.aspx"), "ddViewBy", New NameValueCollection From {{"ddViewBy", "Employee Only"}})
            host.Received()
            PostBack(r, "ddViewBy", New NameValueCollection From {{"ddViewBy", "Vendor Only"}})
            Assert.DoesNotContain("isSub=0", host.Received())
        End Using
    End Sub

    ' Only the submitted box ticked: the list keeps the requests waiting for approval (1 submitted, 3 sent
    ' again), not the approved (2) or rejected (4) ones.
    <Fact>
    Public Sub PTOReviewSubmittedOnlyListsTheRequestsWaitingForApproval()
        InSite("005_WebSuite", AddressOf PTOReviewSubmitted)
    End Sub
    Private Shared Sub PTOReviewSubmitted()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_PTO") = True
            Dim r = Open("PTO/PTOReview.aspx")
            host.Received()
            PostBack(r, "lnkRefresh", New NameValueCollection From {{"chkSubmittedOnly", "on"}})
            Dim ls_Status = Text.RegularExpressions.Regex.Match(host.Received(), "SELECT \* FROM PTORequests .*?\) +AND \((.+?)\)AND ").Groups(1).Value
            Dim lo_Requests As New DataTable
            lo_Requests.Columns.Add("ApprovalStatus", GetType(Integer))
            For li_Status = 1 To 4 : lo_Requests.Rows.Add(li_Status) : Next
            Assert.Equal({1, 3}, lo_Requests.Select(ls_Status).Select(Function(p) CInt(p(0))))
        End Using
    End Sub

    ' A print while viewing a range of employee groups selects the employees of those groups, as the list does.
    <Fact>
    Public Sub PTOReviewPrintOfAGroupRangeSelectsItsEmployees()
        InSite("005_WebSuite", AddressOf PTOReviewPrintGroups)
    End Sub
    Private Shared Sub PTOReviewPrintGroups()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_PTO") = True
            PageHost.Session("gs_Employee_CusLabels_0") = "Employee"
            PageHost.Session("VNDRCustonLabel") = "Vendor"
            host.Answer("LEFT JOIN employeeGroupDetail", "EmployeeID", "E1", "E2")
            Dim r = PostBack(Open("PTO/PTOReview.aspx"), "ddViewBy", New NameValueCollection From {{"ddViewBy", "Employee Groups"}})
            PostBack(r, "lnkPrintPTO2", New NameValueCollection From {{"txtFrom", "G1"}, {"txtTo", "G1"}})
            Assert.Equal("({Employee.EmployeeID} IN ['E1','E2'])", PageHost.Session("ls_SelFormula"))
        End Using
    End Sub

    <Fact>
    Public Sub TimeGridsShowEachEntrysApprovalStatus()
        InSite("005_WebSuite", AddressOf StatusIcons)
    End Sub
    Private Shared Sub StatusIcons()
        LogIn()
        For Each ls_Page In {"TimeExpense/TC1_AJAX.aspx gridTE", "TimeExpense/Reviewer.aspx grdReviewer", "TimeExpense/wbfrmPrintTC.aspx gridTEPrint"}
            Dim lo_Grid = Open(ls_Page.Split(" "c)(0)).Control(Of DataGrid)(ls_Page.Split(" "c)(1))
            Dim lo_Rows As New DataTable ' the columns the grid binds, the entries submitted, approved and rejected
            For Each ls_Field In lo_Grid.Columns.OfType(Of BoundColumn).Select(Function(c) c.DataField).Concat({"ApprovalStatus", "TransactionID", "Units", "CRate", "BRate", "ChgAmount", "CAmount", "TEELAmount", "TYPE", "MU", "HasLinkedFiles"}).Distinct()
                lo_Rows.Columns.Add(ls_Field)
            Next
            For Each ls_Status In {"1", "2", "4"}
                Dim lo_Row = lo_Rows.NewRow() : lo_Row("ApprovalStatus") = ls_Status : lo_Rows.Rows.Add(lo_Row)
            Next
            lo_Grid.DataSource = lo_Rows
            lo_Grid.DataBind()
            WebSuite.mdlGProc.gp_BindSubmitImages(lo_Rows, lo_Grid, False)
            Assert.Equal({"Submitted", "Approved", "Rejected"}, lo_Grid.Items.Cast(Of DataGridItem).Select(Function(i) CType(i.FindControl("imgSubmit"), Image).ToolTip))
            Assert.Equal("~/Theme/CustomImages/2.png", CType(lo_Grid.Items(1).FindControl("imgSubmit"), Image).ImageUrl)
        Next
    End Sub

    <Fact>
    Public Sub AnotherViewEmptiesBothBoxesAndListsItsEntries()
        InSite("005_WebSuite", AddressOf AnotherView)
    End Sub
    Private Shared Sub AnotherView()
        LogIn()
        Dim r = Open("TimeExpense/TC1_AJAX.aspx")
        PageHost.Session("TCSV_sSQL") = Nothing
        Try ' an ID typed in (the list not asked for it yet), then the vendor view chosen
            PostBack(r, "cmbViewBy", New NameValueCollection From {{"txtEmpProj", "E1"}, {"hdnSubmitClicked", "true"}, {"cmbViewBy", "Vendor"}})
        Catch ex As HttpUnhandledException ' the data host is away: no list comes back to bind
        End Try
        ' The list is asked again, for the vendor view with its box emptied.
        Assert.Contains(" WHERE TimeEntry.EmployeeID = '' AND ", CStr(PageHost.Session("TCSV_sSQL")))
    End Sub

    <Fact>
    Public Sub TimeCardSubmitHandsTheSubmitFormItsView()
        InSite("005_WebSuite", AddressOf TimeCardSubmit)
    End Sub
    Private Shared Sub TimeCardSubmit()
        LogIn()
        PageHost.Session("gi_ShowSubmitOptionsWhenSubmittingTime") = True
        Dim r = Open("TimeExpense/TC1_AJAX.aspx")
        Dim lo_Grid = r.Control(Of DataGrid)("gridTE")
        Dim lo_Rows As New DataTable ' two entries listed, the first ticked
        For Each ls_Field In lo_Grid.Columns.OfType(Of BoundColumn).Select(Function(c) c.DataField).Concat({"TransactionID", "ApprovalStatus"})
            lo_Rows.Columns.Add(ls_Field)
        Next
        lo_Rows.Rows.Add(lo_Rows.NewRow()) : lo_Rows.Rows(0)("TEID") = "T1"
        lo_Rows.Rows.Add(lo_Rows.NewRow()) : lo_Rows.Rows(1)("TEID") = "T2"
        lo_Grid.DataSource = lo_Rows
        lo_Grid.DataBind()
        CType(lo_Grid.Items(0).FindControl("chkSelected"), CheckBox).Checked = True
        ' Submit clicked, in a request of its own.
        Dim lo_Click = PageHost.Serve("TimeExpense/TC1_AJAX.aspx")
        Run(r.Page, "SetContext", lo_Click)
        Try
            CType(r.Control(Of LinkButton)("lnkSubmit"), IPostBackEventHandler).RaisePostBackEvent("")
        Catch ex As ThreadAbortException ' Response.Redirect ends the request
            Thread.ResetAbort()
        End Try
        Assert.EndsWith("SubmitForm.aspx", lo_Click.Response.RedirectLocation)
        Assert.Equal({"T1"}, CType(PageHost.Session("SubmitTEIDs"), String()))
        Assert.True(PageHost.Session("FROM_TCSV")) ' its entries are chosen from the time card's list (TCSV_Where)
        ' The submit form, cancelled, goes back to the time card and puts the flag down.
        Dim lo_Form = PostBack(Open("TimeExpense/SubmitForm.aspx"), "lnkCancel")
        Assert.EndsWith("TC1_AJAX.aspx", lo_Form.RedirectLocation)
        Assert.False(PageHost.Session("FROM_TCSV"))
    End Sub

    ' The reviewer lists another employee's entry as its query returns it, and submits it ticked as its own, though a
    ' time card submit was left without OK or Cancel: its submit form goes back to the reviewer.
    <Fact>
    Public Sub ReviewerSubmitsItsTickedEntryAfterAnUnfinishedTimeCardSubmit()
        InSite("005_WebSuite", AddressOf ReviewerSubmit)
    End Sub
    Private Shared Sub ReviewerSubmit()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("AJAX") = True ' as the time card's submit leaves them
            PageHost.Session("FROM_TCSV") = True
            Dim lo_Rows As New DataTable ' the query's columns, an hour of E2's today
            For Each ls_Field In "TYPE ID EmployeeID dDate ProjectID ProjectName ItemID ClassName Description ApprovalStatus InvNum BillStatus Memo22 HasLinkedFiles VendorBillID IsSystem".Split(" "c)
                lo_Rows.Columns.Add(ls_Field)
            Next
            For Each ls_Amount In "Units CRate BRate MU ChgAmount TEELAmount CAmount".Split(" "c)
                lo_Rows.Columns.Add(ls_Amount, GetType(Double)).DefaultValue = 1
            Next
            lo_Rows.Rows.Add("Time", "T9", "E2", Today.ToShortDateString)
            host.Answer("FROM ((TimeEntry", lo_Rows)
            Dim r = Open("TimeExpense/Reviewer.aspx")
            Dim ls_Tick = Text.RegularExpressions.Regex.Match(r.Output, "name=""([^""]*chkSelected)""").Groups(1).Value
            r = PostBack(r, "lnkSubmit", New NameValueCollection From {{ls_Tick, "on"}})
            Assert.EndsWith("SubmitForm.aspx?PSubmit=FrmReveiwer", r.RedirectLocation)
            Assert.Equal({"T9"}, CType(PageHost.Session("SubmitTEIDs"), String()))
            Assert.False(PageHost.Session("FROM_TCSV")) ' the submit takes the reviewer's entries (TERevSqlWhere)
            Assert.EndsWith("Reviewer.aspx", PostBack(Open("TimeExpense/SubmitForm.aspx?PSubmit=FrmReveiwer"), "lnkCancel").RedirectLocation)
        End Using
    End Sub

    ' A secured user who may read neither time nor expense entries opens the reviewer: it asks for neither.
    <Fact>
    Public Sub ReviewerReadsNoEntriesForAUserWhoMayReadNeither()
        InSite("005_WebSuite", AddressOf ReviewerReadsNeither)
    End Sub
    Private Shared Sub ReviewerReadsNeither()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gb_SecurityOn") = True
            PageHost.Session("MainSecurity_TC") = False
            PageHost.Session("MainSecurity_EL") = False
            Open("TimeExpense/Reviewer.aspx")
            Dim ls_Sent = host.Received()
            Assert.DoesNotContain("FROM ((ExpenseLog", ls_Sent)
            Assert.DoesNotContain("FROM ((TimeEntry", ls_Sent)
        End Using
    End Sub

    ' A user restricted to their own entries whose ID holds an apostrophe refreshes the reviewer: it asks for their time and expenses.
    <Fact>
    Public Sub ReviewerRefreshAsksForTheOwnEntriesOfAUserWithAnApostrophe()
        InSite("005_WebSuite", AddressOf ReviewerOwnEntries)
    End Sub
    Private Shared Sub ReviewerOwnEntries()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gs_UserID") = "O'NEIL"
            PageHost.Session("MainSecurity_TC") = True
            Dim r = Open("TimeExpense/Reviewer.aspx")
            For Each ls_Right In {"giTERUDNUrTEs", "gi_TEAllow_RUD_EmpMNGR", "giELReadAllEmpData", "gi_ELAllow_RUD_EmpMNGR"}
                PageHost.Session(ls_Right) = False
            Next
            host.Received()
            PostBack(r, "lnkRefresh")
            Dim ls_Sent = host.Received()
            Assert.Contains("(TimeEntry.EmployeeID = 'O''NEIL')", ls_Sent)
            Assert.Contains("(ExpenseLog.EmployeeID = 'O''NEIL')", ls_Sent)
        End Using
    End Sub

    <Fact>
    Public Sub ReviewerOpenedFirstInTheSessionOffersItsPeriods()
        InSite("005_WebSuite", AddressOf ReviewerFirst)
    End Sub
    Private Shared Sub ReviewerFirst()
        LogIn()
        Dim lo_Periods = Open("TimeExpense/Reviewer.aspx").Control(Of DropDownList)("cmbPeriod")
        Assert.Equal("All", lo_Periods.Items(0).Text)
        Assert.NotNull(lo_Periods.Items.FindByText("This Month"))
    End Sub

    ' After the log-in, "All" runs from the program's start date to 2099: the reviewer opens on it, the billing review and the registers too.
    <Fact>
    Public Sub AllAfterTheLogInTakesEveryDate()
        InSite("005_WebSuite", AddressOf AllAfterLogIn)
    End Sub
    Private Shared Sub AllAfterLogIn()
        WebSuiteRightsTests.SignedInThroughTheLogInPage("SUPERVISOR")
        PageHost.Session("gs_UserID") = "SUPERVISOR"
        PageHost.Session("MainSecurity_BR") = True
        For Each ls_Page In {"TimeExpense/Reviewer.aspx", "Billing/br.aspx"}
            Dim r = Open(ls_Page)
            Assert.Equal(New Date(1970, 1, 1).ToShortDateString & "-" & New Date(2099, 1, 1).ToShortDateString, r.Control(Of TextBox)("txtDateFrom").Text & "-" & r.Control(Of TextBox)("txtDateTo").Text)
        Next
        Dim ld_From As Date = Today, ld_To As Date = Today ' the registers' All
        WebSuite.mdlReports.gp_selStaticDate("All", ld_From, ld_To)
        Assert.Equal(New Date(1970, 1, 1).ToShortDateString & "-" & New Date(2099, 1, 1).ToShortDateString, ld_From.ToShortDateString & "-" & ld_To.ToShortDateString)
    End Sub

    <Fact>
    Public Sub ReviewerPeriodSetsItsDatesAndAllTakesEveryDate()
        NewContext("http://127.0.0.1/TimeExpense/Reviewer.aspx")
        Dim lo_Page = Declared(Of WebSuite.Reviewer)()
        WebSuite.mdlWebUI.gp_FillDateRangeOptionsReviewer(Ctl(Of DropDownList)(lo_Page, "cmbPeriod"))
        Choose(lo_Page, "cmbPeriod", "This Month")
        Dim ld_First As New Date(Today.Year, Today.Month, 1)
        Assert.Equal(ld_First.ToShortDateString, Ctl(Of TextBox)(lo_Page, "txtDateFrom").Text)
        Assert.Equal(ld_First.AddMonths(1).AddDays(-1).ToShortDateString, Ctl(Of TextBox)(lo_Page, "txtDateTo").Text)
        Choose(lo_Page, "cmbPeriod", "All")
        Assert.Equal(New Date(1900, 1, 1).ToShortDateString, Ctl(Of TextBox)(lo_Page, "txtDateFrom").Text)
        Assert.Equal(New Date(2099, 1, 1).ToShortDateString, Ctl(Of TextBox)(lo_Page, "txtDateTo").Text)
    End Sub

    <Fact>
    Public Sub ReviewerViewsCarryTheCompanysLabels()
        Dim ctx = NewContext("http://127.0.0.1/TimeExpense/Reviewer.aspx")
        ctx.Session("gs_Employee_CusLabels_0") = "Staff"
        ctx.Session("VNDRCustonLabel") = "Contractor"
        ctx.Session("gs_Project_CusLabels_0") = "Job"
        ctx.Session("Client_CustomLabel") = "Customer"
        Dim lo_Page = Declared(Of WebSuite.Reviewer)()
        Dim lo_Views = Ctl(Of DropDownList)(lo_Page, "cmbViewBy")
        lo_Views.Items.Add("All")
        CType(lo_Views, IPostBackDataHandler).RaisePostDataChangedEvent()
        Assert.Equal({"All Staffs and Contractors", "Staffs Only", "Contractors Only", "Staff Groups", "Contractor Groups", "Jobs", "Job Groups",
                      "Customers", "Customer Groups", "Approved By", "Class"}, lo_Views.Items.Cast(Of ListItem).Select(Function(i) i.Text))
        Assert.Equal(0, lo_Views.SelectedIndex)
    End Sub

    ' Opened as a drill-out the quick entry is locked (pnlNewEntry holds it): its Add stays drawn disabled though New is
    ' enabled again (as a billed entry's opening leaves it for a user with the right to add), and its post-back adds nothing;
    ' on the time card itself it adds.
    <Fact>
    Public Sub DrillOutLocksTheQuickEntry()
        InSite("005_WebSuite", AddressOf DrillOutQuickAdd)
    End Sub
    Private Shared Sub DrillOutQuickAdd()
        Using host As New DataHost
            PageHost.LogIn(host)
            For Each ls_Query In {"", "?ShowTimeEntryDetails=T1"}
                Dim r = Open("TimeExpense/TC1_AJAX.aspx" & ls_Query)
                r.Control(Of LinkButton)("lnkNew").Enabled = True
                r.Control(Of DropDownList)("cmbViewBy").SelectedIndex = 0
                r.Control(Of TextBox)("txtEmpProj").Text = "E1"
                r = PostBack(Redrawn(r), "")
                host.Received()
                Try
                    PostBack(r, "btnQEAdd", New NameValueCollection From {{"txtQEEmpProj", "P1"}, {"txtQEActivity", "A1"}})
                Catch ex As HttpUnhandledException ' refused: a button drawn disabled fails the page's event validation
                End Try
                Assert.Equal(ls_Query = "", host.Received().Contains("FROM Activity WHERE ActivityID='A1'"))
            Next
        End Using
    End Sub

    ' Under self-editing only, another employee's entry is locked (pnlMain holds its boxes) and Update refuses it as Save
    ' does; the user's own entry goes on toward its save (its data's schema is asked).
    <Fact>
    Public Sub SelfEditingLocksAndRefusesAnotherEmployeesEntry()
        InSite("005_WebSuite", AddressOf SelfEditing)
    End Sub
    Private Shared Sub SelfEditing()
        Using host As New DataHost
            PageHost.LogIn(host)
            For Each ls_Employee In {"E2", "ADMIN"}
                Dim r = Open("TimeExpense/TC1_AJAX.aspx")
                PageHost.Session("giTE_SelfEditingOnly") = True
                r.Control(Of DropDownList)("cmbViewBy").SelectedIndex = 0 ' the entry loaded in employee view, Update drawn
                For Each ls_Box In ("txtEmpProj=" & ls_Employee & " txtEmpProj2=P1 txtActivity=A1 txtTEID=T1 txtaHours=1 txtTEHours=1 txtTEDate=2024-01-02").Split(" "c)
                    r.Control(Of TextBox)(ls_Box.Split("="c)(0)).Text = ls_Box.Split("="c)(1)
                Next
                r.Control(Of LinkButton)("lnkUpdate").Visible = True
                r.Control(Of LinkButton)("lnkUpdate").Enabled = True
                r = PostBack(Redrawn(r), "")
                Assert.Equal(ls_Employee = "E2", r.Output.Contains("name=""txtTEDescription"" disabled="))
                host.Received()
                Try
                    PostBack(r, "lnkUpdate", New NameValueCollection From {{"txtTEDescription", "changed"}})
                Catch ex As HttpUnhandledException ' the data host gives the save no schema
                End Try
                Assert.Equal(ls_Employee = "ADMIN", host.Received().Contains("FROM EmployeeProjectData"))
            Next
        End Using
    End Sub

    ' Opened with no referrer (typed in, or from a bookmark) the time card is not taken for a drill-out from the
    ' invoice details: it keeps the view it opens on.
    <Fact>
    Public Sub TimeCardOpenedWithoutAReferrerIsNoInvoiceDrillOut()
        InSite("005_WebSuite", AddressOf OpenedWithoutReferrer)
    End Sub
    Private Shared Sub OpenedWithoutReferrer()
        LogIn()
        Dim r = Open("TimeExpense/TC1_AJAX.aspx")
        Assert.False(PageHost.Session("CalledFromInvoiceDetails"))
        Assert.Equal(0, r.Control(Of DropDownList)("cmbViewBy").SelectedIndex)
    End Sub

    ' Update with hours that are no number refuses them with a message; the page still answers.
    <Fact>
    Public Sub UpdateRefusesHoursThatAreNoNumber()
        InSite("005_WebSuite", AddressOf UpdateHoursNoNumber)
    End Sub
    Private Shared Sub UpdateHoursNoNumber()
        Using host As New DataHost
            PageHost.LogIn(host)
            Dim r = Open("TimeExpense/TC1_AJAX.aspx")
            r.Control(Of DropDownList)("cmbViewBy").SelectedIndex = 0 ' an entry loaded in employee view, Update drawn
            For Each ls_Box In "txtEmpProj=ADMIN txtEmpProj2=P1 txtActivity=A1 txtTEID=T1 txtaHours=1 txtTEHours=1 txtTEDate=2024-01-02".Split(" "c)
                r.Control(Of TextBox)(ls_Box.Split("="c)(0)).Text = ls_Box.Split("="c)(1)
            Next
            r.Control(Of LinkButton)("lnkUpdate").Visible = True
            r.Control(Of LinkButton)("lnkUpdate").Enabled = True
            r = PostBack(Redrawn(r), "")
            host.Received()
            r = PostBack(r, "lnkUpdate", New NameValueCollection From {{"txtaHours", "two"}})
            Assert.Contains("Please enter a valid number in the hours field.", r.Output)
            Assert.DoesNotContain("FROM EmployeeProjectData", host.Received())
        End Using
    End Sub

End Class
