Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The banking pages of the web suite (005): budgets, credit card entries, the registers' entry types
' and vendor credits.
Public Class BankingPagesTests

    ' Opened with the data host away, the budget page still lists its blank choices and shows a
    ' zero budget; its tabs show the services fields (hours, rates, activity) or the expense
    ' fields (units, cost, markup, expense).
    <Fact>
    Public Sub BudgetOpensAndItsTabsShowTheirOwnFields()
        Dim context = NewContext("http://127.0.0.1/Budget/Budget.aspx")
        Try
            context.Session("ID") = context.Session.SessionID
            context.Session("NumberFormat") = "0.00"
            Dim page As New WebSuite.Budget()
            DeclareControls(page)
            Run(page, "SetContext", context) ' as the host does before a page runs
            Run(page, "Page_Load", Nothing, EventArgs.Empty)
            Dim c = Function(n As String) CType(Run(page, "get_" & n), WebControls.WebControl)
            Assert.Equal("", CType(c("ddEmpGroupId"), WebControls.DropDownList).Items(0).Value)
            Assert.Equal(FormatCurrency(0, 0), CType(c("txtTotal"), WebControls.TextBox).Text)

            Run(page, "btnExpense_Click", Nothing, EventArgs.Empty)
            Assert.True(c("txtExp").Visible And c("ddXGID").Visible And c("txtUnit").Visible And c("txtCost").Visible And c("txtMU").Visible)
            Assert.False(c("txtact").Visible Or c("ddAGID").Visible Or c("txtHrs").Visible Or c("txtRate").Visible)
            Assert.Equal("New Expense", context.Session("BudgetMode"))

            Run(page, "btnService_Click", Nothing, EventArgs.Empty)
            Assert.True(c("txtact").Visible And c("ddAGID").Visible And c("txtHrs").Visible And c("txtRate").Visible And c("TxtCostRate").Visible)
            Assert.False(c("txtExp").Visible Or c("ddXGID").Visible Or c("txtUnit").Visible Or c("txtMU").Visible)
            Assert.Equal("New Activity", context.Session("BudgetMode"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The budget page opened in the session the log-in leaves (security off: every right) and
    ' posted back by pEventTarget.
    Friend Shared Function BudgetPostedBack(ByVal pEventTarget As String) As Response
        PageHost.LogIn()
        PageHost.Session("NumberFormat") = "0.00"
        Return PageHost.PostBack(Open("Budget/Budget.aspx"), pEventTarget)
    End Function

    ' A user with every right (security off) may add budgets and delete their rows: the first load
    ' sets add new (bit 3) and delete row (4), so New and Create Estimate stay on after a tab, and
    ' a budget row bound later offers its Delete.
    <Fact>
    Public Sub BudgetAddNewAndRowDeleteAreOnWithEveryRight()
        InSite("005_WebSuite", AddressOf BudgetAddAndDelete)
    End Sub
    Private Shared Sub BudgetAddAndDelete()
        Dim r = BudgetPostedBack("btnExpense")
        Assert.True(r.Control(Of LinkButton)("lnkNew").Enabled And r.Control(Of LinkButton)("lnkCreateEst").Enabled)
        Assert.Contains("NewBudget.aspx", r.Control(Of LinkButton)("lnkNew").Attributes("href"))
        Dim lo_Grid = r.Control(Of DataGrid)("GridExpense")
        Dim lo_Rows As New DataTable ' one expense row of the budget, with the columns the grid binds
        For Each ls_Field In lo_Grid.Columns.OfType(Of BoundColumn).Select(Function(c) c.DataField)
            lo_Rows.Columns.Add(ls_Field)
        Next
        lo_Rows.Rows.Add(lo_Rows.NewRow()) : lo_Rows.Rows(0)("BEID") = "BE1"
        lo_Grid.DataSource = lo_Rows
        lo_Grid.DataBind()
        Assert.True(CType(lo_Grid.Items(0).FindControl("imgDeleteButtonExpense"), LinkButton).Enabled)
    End Sub

    ' Prompt panels hold their question, OK and Cancel, and the page renders them only when its code
    ' asks: Exit on a budget whose total was equal to the project's contract amount asks whether to
    ' update the contract amount (its OK updates the project); the credit card page's alert panel,
    ' which its code never shows, keeps its OK hidden; its buttons read OK and Cancel.
    <Fact>
    Public Sub PromptPanelsHoldTheirPromptAndShowItOnlyWhenAsked()
        InSite("005_WebSuite", AddressOf PromptPanels)
    End Sub
    Private Shared Sub PromptPanels()
        Dim r = BudgetPostedBack("")
        Assert.DoesNotContain("BtnOkPnlMsgOnbilled", r.Output)
        PageHost.Session("AllowUpdate_Proj") = True ' as the project page that opens its budget leaves it
        r = PostBack(r, "lnkExit", New NameValueCollection From {{"fbIsBudgetEqToConAmnt", "True"}, {"txtLabTotal", "5"}})
        Assert.Matches("<div id=""pnlContractMessage""[^>]*>\s*<span id=""LblMsgContractMessage"">Total [^<]+</span>\s*<input [^>]*name=""BtnOkPnlMsgOnbilled"" value=""OK""[^>]*/>\s*<input [^>]*name=""BtnCancelPnlMsgOnbilled"" value=""Cancel""[^>]*/>\s*</div>", r.Output)
        Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
        Assert.False(page.FindControl("cmdAlertOk").Visible)
        Assert.Same(page.FindControl("PanelAlert"), page.FindControl("lblAlertTextDesc").Parent)
        Assert.Equal({"OK", "Cancel"}, {"cmdAlertOk", "cmdAlertCancel"}.Select(Function(ls_ID) CType(page.FindControl(ls_ID), Button).Text))
    End Sub

    ' While a new line is entered (Update hidden) the budget's totals are locked: the browser gets
    ' txtMiscAmt disabled (it neither edits nor posts it) and Save writes BudgetMiscAmt as loaded;
    ' with the totals open, the budget's Update writes the amount typed.
    <Fact>
    Public Sub BudgetTotalsAreLockedWhileANewLineIsEntered()
        InSite("005_WebSuite", AddressOf BudgetTotalsLocked)
    End Sub
    Private Shared Sub BudgetTotalsLocked()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("NumberFormat") = "0.00"
            host.Answer("FROM Budget WHERE IsEstimate", "myText", "B1")
            Dim r = Open("Budget/Budget.aspx"), r1 = PostBack(r, "lnkAddNewExpPnlEdit")
            Assert.Matches("name=""txtMiscAmt"" disabled=", r1.Output)
            PostBack(r1, "lnkSave", New NameValueCollection From {{"txtEmp", "E1"}})
            Assert.Contains("BudgetMiscAmt =0,", host.Received())
            Assert.DoesNotMatch("name=""txtMiscAmt"" disabled=", r.Output)
            PostBack(r, "lnkUpdate", New NameValueCollection From {{"txtMiscAmt", "7"}})
            Assert.Contains("BudgetMiscAmt =7,", host.Received())
        End Using
    End Sub

    ' Credit card SQL puts ids inside GUID literals: an id with or without braces gives the bare
    ' GUID, and one that is no GUID gives the empty GUID, so the literal stays well formed.
    <Fact>
    Public Sub CreditCardIdsGoIntoSqlAsBareGuids()
        Dim page = New WebSuite.CreditCard()
        Dim g = Guid.NewGuid()
        Assert.Equal(g.ToString(), Run(page, "fp_SqlGuid", "{" & g.ToString().ToUpper() & "}"))
        Assert.Equal(Guid.Empty.ToString(), Run(page, "fp_SqlGuid", "&nbsp;"))
    End Sub

    ' A bill's discount changed again on a credit card entry updates that bill's discount credit
    ' line, not every discount credit line of the entry.
    <Fact>
    Public Sub CreditCardDiscountUpdateChangesOnlyItsBillsCreditLine()
        InSite("005_WebSuite", AddressOf CreditCardDiscountLine)
    End Sub
    Private Shared Sub CreditCardDiscountLine()
        Using host As New DataHost
            LogIn(host)
            Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
            Dim entry = Guid.NewGuid().ToString(), bill = Guid.NewGuid().ToString()
            CType(page.FindControl("hdnAPTransID"), HiddenField).Value = entry
            host.Received()
            Run(page, "fp_UpdateDiscountCreditEntry", "5", "6000", bill)
            Assert.Matches("Update APTransactionDetails SET CreditAmount=5, CreditAccountID='6000',[^\n]* WHERE ApTransactionID='\{" & entry & "\}' AND VendorBillID='\{" & bill & "\}'", host.Received())
        End Using
    End Sub

    ' A credit card entry with no lines besides its own reads its items with filters that match
    ' nothing, not with a bare parenthesis (whose failure left the items unread).
    <Fact>
    Public Sub CreditCardEntryWithoutOtherLinesReadsItsItemsWithAnEmptyFilter()
        InSite("005_WebSuite", AddressOf CreditCardNoOtherLines)
    End Sub
    Private Shared Sub CreditCardNoOtherLines()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("NumberFormat") = "0.00"
            host.Answer("SELECT Distinct VendorBillID", "VendorBillID") ' no other lines
            Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
            host.Received()
            Run(page, "fp_APReimbTable", Guid.NewGuid().ToString(), 80D)
            Assert.Contains("SELECT APTransactionID FROM APTransactionDetails WHERE TransactionType=20 AND (1=0)", host.Received())
        End Using
    End Sub

    ' A bill of a credit card entry that no payment or discount line counts yet shows its whole
    ' amount as due, and the paid bills grid is bound.
    <Fact>
    Public Sub CreditCardPaidBillWithNoPaymentLinesShowsItsWholeAmountDue()
        InSite("005_WebSuite", AddressOf CreditCardBillUnpaid)
    End Sub
    Private Shared Sub CreditCardBillUnpaid()
        Using host As New DataHost
            LogIn(host)
            Dim bills = PageHost.Table("Ref No,Vendor,Bill Number,Due Date,Type,VendorBillID,ApTransactionID", {"", "V1", "B1", "", "9", Guid.NewGuid().ToString(), ""})
            bills.Columns.Add("Bill Amount", GetType(Double)) : bills.Columns.Add("Pay Amount", GetType(Double))
            bills.Rows(0)("Bill Amount") = 40 : bills.Rows(0)("Pay Amount") = 10
            host.Answer("Max(VendorBill.BillNumber)", bills) ' the sums of its payments are empty
            Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
            Run(page, "fp_FillgridPaidBills", False, Guid.NewGuid().ToString())
            Assert.Equal({"40"}, From r In CType(page.FindControl("gridPaidBills"), GridView).Rows.Cast(Of GridViewRow)() Select r.Cells(6).Text)
        End Using
    End Sub

    ' A transfer opened (as from a register) that is not among the previous transfers loads none:
    ' not the first row, whose detail ids a save would write over the transfer opened.
    <Fact>
    Public Sub TransferOpenedThatIsNotListedLoadsNoOtherTransfer()
        InSite("005_WebSuite", AddressOf TransferNotListed)
    End Sub
    Private Shared Sub TransferNotListed()
        PageHost.LogIn()
        PageHost.Session("DecimalPlacesForAmounts") = 2
        Dim page = PageHost.Built("AccountsPayable/TransferFunds.aspx")
        Dim grid = CType(page.FindControl("grdPrevTransferFunds"), GridView)
        grid.DataSource = PageHost.Table("APTransactionID,TransactionDate,From,To,DebitAmount,TransactionMemo,APTransDetailID,APTransDetailID1",
            {"A1", "1/2/2026", "1000 .  Bank", "1100 .  Savings", "10", "", "D1", "D2"})
        grid.DataBind()
        Run(page, "grdPrevTransferFunds_RowCommand", grid, New GridViewCommandEventArgs(grid, New CommandEventArgs("EditRow", "B1")))
        Assert.Equal({"", "", ""}, {"hdnAPTransDetailID", "hdnAPTransDetailID1", "hdnFromAccount"}.Select(Function(ls_ID) CType(page.FindControl(ls_ID), HiddenField).Value))
    End Sub

    ' The session the log-in leaves for a user with security off, joined to pHost.
    Private Shared Sub LogIn(ByVal pHost As DataHost)
        PageHost.LogIn(pHost)
        PageHost.Session("gs_ProdFlavorFullName") = "Enterprise"
        PageHost.Session("MainSecurity_AccountJournal") = True
        PageHost.Session("MainSecurity_CreditCard") = True
        PageHost.Session("MainSecurity_EnterCredits") = True
        PageHost.Session("AllowRead_CreditCard") = True ' the rights the credit card page's first load sets
        PageHost.Session("AllowAddNew_CreditCard") = True
        PageHost.Session("AllowUpdate_CreditCard") = True
        PageHost.Session("AllowDelete_CreditCard") = True
        PageHost.Session("gs_ClosingDate") = ""
        PageHost.Session("DecimalPlacesForAmounts") = 2
        PageHost.Session("cnGlobalSQLNative") = New Data.SqlClient.SqlConnection()
    End Sub

    ' A page built from its markup and posted back once (a first load reads lists the data host
    ' doesn't hold).
    Private Shared Function OpenPosted(ByVal pUrl As String) As Response
        Return Open(pUrl, New NameValueCollection From {{"__EVENTTARGET", ""}})
    End Function

    ' The registers write an entry's type by name, "_" as spaces, into the Type cell and read it
    ' back to open, record or delete the entry (the account journal's rows here): each code reads
    ' back to itself.
    <Fact>
    Public Sub EveryTransactionTypeTheRegistersShowReadsBackToItself()
        InSite("005_WebSuite", AddressOf RegisterTypes)
    End Sub
    Private Shared Sub RegisterTypes()
        Using host As New DataHost
            LogIn(host)
            Dim r = OpenPosted("AccountsPayable/Registers/AccountJournal.aspx")
            Dim grid = r.Control(Of DataGrid)("gridAcctJournal")
            Dim read = GetType(WebSuite.AccountJournal).GetField("lo_TransactionType", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            For Each code As WebSuite.mdlAP.TransactionType In [Enum].GetValues(GetType(WebSuite.mdlAP.TransactionType))
                Dim rows As New DataTable
                For Each ls_Column In {"Type", "Transaction Memo", "TransactionAmount", "APTransactionID", "CheckID", "IS_CONSOLIDATED_ENTRY", "IsSavedTransaction", "IsVoid", "ParentAccountID", "PartTransaction"}
                    rows.Columns.Add(ls_Column)
                Next
                rows.Rows.Add(CInt(code), "", "1", Guid.NewGuid().ToString(), "", "0", "1", "0", "", "0")
                read.SetValue(r.Page, [Enum].ToObject(GetType(WebSuite.mdlAP.TransactionType), -99))
                grid.DataSource = rows
                grid.DataBind()
                Assert.Equal(code, read.GetValue(r.Page))
            Next
        End Using
    End Sub

    ' New, Next, Previous and the render that follows every request use the bank account box, the
    ' previous entries box, their hidden fields and the check panel of the markup.
    <Fact>
    Public Sub CreditCardNewNextPreviousAndRenderRunOnItsMarkup()
        InSite("005_WebSuite", AddressOf CreditCardButtons)
    End Sub
    Private Shared Sub CreditCardButtons()
        Using host As New DataHost
            LogIn(host)
            Dim a = Guid.NewGuid().ToString(), b = Guid.NewGuid().ToString()
            Dim entries As New DataTable ' the entries Next and Previous step through, as each load lists them
            entries.Columns.Add("ID")
            entries.Rows.Add(a) : entries.Rows.Add(b)
            PageHost.Session("CreditCards") = entries
            Dim accounts As New DataTable
            accounts.Columns.Add("ID")
            accounts.Rows.Add("2100 . Visa | Credit Card")
            PageHost.Session("AccountsPayable_EC") = accounts ' as the first load lists them
            ' Its load stops here at the credit card account check (OleDb): the page's buttons, then its render.
            Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
            Dim find = Function(pID As String) page.FindControl(pID)
            PageHost.Click(page, "lnkNew")
            PageHost.PreRender(page)
            Assert.Equal("2100 . Visa", CType(find("txtBankAccount"), TextBox).Text)
            Assert.Equal("2100", CType(find("hdnPayAcctID"), HiddenField).Value.Trim())
            Assert.Contains("'txtBankAccount','hdnPayAcctID'", CType(find("txtBankAccount"), TextBox).Attributes("onkeyup"))
            PageHost.Click(page, "lnkNext")
            PageHost.Click(page, "lnkNext")
            Assert.Equal(b, CType(find("hdnAPTransID"), HiddenField).Value)
            PageHost.Click(page, "lnkPrevious")
            Assert.Equal(a, CType(find("hdnAPTransID"), HiddenField).Value)
            Assert.Equal("Previous Entries", CType(find("txtPreviousChecks"), TextBox).Text)
        End Using
    End Sub

    ' Each kind of entry the page offers is saved with a code that its list of entries (Next and
    ' Previous, read on every request) reads.
    <Fact>
    Public Sub CreditCardEntriesOfEachKindAreSavedWithACodeItsListReads()
        InSite("005_WebSuite", AddressOf CreditCardKinds)
    End Sub
    Private Shared Sub CreditCardKinds()
        Using host As New DataHost
            LogIn(host)
            Dim kinds = PageHost.Built("AccountsPayable/CreditCard.aspx").FindControl("rdPurchase")
            Assert.NotEmpty(CType(kinds, RadioButtonList).Items)
            For Each kind In CType(kinds, RadioButtonList).Items.Cast(Of ListItem).Select(Function(i) i.Value)
                ' Its load stops at the credit card account check (OleDb): the save on the page as the form posts it.
                Dim page = PageHost.Built("AccountsPayable/CreditCard.aspx")
                CType(page.FindControl("rdPurchase"), RadioButtonList).SelectedValue = kind
                For Each field In {"hdnMode New", "hdnPayAcctID 2100", "hdnPayeeId V1", "hdnPayeeType Vendor"}
                    CType(page.FindControl(field.Split(" "c)(0)), HiddenField).Value = field.Split(" "c)(1)
                Next
                CType(page.FindControl("txtPaymentDate"), TextBox).Text = "1/2/2026"
                CType(page.FindControl("txtAmount"), TextBox).Text = "10"
                host.Received()
                PageHost.Click(page, "lnkSave")
                page.GetType().BaseType.GetMethod("GetAllCreditCardTransactions", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(page, Nothing) ' as the next load lists the entries
                Dim sent = host.Received()
                Assert.Matches("Insert into  APTransactionTable [^\n]* Values \( '\{[0-9a-f-]+\}'," & kind & ",", sent)
                Assert.Matches("FROM APTransactionTable +WHERE [^\n]*TransactionType=" & kind & " ", sent)
            Next
        End Using
    End Sub

    ' A vendor credit saved again updates its AP line by the parent line's code (20): the line by
    ' which the AP account's register shows the credit, and which its edit leaves out of the
    ' credit's account lines. (A new credit's save opens an OleDb connection first, which Mono lacks.)
    <Fact>
    Public Sub VendorCreditSavedAgainUpdatesItsAPLineAsTheParentLine()
        InSite("005_WebSuite", AddressOf VendorCreditSave)
    End Sub
    Private Shared Sub VendorCreditSave()
        Using host As New DataHost
            LogIn(host)
            Dim r = OpenPosted("AccountsPayable/EnterCredits.aspx")
            Dim credit = Guid.NewGuid().ToString()
            host.Received()
            PostBack(r, "lnkSave", New NameValueCollection From {{"hdnMode", "Edit"}, {"hdnAPTransactionID", credit},
                {"txtReference", "C1"}, {"txtDate", "1/2/2026"}, {"txtCreditAmount", "25"}, {"hdnAccountsPayable", "2000"}})
            Assert.Matches("Update APTransactionDetails set DebitAmount=25, DebitAccountID='2000',[^\n]* Where ApTransactionID= '\{" & credit & "\}'  AND TransactionType = 20;", host.Received())
        End Using
    End Sub

    ' A budget line takes the rate of the fee schedule row for its activity: the employee is in
    ' group G1, whose first row (priority 1) is for another activity, and whose row for A1
    ' (priority 2) bills 120.
    <Fact>
    Public Sub BudgetLineTakesTheFeeScheduleRateOfItsEmployeesGroupForItsActivity()
        InSite("005_WebSuite", AddressOf BudgetGroupRate)
    End Sub
    Private Shared Sub BudgetGroupRate()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("NumberFormat") = "0.00"
            host.Answer("FROM Budget WHERE IsEstimate", "myText", "B1")
            host.Answer("FROM FeeSchedule WHERE", PageHost.Table("FSID,myText", {"FS1", "FS1"}))
            host.Answer("from Employee where EmployeeID", PageHost.Table("EmpBillRate,EmpCostRate", {"10", "5"}))
            host.Answer("FROM FeeScheduleDetail where FSID", PageHost.Table("ActivityID,FSBillRate,EmployeeID,EGID,AGID,FSMinHours,FSCostRate,PriorityNumber",
                {"A2", "100", "", "G1", "", "", "50", "1"}, {"A1", "120", "", "G1", "", "", "60", "2"}))
            host.Answer("from EmployeeGroupDetail", "n", "1")
            host.Answer("from ActivityGroupDetail", "n", "0")
            Dim r = PostBack(Open("Budget/Budget.aspx"), "lnkAddNewActPnlEdit")
            r = PostBack(r, "txtact", New NameValueCollection From {{"txtEmp", "E1"}, {"txtact", "A1"}, {"ddSFS", "FS1"}})
            Assert.Equal({"120", "60"}, {r.Control(Of TextBox)("txtRate").Text, r.Control(Of TextBox)("TxtCostRate").Text})
        End Using
    End Sub

    ' A new register entry's number follows the last one: only its last run of digits counts up,
    ' so "2024-4" is followed by "2024-5".
    <Fact>
    Public Sub BankRegisterNumbersTheNextEntryFromTheLastDigitsOnly()
        Assert.Equal("2024-5", Run(New WebSuite.BankRegister(), "fp_GetNewRefNum", "2024-4"))
    End Sub

End Class
