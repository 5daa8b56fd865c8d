Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The expense log (TimeExpense/EL1.aspx) and the allocations page (AllocateHrsUnits/AllocateHrsUnits.aspx),
' with the controls their markup declares, run in a logged-in session whose data host is away.
Public Class ExpensePagesTests

    Private Shared Function LoggedIn(ByVal pUrl As String) As HttpContext
        Dim context = NewContext(pUrl)
        context.Session("ID") = context.Session.SessionID
        context.Session("gs_UserID") = "SUPERVISOR"
        context.Session("gs_DataProvider") = "SQL"
        context.Session("gs_Employee_CusLabels_0") = "Staff"
        context.Session("gs_Project_CusLabels_0") = "Job"
        context.Session("UserLocaleTodayDate") = Today.ToShortDateString
        Return context
    End Function

    <Fact>
    Public Sub ExpenseLogOpensWithTheUsersSecuritySettingsAndLabels()
        InSite("005_WebSuite", AddressOf ExpenseLogOpens)
    End Sub
    Private Shared Sub ExpenseLogOpens()
        Using ExpenseLogIn()
            Dim r = Open("TimeExpense/EL1.aspx")
            Assert.True(PageHost.Session("giELAllowUpdate"))
            Assert.Equal("ORDER BY ELDate ", PageHost.Session("EL_OrderByEL"))
            Assert.Equal("TimeExpense/EL1.aspx", PageHost.Session("ReturnURL"))
            Assert.Equal("Job ID", r.Control(Of DataGrid)("gridEL").Columns(4).HeaderText)
            Assert.Equal("Staff:", r.Control(Of Label)("lblEmpProj").Text)
            Assert.True(r.Control(Of DropDownList)("ddRows").Items.Count > 0)
            Assert.False(r.Control(Of DataGrid)("gridEL").Visible) ' no employee chosen yet: the message instead of the list
        End Using
    End Sub

    ' The log opened and refreshed on an employee prints that employee's records; a log turned to the
    ' project view (in another window, before) and refreshed on a project prints that project's.
    <Fact>
    Public Sub ExpenseLogPrintsTheViewItLists()
        InSite("005_WebSuite", AddressOf ExpenseLogPrint)
    End Sub
    Private Shared Sub ExpenseLogPrint()
        Using ExpenseLogIn()
            Dim lo_ProjectView = PostBack(Open("TimeExpense/EL1.aspx"), "cmbViewBy", New Collections.Specialized.NameValueCollection From {{"cmbViewBy", "Project"}})
            For Each lo_View In {(Log:=Open("TimeExpense/EL1.aspx"), ID:="E1", Label:="Staff"), (Log:=lo_ProjectView, ID:="P1", Label:="Job")}
                PostBack(lo_View.Log, "lnkRefresh", New Collections.Specialized.NameValueCollection From {{"txtEmpProj", lo_View.ID}})
                For Each ls_Print In {"wbfrmPrintEL", "wbfrmPrintEL2"}
                    Assert.Equal(lo_View.Label & " Expense Records", Open("TimeExpense/" & ls_Print & ".aspx?Source=EL1").Control(Of Label)("lblReportTitle").Text)
                Next
            Next
        End Using
    End Sub

    Private Class AllocationPage
        Inherits WebSuite.AllocateHrsUnits.Project_AllocateHrsUnits
        Public Sub New()
            DeclareControls(Me, GetType(WebSuite.AllocateHrsUnits.Project_AllocateHrsUnits))
            ddPriority.Items.Add("") : ddPriority.Items.Add("100")
        End Sub
        ' An allocation chosen in the list, in update mode, then New clicked.
        Public Function NewAfterChoosing() As Object()
            txtActivity.Text = "Design" : txtStartDate.Text = "1/5/2026" : txtDelay.Text = "2" : txtAllocateMemo.Text = "memo"
            lineid.Value = Guid.NewGuid.ToString : ddPriority.SelectedIndex = 1
            lnkSave.Visible = False : lnkUpdate.Visible = True : lnkUpdate.Enabled = True : lnkDelete.Enabled = True
            lnkNew_Click(Nothing, EventArgs.Empty)
            Return {txtActivity.Text & txtStartDate.Text & txtDelay.Text & txtAllocateMemo.Text & lineid.Value, ddPriority.SelectedIndex, lnkSave.Visible AndAlso lnkSave.Enabled, lnkUpdate.Visible, lnkDelete.Enabled}
        End Function
    End Class

    <Fact>
    Public Sub NewAllocationClearsTheChosenOneAndOffersSave()
        LoggedIn("http://127.0.0.1/AllocateHrsUnits/AllocateHrsUnits.aspx")
        Try
            Assert.Equal(New Object() {"", 0, True, False, False}, New AllocationPage().NewAfterChoosing())
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The allocations' "active projects only" (fp_FillDataTable) asks the project lists for active and pending projects.
    <Fact>
    Public Sub ActiveProjectsOnlyListsPendingProjectsToo()
        Dim context = LoggedIn("http://127.0.0.1/AllocateHrsUnits/AllocateHrsUnits.aspx")
        context.Session("cnGlobalSQLNative") = New SqlClient.SqlConnection() ' the data host away
        Try
            Dim lo_Lists As New WebSuite.AJAXEngine.GetDataTables(Nothing, WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
            lo_Lists.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            lo_Lists.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.ActiveAndPending, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999, True)
            Dim ls_SQL = CStr(GetType(WebSuite.AJAXEngine.GetDataTables).GetField("_ssql", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(lo_Lists))
            Assert.Contains("(ProjectStatus = 'Active' OR ProjectStatus = 'Pending')", ls_SQL)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The expense log's session as the log-in leaves it, with a data host, its labels and today.
    Private Shared Function ExpenseLogIn() As DataHost
        Dim host As New DataHost
        PageHost.LogIn(host)
        PageHost.Session("gs_Employee_CusLabels_0") = "Staff"
        PageHost.Session("gs_Project_CusLabels_0") = "Job"
        PageHost.Session("UserLocaleTodayDate") = Today.ToShortDateString
        Return host
    End Function

    ' A custom period left empty lists the employee's entries from 1970 to 2099.
    <Fact>
    Public Sub ExpenseLogEmptyCustomPeriodEndsIn2099()
        InSite("005_WebSuite", AddressOf EmptyCustomPeriod)
    End Sub
    Private Shared Sub EmptyCustomPeriod()
        Using host = ExpenseLogIn()
            PostBack(Open("TimeExpense/EL1.aspx"), "lnkRefresh", New Collections.Specialized.NameValueCollection From {{"txtEmpProj", "E1"}, {"cmbPeriod", "Custom"}, {"txtDateFromEL", ""}, {"txtDateToEL", ""}})
            Assert.Contains("ELDate BETWEEN '" & WebSuite.mdlGProc.MakeUSDATE(#1/1/1970#, False) & "' AND '" & WebSuite.mdlGProc.MakeUSDATE(#1/1/2099#, False) & "'", CStr(PageHost.Session("EL_Where")))
        End Using
    End Sub

    ' A user who sees only the entries of the projects he manages (and his own) gets the list's count and
    ' totals of those entries only.
    <Fact>
    Public Sub ExpenseLogCountAndTotalsKeepTheProjectManagerFilter()
        InSite("005_WebSuite", AddressOf ProjectManagerTotals)
    End Sub
    Private Shared Sub ProjectManagerTotals()
        Using host = ExpenseLogIn()
            Dim r = Open("TimeExpense/EL1.aspx")
            PageHost.Session("gi_ELAllow_RUD_ProjMgrOnly") = True ' as the user's security sets it with security on
            host.Received()
            PostBack(r, "lnkRefresh", New Collections.Specialized.NameValueCollection From {{"txtEmpProj", "E1"}, {"chkShowTotals", "on"}})
            Dim lo_Sums = host.Received().Split(CChar(vbLf)).Where(Function(q) q.StartsWith("SELECT COUNT(") OrElse q.StartsWith("SELECT SUM(")).ToList()
            Assert.True(lo_Sums.Count > 1)
            Assert.All(lo_Sums, Sub(q) Assert.Contains("OR Project.EmployeeID='ADMIN')", q))
        End Using
    End Sub

    ' An entry whose billable field is empty (NULL) opens from the log's list, not ticked billable.
    <Fact>
    Public Sub ExpenseEntryWithEmptyBillableOpens()
        InSite("005_WebSuite", AddressOf EmptyBillableOpens)
    End Sub
    Private Shared Sub EmptyBillableOpens()
        Using host = ExpenseLogIn()
            Dim r = Open("TimeExpense/EL1.aspx")
            Dim lo_Rows = Table(String.Join(",", r.Control(Of DataGrid)("gridEL").Columns.OfType(Of BoundColumn).Select(Function(c) c.DataField).Concat({"TransactionID", "HasLinkedFiles"})))
            lo_Rows.Rows.Add(Guid.NewGuid.ToString, Today.ToShortDateString, "P1", "E1", "X1")
            host.Answer("FROM (((ExpenseLog", lo_Rows)
            r = PostBack(r, "lnkRefresh", New Collections.Specialized.NameValueCollection From {{"txtEmpProj", "E1"}})
            host.Answer("WHERE ExpenseLog.ELID=", Table("ProjectName,ProjectID,EmployeeID,ExpID,ELDescription,ELUnits,ELCost,ELMarkup,ELCostForeign,ELChgAmt,ELTax1,ELTax2,ELTax3,PurchaseTaxRate,ELDate," &
                "ELBillable,DatePaid,ELMemo,ELPosted,Reimbursable,ELPaid,ELFlag1,ELFlag2,ELFlag3,ApprovalStatus,ELBilled,Classification,IncomeAccountID,ExpenseAccountID,ClassID,Other1,Other2,Other3,Other4,Other5,Other6,ELXtra,ShowMemoOnInvoice,ShowMemoOnJournal,CurrencyID,CurrencyMultiplier,TransactionID",
                {"Job one", "P1", "E1", "X1", "Taxi", "1", "10", "0", "10", "10", "0", "0", "0", "0", Today.ToShortDateString}))
            r = PostBack(r, Text.RegularExpressions.Regex.Match(r.Output, "__doPostBack\((?:'|&#39;)([^'&]*imgEdit)").Groups(1).Value)
            Assert.Equal("X1", r.Control(Of TextBox)("txtExpense").Text)
            Assert.False(r.Control(Of CheckBox)("chkBillable").Checked)
        End Using
    End Sub

    ' The log submits its ticked entry though a time card and a reviewer submit were left without OK or
    ' Cancel: its submit form takes the log's entries and goes back to the log.
    <Fact>
    Public Sub ExpenseLogSubmitsItsTickedEntryAfterUnfinishedSubmits()
        InSite("005_WebSuite", AddressOf ExpenseLogSubmit)
    End Sub
    Private Shared Sub ExpenseLogSubmit()
        Using host = ExpenseLogIn()
            PageHost.Session("AJAX") = True ' as the time card's and the reviewer's submits leave them
            PageHost.Session("TEReviewer") = True
            PageHost.Session("gi_ELShowSubmitoptionswhensubmitingExpense") = True
            Dim r = Open("TimeExpense/EL1.aspx")
            Dim lo_Rows As New DataTable ' an entry of E1's today
            For Each ls_Field In r.Control(Of DataGrid)("gridEL").Columns.OfType(Of BoundColumn).Select(Function(c) c.DataField).Concat({"TransactionID", "HasLinkedFiles"})
                lo_Rows.Columns.Add(ls_Field)
            Next
            lo_Rows.Rows.Add("X1", Today.ToShortDateString, "P1", "E1")
            host.Answer("FROM (((ExpenseLog", lo_Rows)
            r = PostBack(r, "lnkRefresh", New Collections.Specialized.NameValueCollection From {{"txtEmpProj", "E1"}})
            Dim ls_Tick = Text.RegularExpressions.Regex.Match(r.Output, "name=""([^""]*chkSelected)""").Groups(1).Value
            r = PostBack(r, "lnkSubmit", New Collections.Specialized.NameValueCollection From {{ls_Tick, "on"}})
            Assert.EndsWith("SubmitForm.aspx", r.RedirectLocation)
            Assert.Equal({"X1"}, CType(PageHost.Session("SubmitELIDs"), String()))
            Assert.False(PageHost.Session("TEReviewer")) ' the submit takes the log's entries (EL_Where)
            Assert.EndsWith("EL1.aspx", PostBack(Open("TimeExpense/SubmitForm.aspx"), "lnkCancel").RedirectLocation)
        End Using
    End Sub

    ' A budget forwarded to another approver (status 3) is left as it is by an un-submit, which only
    ' takes back a submitted budget; the form still goes back to the budgets.
    <Fact>
    Public Sub UnsubmitLeavesAForwardedBudgetAsItIs()
        InSite("005_WebSuite", AddressOf UnsubmitForwardedBudget)
    End Sub
    Private Shared Sub UnsubmitForwardedBudget()
        Using host = ExpenseLogIn()
            PageHost.Session("FROM_BUDGET") = True
            Dim r = Open("TimeExpense/SubmitForm.aspx?budgetID=B1&employeeID=E1&ApprovalStatus=3&ApprovedBy=M1")
            Dim ls_Group = Text.RegularExpressions.Regex.Match(r.Output, "<input[^>]*id=""rbUnSubmit""[^>]*>").Value
            ls_Group = Text.RegularExpressions.Regex.Match(ls_Group, "name=""([^""]*)""").Groups(1).Value
            host.Received()
            r = PostBack(r, "lnkOK", New Collections.Specialized.NameValueCollection From {{ls_Group, "rbUnSubmit"}})
            Assert.EndsWith("Budget.aspx", r.RedirectLocation)
            Assert.DoesNotContain("Update Budget", host.Received())
        End Using
    End Sub

    ' The allocations' calendar by project shows each project with its own allocations under it:
    ' the project's row holds its ID and its nested grid the project's lines.
    <Fact>
    Public Sub AllocationsCalendarByProjectShowsEachProjectWithItsLines()
        InSite("005_WebSuite", AddressOf CalendarByProject)
    End Sub
    Private Shared Sub CalendarByProject()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gs_Project_CusLabels_0") = "Job"
            PageHost.Session("Allocate_AllowViewAllProjects") = True
            Dim ls_Weeks = String.Join(",", Enumerable.Range(1, 10).Select(Function(i) "WEEK" & i))
            host.Answer("ProjectName AS EmpTitle", PageHost.Table("ID,EmpTitle,EmpName,StandardHours,Actual Hours,IsItemGroup,IsEmployeeGroup,SchHours," & ls_Weeks,
                                                                  {"P1", "Bridge", "", "0", "8", "0", "0", "8", "8", "0", "0", "0", "0", "0", "0", "0", "0", "0"}))
            host.Answer("ProjectID AS EID", PageHost.Table("EmployeeID,Name,EID,ProjectID,ID,EmployeeTitle,Actual Hours,IsItemGroup,IsEmployeeGroup,SchHours," & ls_Weeks,
                                                           {"E1", "Ann Lee", "P1", "P1", "A1", "Design", "8", "0", "0", "8", "8", "0", "0", "0", "0", "0", "0", "0", "0", "0"}))
            Dim lo_Page = PageHost.Built("AllocateHrsUnits/AllocateHrsUnits.aspx")
            CType(lo_Page.FindControl("ddViewByCalView"), DropDownList).Items.Add("Job, Hours")
            CType(lo_Page.FindControl("ddMode"), DropDownList).Items.Add("Start Week View")
            CType(lo_Page.FindControl("txtPeriodIncluding"), TextBox).Text = "1/5/2026"
            Run(lo_Page, "fp_fillCalViewByProject")
            Dim lo_Rows = CType(lo_Page.FindControl("gridCalview"), GridView).Rows
            Assert.Equal("P1", lo_Rows(0).Cells(1).Text)
            Assert.Equal("Design", CType(lo_Rows(0).FindControl("gridChildCalview"), GridView).Rows(0).Cells(3).Text)
        End Using
    End Sub

End Class
