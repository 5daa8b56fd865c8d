Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The ledger pages of the main site (005): what they decide without the data host.
Public Class LedgerPagesTests

    ' A grid with the named bound columns after pFirst, bound to one row of pValues.
    Private Shared Function Grid(ByVal pFirst As DataControlField, ByVal pColumns As String(), ByVal ParamArray pValues() As Object) As GridView
        Dim lo_Grid As New GridView With {.AutoGenerateColumns = False}
        Dim lo_Table As New DataTable
        If pFirst IsNot Nothing Then lo_Grid.Columns.Add(pFirst)
        For Each c In pColumns
            lo_Grid.Columns.Add(New BoundField With {.HeaderText = c, .DataField = c})
            lo_Table.Columns.Add(c)
        Next
        lo_Table.Rows.Add(pValues)
        lo_Grid.DataSource = lo_Table
        lo_Grid.DataBind()
        Return lo_Grid
    End Function

    Private Class ClearBox
        Implements ITemplate
        Public Sub InstantiateIn(ByVal pContainer As Control) Implements ITemplate.InstantiateIn
            pContainer.Controls.Add(New CheckBox With {.ID = "chkSelected"})
        End Sub
    End Class

    ' A credit-type account (a card) that began at 400.00 with a finance charge of 10.00, 100.00 of
    ' payments cleared, a statement ending at 460.00 and one charge of 150.00 not yet cleared.
    Private Class ReconciliationPage
        Inherits WebSuite.AccountReconciliation
        Public Sub New()
            gridCredits = Grid(New TemplateField With {.HeaderText = "Clear", .ItemTemplate = New ClearBox}, {"Amount", "ReconID", "LastUpdated", "LastUpdatedBy"}, "150.00", "", "", "")
            lblBeginningBalanceValue = New Label With {.Text = "400.00"}
            lblServChg = New Label With {.Text = "10.00"}
            lblIntEarned = New Label With {.Text = "0.00"}
            lblCreditsTotal = New Label With {.Text = "$0.00"}
            lblDebitsTotal = New Label With {.Text = "$100.00"}
            lblEndingBalance = New Label With {.Text = "460.00"}
            lblClearedBalance = New Label
            lblDifference = New Label
        End Sub
        Public Function Tick(ByVal pChecked As Boolean) As String
            Dim lo_Box = CType(gridCredits.Rows(0).FindControl("chkSelected"), CheckBox)
            lo_Box.Checked = pChecked
            NewContext("http://127.0.0.1/AccountsPayable/AccountReconciliation.aspx")
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US") ' as web.config sets it
            Try
                gridCredits_SelectedIndexChanged(lo_Box, EventArgs.Empty)
            Finally
                HttpContext.Current = Nothing
            End Try
            Return lblCreditsTotal.Text & " " & lblClearedBalance.Text & " " & lblDifference.Text & " " & lblDifference.ForeColor.Name
        End Function
        ' The grid's header box (Clear all) set to pChecked.
        Public Function TickAll(ByVal pChecked As Boolean) As String
            NewContext("http://127.0.0.1/AccountsPayable/AccountReconciliation.aspx")
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Try
                chkSelectHeaderCredits_CheckedChanged(New CheckBox With {.Checked = pChecked}, EventArgs.Empty)
            Finally
                HttpContext.Current = Nothing
            End Try
            Return lblCreditsTotal.Text & " " & lblClearedBalance.Text & " " & lblDifference.Text & " " & lblDifference.ForeColor.Name
        End Function
    End Class

    <Fact>
    Public Sub TickingATransactionClearsItAndTheDifferenceToTheStatementFollows()
        Dim lo_Page As New ReconciliationPage
        Assert.Equal("$150.00 $460.00 $0.00 Black", lo_Page.Tick(True))
        Assert.Equal("$0.00 $310.00 $150.00 Red", lo_Page.Tick(False))
    End Sub

    ' The header box clears every row once: a row already ticked (or already unticked) is not counted again.
    <Fact>
    Public Sub TickingAllCountsEachTransactionOnce()
        Dim lo_Page As New ReconciliationPage
        lo_Page.Tick(True)
        Assert.Equal("$150.00 $460.00 $0.00 Black", lo_Page.TickAll(True))
        Assert.Equal("$0.00 $310.00 $150.00 Red", lo_Page.TickAll(False))
        Assert.Equal("$0.00 $310.00 $150.00 Red", lo_Page.TickAll(False))
    End Sub

    ' Posts pQuery back to pPage in a logged-in session allowed the registers; returns where the
    ' response sends the user.
    Private Shared Function PostBack(ByVal pPage As Page, ByVal pQuery As String, ByVal ParamArray pControls() As Control) As String
        Dim lo_Form As New HtmlControls.HtmlForm With {.ID = "form1"}
        For Each c In pControls
            lo_Form.Controls.Add(c)
        Next
        pPage.Controls.Add(lo_Form)
        pPage.EnableEventValidation = False
        Dim lo_Context = NewContext("http://127.0.0.1/AccountsPayable/Registers/Register.aspx?" & pQuery)
        lo_Context.Session("ID") = lo_Context.Session.SessionID
        lo_Context.Session("Mode") = "USER"
        lo_Context.Session("MainSecurity_AccountPayable") = True
        Try
            pPage.ProcessRequest(lo_Context)
        Finally
            HttpContext.Current = Nothing
        End Try
        Return lo_Context.Response.RedirectLocation
    End Function

    ' The register dialog with an account of type pType chosen (the choice's fields split by
    ' Chr(254)), its OK clicked.
    Private Class OtherRegisterPage
        Inherits WebSuite.OtherRegister
        Public Function OK(ByVal pType As String) As String
            hdnSelParams = New HiddenField With {.ID = "hdnSelParams"}
            hdnOKPressed = New HiddenField With {.ID = "hdnOKPressed"}
            lnkOKDialog = New LinkButton With {.ID = "lnkOKDialog"}
            txtDecPlaces = New HiddenField : currentDateString = New HiddenField
            txtSelectAccount = New TextBox : imgListAccountID = New Image : lnkHelpDialog = New LinkButton
            Return PostBack(Me, "__EVENTTARGET=lnkOKDialog&__EVENTARGUMENT=&hdnSelParams=" & Uri.EscapeDataString("1010 . Cash | " & pType & Chr(254) & "1010" & Chr(254) & pType),
                            hdnSelParams, hdnOKPressed, lnkOKDialog) & " " & hdnOKPressed.Value
        End Function
    End Class

    <Fact>
    Public Sub OtherRegisterOpensTheRegisterOfTheChosenAccountsType()
        Assert.EndsWith("/BankRegister.aspx?acctID=1010 true", New OtherRegisterPage().OK("Bank"))
        Assert.EndsWith("/AccountJournal.aspx?acctID=1010&acctType=Credit Card true", New OtherRegisterPage().OK("Credit Card"))
        Assert.Equal(" false", New OtherRegisterPage().OK("Income"))
    End Sub

    ' The register list with one account of type pType, its row clicked.
    Private Class UseRegisterPage
        Inherits WebSuite.UseRegister
        Public Function Pick(ByVal pType As String) As String
            gridUseRegister = Grid(New CommandField With {.ShowSelectButton = True}, {"AccountID", "AccountName", "AccountTypeName"}, "1200", "Receivables", pType)
            gridUseRegister.ID = "gridUseRegister"
            Return PostBack(Me, "__EVENTTARGET=gridUseRegister&__EVENTARGUMENT=Select%240", gridUseRegister)
        End Function
    End Class

    <Fact>
    Public Sub UseRegisterOpensTheSelectedAccountsRegister()
        Assert.EndsWith("/AccountReceivableRegister.aspx?acctID=1200", New UseRegisterPage().Pick("Accounts Receivable"))
        Assert.EndsWith("/AccountPayableRegister.aspx?acctID=1200", New UseRegisterPage().Pick("Accounts Payable"))
        ' The AR register answers beside the register list: a request there builds ARRegister from its markup.
        InSite("005_WebSuite", AddressOf OpenARRegister)
    End Sub
    Private Shared Sub OpenARRegister()
        Assert.True(GetType(WebSuite.ARRegister).IsAssignableFrom(Compilation.BuildManager.GetCompiledType("/AccountsPayable/Registers/AccountReceivableRegister.aspx")))
    End Sub

    ' Opened from a split entry (mdlAP's gf_OpenJournal), the AR register takes the account it is
    ' given.
    <Fact>
    Public Sub ARRegisterFromASplitEntryTakesItsAccount()
        InSite("005_WebSuite", AddressOf ARRegisterFromSplit)
    End Sub
    Private Shared Sub ARRegisterFromSplit()
        PageHost.LogIn()
        PageHost.Session("gs_ProdFlavorFullName") = "Enterprise"
        Dim lo_Page = PageHost.Built("AccountsPayable/Registers/AccountReceivableRegister.aspx?splitOperation=true&pAccountID=1200&apTransID=" & Guid.NewGuid().ToString())
        Run(lo_Page, "Page_Load", Nothing, EventArgs.Empty)
        Assert.Equal("1200", CType(GetType(Control).GetProperty("ViewState", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(lo_Page), StateBag)("AccountID"))
    End Sub

    ' The budget page sets its rights from the user's security on its first load (security off: all
    ' granted), so its Submit goes on to the submit form.
    <Fact>
    Public Sub BudgetSubmitsWithTheRightToSubmit()
        InSite("005_WebSuite", AddressOf BudgetSubmit)
    End Sub
    Private Shared Sub BudgetSubmit()
        Assert.Contains("SubmitForm.aspx?budgetID=", BankingPagesTests.BudgetPostedBack("lnkSubmit").RedirectLocation)
    End Sub

    ' The reconciliation's question (conformationPanel) is not on the page until Reconcile Now finds a difference:
    ' then it asks, the text and its three buttons in the panel; Return answers it and it goes.
    <Fact>
    Public Sub ReconciliationAsksInItsPanelOnlyWhenThereIsADifference()
        InSite("005_WebSuite", AddressOf ReconciliationAsks)
    End Sub
    Private Shared Sub ReconciliationAsks()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_AccountReconciliation") = True
            PageHost.Session("gs_ClosingDate") = "1/1/2000"
            Dim r = Open("AccountsPayable/AccountReconciliation.aspx")
            Assert.DoesNotContain("btnYes", r.Output)
            r.Control(Of Label)("lblDifference").Text = "5.00"
            Redrawn(r)
            r = PageHost.PostBack(r, "lnkReconcileNow", New Specialized.NameValueCollection From {{"txtInterestEarned", "0"}, {"txtFinanceCharge", "0"}, {"txtServiceCharge", "0"}})
            Assert.Matches("<div id=""conformationPanel"">\s*<span id=""lblconformationCapVal""></span>\s*<span id=""lblconformationTextVal"">There is a discrepancy of \$5.00[^<]*</span>\s*" &
                           "<input [^>]*value=""Return""[^>]*/>\s*<input [^>]*value=""Save Draft""[^>]*/>\s*<input [^>]*value=""Auto Adjust""[^>]*/>\s*</div>", r.Output)
            Dim ls_Answered = PageHost.PostBack(r, "", New Specialized.NameValueCollection From {{"btnYes", "Return"}}).Output
            Assert.True(ls_Answered.Contains("lnkReconcileNow") AndAlso Not ls_Answered.Contains("btnYes"))
        End Using
    End Sub

    ' A card's reconciliation with a finance charge of 10.00 and no difference, Reconcile Now clicked: its row keeps
    ' the finance charge as typed (the summary's label shows it negated), so a draft opened again shows it as it was.
    <Fact>
    Public Sub ReconciliationKeepsTheFinanceChargeAsTyped()
        InSite("005_WebSuite", AddressOf ReconciliationFinanceCharge)
    End Sub
    Private Shared Sub ReconciliationFinanceCharge()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_AccountReconciliation") = True
            PageHost.Session("gs_ClosingDate") = "1/1/2000"
            PageHost.Session("fsCurrentReconAccountID") = "2100"
            Dim r = Open("AccountsPayable/AccountReconciliation.aspx")
            For Each ls_Label In {"lblDifference", "lblBeginningBalanceValue", "lblDebitsTotal", "lblCreditsTotal", "lblIntEarned"}
                r.Control(Of Label)(ls_Label).Text = "0.00"
            Next
            r.Control(Of Label)("lblServChg").Text = "-$10.00"
            r.Control(Of Label)("lblEndingBalance").Text = "$10.00"
            Redrawn(r)
            host.Received()
            PageHost.PostBack(r, "lnkReconcileNow", New Specialized.NameValueCollection From {{"txtStatementDate", "3/31/2024"}, {"hdnFinanceChargeAccountID", "6100"},
                {"txtInterestEarned", "0"}, {"txtFinanceCharge", "$10.00"}, {"txtServiceCharge", "0"}})
            Assert.Matches("INSERT INTO Reconciliation .*'6100',10,0\)", host.Received())
        End Using
    End Sub

    ' An Accounts Receivable account takes no opening balance: chosen in the tree, its boxes (pnlOpeningBalance) are
    ' not drawn and a balance posted for it is refused; a bank account's are drawn and take the balance typed. (Update
    ' itself is not drawn under Mono: the edit mode stops at its sub-account list's OleDb adapter.)
    <Fact>
    Public Sub OpeningBalanceOnlyForTypesThatTakeOne()
        InSite("005_WebSuite", AddressOf OpeningBalance)
    End Sub
    Private Shared Sub OpeningBalance()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_CHARTOFACCOUNTS") = True
            host.Answer("ParentAccountID IS NULL", Table("AccountID,TText,IsInactive,childnodecount", {"1010", "1010 ( Bank )", "0", "0"}, {"1200", "1200 ( Receivables )", "0", "0"}))
            For Each ls_Account In {"1010", "1200"}
                host.Answer("AccountID = '" & ls_Account & "'", Table("AccountID,AccountTypeID,AccountName,ParentAccountID,AccountDesc,OpenBalance,IsInActive,OpenBalanceDate,CardNumber,IsSystemType,TaxLine",
                    {ls_Account, If(ls_Account = "1010", "2", "1"), "A", DBNull.Value, "", "0", "False", DBNull.Value, "", "0", ""}))
            Next
            Dim r = Open("ChartofAccounts/ChartofAccounts.aspx")
            r.Control(Of DropDownList)("DDAcctype").Items.AddRange({New ListItem("Accounts Receivable", "1"), New ListItem("Bank", "2")})
            Redrawn(r)
            Dim lo_Typed = Function(pNode As String) PageHost.PostBack(PageHost.PostBack(r, "TreeView1", New Specialized.NameValueCollection From {{"__EVENTARGUMENT", "sel|" & pNode}}),
                "", New Specialized.NameValueCollection From {{"txtaccBlnc", "500"}}).Control(Of TextBox)("txtaccBlnc").Text
            Assert.Equal("500", lo_Typed("0"))
            Assert.DoesNotContain("txtBalanceDate", PageHost.PostBack(r, "TreeView1", New Specialized.NameValueCollection From {{"__EVENTARGUMENT", "sel|1"}}).Output)
            Assert.Contains("Invalid postback", Assert.ThrowsAny(Of Exception)(Function() lo_Typed("1")).ToString())
        End Using
    End Sub

    ' An account with transactions is not deleted: Delete asks whether to merge it instead, and Delete clicked again
    ' (the question not answered) asks no more and still deletes nothing.
    <Fact>
    Public Sub AccountWithTransactionsIsNotDeleted()
        InSite("005_WebSuite", AddressOf AccountNotDeleted)
    End Sub
    Private Shared Sub AccountNotDeleted()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_CHARTOFACCOUNTS") = True
            PageHost.Session("gs_ClosingDate") = "1/1/2000"
            host.Answer("ParentAccountID IS NULL", Table("AccountID,TText,IsInactive,childnodecount", {"1010", "1010 ( Bank )", "0", "0"}))
            host.Answer("SELECT IsSystemType", "IsSystemType", "0")
            host.Answer("COUNT(ParentAccountID)", "Count", "0")
            host.Answer("SUM(RecordNo)", "RecordNo", "3")
            Dim r = PageHost.PostBack(Open("ChartofAccounts/ChartofAccounts.aspx"), "TreeView1", New Specialized.NameValueCollection From {{"__EVENTARGUMENT", "sel|0"}})
            r = PageHost.PostBack(r, "lnkDelete")
            Assert.Contains("cannot be deleted as it has some transaction(s)", r.Output)
            PageHost.PostBack(r, "lnkDelete")
            Assert.DoesNotContain("DELETE FROM AccountList", host.Received())
        End Using
    End Sub

End Class
