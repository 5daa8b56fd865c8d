Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The accounts payable check pages of 005 (issue 12): write checks, print checks, pay bills, AP register.
Public Class CheckPagesTests

    ' The Add link of a write checks item row: the row's amount is quantity times cost, rounded half away
    ' from zero, and a new row is added.
    <Fact>
    Public Sub WriteChecksItemLineAmountIsQuantityTimesCostRoundedHalfAwayAndANewLineIsAdded()
        InSite("005_WebSuite", AddressOf ItemLineAdded)
    End Sub
    Private Shared Sub ItemLineAdded()
        PageHost.LogIn()
        PageHost.Session("DecimalPlacesForAmounts") = 2
        Dim items As New DataTable
        For Each c In {"ItemID", "ItemDescription", "ProjectID", "Account", "CLassID", "ItemType", "Mode"}
            items.Columns.Add(c)
        Next
        items.Columns.Add("ItemQuantity", GetType(Decimal)) : items.Columns.Add("ItemCost", GetType(Decimal)) : items.Columns.Add("ItemAmount", GetType(Decimal))
        items.Columns.Add("ItemBillable", GetType(Boolean)) : items.Columns.Add("ItemRecordID", GetType(Guid))
        items.Rows.Add("EXP", "", "", "", DBNull.Value, "Expense", "Edit", 0, 0, 0, False, Guid.NewGuid)
        Dim lo_Page = PageHost.Built("AccountsPayable/WriteChecks.aspx")
        Dim lo_Grid = CType(lo_Page.FindControl("gridItems"), GridView)
        lo_Grid.DataSource = items
        lo_Grid.DataBind()
        CType(Run(lo_Page, "get_ViewState"), StateBag)("fdt_ItemsSource") = items
        CType(lo_Grid.Rows(0).FindControl("txtQuantity"), TextBox).Text = "3"
        CType(lo_Grid.Rows(0).FindControl("txtCost"), TextBox).Text = "2.675"
        Dim lo_Add = CType(lo_Grid.Rows(0).FindControl("lnkNewItem"), LinkButton)
        Run(lo_Add, "OnCommand", New CommandEventArgs(lo_Add.CommandName, lo_Add.CommandArgument))
        Assert.Equal(8.03D, items.Rows(0)("ItemAmount"))
        Assert.Equal(2, items.Rows.Count)
        Assert.Equal("Add", items.Rows(1)("Mode"))
        Assert.Equal(2, lo_Grid.Rows.Count)
    End Sub

    ' Ticking checks numbers the ticked ones on from the first number.
    <Fact>
    Public Sub PrintChecksNumbersTheSelectedChecksOnFromTheFirstNumber()
        InSite("005_WebSuite", AddressOf ChecksNumbered)
    End Sub
    Private Shared Sub ChecksNumbered()
        PageHost.LogIn()
        Dim checks = ChecksToPrint(0)
        Dim lo_Page = PageHost.Built("AccountsPayable/PrintChecks.aspx")
        Dim lo_Grid = CType(lo_Page.FindControl("gridChecks"), GridView)
        lo_Grid.DataSource = checks
        lo_Grid.DataBind()
        CType(Run(lo_Page, "get_ViewState"), StateBag)("CheckDetails") = checks
        CType(lo_Page.FindControl("txtCheckNumber"), TextBox).Text = "1001"
        For Each i In {0, 2}
            CType(lo_Grid.Rows(i).FindControl("chkSelected"), CheckBox).Checked = True
        Next
        Run(lo_Grid.Rows(2).FindControl("chkSelected"), "OnCheckedChanged", EventArgs.Empty)
        Assert.Equal({"1001", "", "1002"}, From r In lo_Grid.Rows.Cast(Of GridViewRow)() Select CType(r.FindControl("txtCheckNum"), TextBox).Text)
        Assert.Equal({"1", "0", "1"}, From r In checks.Rows.Cast(Of DataRow)() Select v = r("SEL").ToString)
        Assert.Equal({"1001", "", "1002"}, From r In checks.Rows.Cast(Of DataRow)() Select v = r("CheckNum").ToString)
    End Sub

    ' Checks ticked on an earlier page of the grid keep their numbers: the next page numbers on after them.
    <Fact>
    Public Sub PrintChecksNumbersALaterPageOnAfterTheChecksOfEarlierPages()
        InSite("005_WebSuite", AddressOf ChecksNumberedAcrossPages)
    End Sub
    Private Shared Sub ChecksNumberedAcrossPages()
        PageHost.LogIn()
        Dim checks = ChecksToPrint(1)
        Dim lo_Page = PageHost.Built("AccountsPayable/PrintChecks.aspx")
        CType(lo_Page.FindControl("ddRows"), DropDownList).Items.Add("2")
        CType(lo_Page.FindControl("txtCheckNumber"), TextBox).Text = "1001"
        GetType(WebSuite.PrintChecks).GetField("f_dtCheckDetails", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(lo_Page, checks)
        Dim lo_Grid = CType(lo_Page.FindControl("gridChecks"), GridView)
        Run(lo_Page, "gridChecks_PageIndexChanging", lo_Grid, New GridViewPageEventArgs(1))
        Assert.Equal("1003", CType(lo_Grid.Rows(0).FindControl("txtCheckNum"), TextBox).Text)
    End Sub

    ' Three unnumbered checks to print, each ticked (SEL) as pSel says.
    Private Shared Function ChecksToPrint(ByVal pSel As Integer) As DataTable
        Dim checks As New DataTable
        For Each c In {"CheckNum", "CheckDate", "PayeeFullName", "Amount"}
            checks.Columns.Add(c)
        Next
        checks.Columns.Add("SEL", GetType(Integer))
        For i = 1 To 3
            checks.Rows.Add(DBNull.Value, "1/5/2026", "V" & i, "10", pSel)
        Next
        Return checks
    End Function

    ' Ticking several bills marks each of them to be paid, with the amount in its own row.
    <Fact>
    Public Sub PayBillsMarksEveryTickedBillWithItsOwnAmount()
        InSite("005_WebSuite", AddressOf TickedBillsPaid)
    End Sub
    Private Shared Sub TickedBillsPaid()
        PageHost.LogIn()
        Dim bills = Table("ApprovalStatus,Bill Number,Due Date,Vendor ID,Ref,Aged Days,Amount Due,Discount,Credits,Pay Amount,Memo,CreditAvailable,VendorBillID,Pay",
                          {"", "B1", "1/5/2026", "V1", "", "0", "40", "0", "0", "", "", "0", "ID1", "0"},
                          {"", "B2", "1/5/2026", "V2", "", "0", "25", "0", "0", "", "", "0", "ID2", "0"})
        Dim lo_Page = PageHost.Built("AccountsPayable/PayVendorBills.aspx")
        Dim lo_Grid = CType(lo_Page.FindControl("gridPayBills"), DataGrid)
        lo_Grid.DataSource = bills
        lo_Grid.DataBind()
        CType(Run(lo_Page, "get_ViewState"), StateBag)("PayGridBillsTable") = bills
        For Each lo_Item As DataGridItem In lo_Grid.Items
            CType(lo_Item.FindControl("chkSelectPayBill"), CheckBox).Checked = True
            CType(lo_Item.FindControl("txtPayAmtGrid"), TextBox).Text = CType(lo_Item.FindControl("lblAmountDue"), Label).Text
        Next
        CType(lo_Page.FindControl("hdnVendorBillID"), HiddenField).Value = "ID2" ' the bill ticked last
        Run(lo_Page, "fp_EnablePayAmtTextBox", False)
        Assert.Equal({"1:40", "1:25"}, From r In bills.Rows.Cast(Of DataRow)() Select v = r("Pay").ToString & ":" & r("Pay Amount").ToString)
    End Sub

    <Fact>
    Public Sub PayBillsUnpaidBillsClauseTakesOnlyBillIDsInTheProvidersForm()
        Dim context = NewContext("http://127.0.0.1/AccountsPayable/PayVendorBills.aspx")
        Try
            Dim page As New WebSuite.PayVendorBills
            Dim a = Guid.NewGuid, b = Guid.NewGuid
            context.Session("gs_DataProvider") = "SQL"
            Assert.Equal(" Q.VendorBillID =  '{" & a.ToString & "}' OR  Q.VendorBillID =  '{" & b.ToString & "}')",
                         Run(page, "fp_UnPaidVBInClause", "{" & a.ToString.ToUpper & "} x';DROP " & b.ToString))
            context.Session("gs_DataProvider") = "JET"
            Assert.Equal(" Q.VendorBillID =  {guid {" & a.ToString & "}})", Run(page, "fp_UnPaidVBInClause", a.ToString))
            Assert.Equal("", Run(page, "fp_UnPaidVBInClause", "x y"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' Refresh asks, for each unpaid bill, what is paid on it: a system bill's payments (-4, as the
    ' save writes them) beside payments (4), discounts (11) and credit memos (8).
    <Fact>
    Public Sub PayBillsCountsASystemBillsPaymentsAsPaid()
        InSite("005_WebSuite", AddressOf SystemBillPaid)
    End Sub
    Private Shared Sub SystemBillPaid()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("FROM VendorBill INNER JOIN", "VendorBillID", Guid.NewGuid().ToString())
            PageHost.Click(PageHost.Built("AccountsPayable/PayVendorBills.aspx"), "lnkRefresh")
            Assert.Contains("(TransactionType =4 OR TransactionType=-4 OR TransactionType=11", host.Received())
        End Using
    End Sub

    ' Refresh clears the credits applied on the page but not yet paid: this user's (LastUpdatedBy, as
    ' they are written), not the pending credits of other users.
    <Fact>
    Public Sub PayBillsRefreshClearsOnlyThisUsersPendingCredits()
        InSite("005_WebSuite", AddressOf PendingCreditsCleared)
    End Sub
    Private Shared Sub PendingCreditsCleared()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Click(PageHost.Built("AccountsPayable/PayVendorBills.aspx"), "lnkRefresh")
            Assert.Contains("DELETE FROM APCreditUsed WHERE PayBillTransactionID is NULL AND LastUpdatedBy = @p0; @p0=ADMIN", host.Received())
        End Using
    End Sub

    <Fact>
    Public Sub APRegisterLeavesOutJournalParentEntriesUnlessThereIsNothingElse()
        Dim page As New WebSuite.APRegister
        Dim entries As New DataTable
        entries.Columns.Add("TransactionType", GetType(Short)) : entries.Columns.Add("Ref")
        entries.Rows.Add(20, "parent") : entries.Rows.Add(6, "bill") : entries.Rows.Add(DBNull.Value, "none")
        Assert.Equal({"bill", "none"}, From r In DirectCast(Run(page, "fp_ExcludeParentEntries", entries), DataTable).Rows.Cast(Of DataRow)() Select v = r("Ref").ToString Order By v)
        entries.Rows.RemoveAt(2) : entries.Rows.RemoveAt(1)
        Assert.Same(entries, Run(page, "fp_ExcludeParentEntries", entries))
    End Sub

    ' Write checks opened for a new check or from the check list (fp_Edit empties hdnFromPayVb) gets
    ' ready to draw with the payee's list button; opened from pay bills, without it.
    <Fact>
    Public Sub WriteChecksNotOpenedFromPayBillsOffersThePayeeList()
        InSite("005_WebSuite", AddressOf WriteChecksPayeeList)
    End Sub
    Private Shared Sub WriteChecksPayeeList()
        PageHost.LogIn()
        PageHost.Session("CurrencySymbol") = "$"
        For Each ls_From In {"", "True"}
            Dim lo_Page = PageHost.Built("AccountsPayable/WriteChecks.aspx")
            CType(lo_Page.FindControl("hdnFromPayVb"), HiddenField).Value = ls_From
            PageHost.PreRender(lo_Page)
            Assert.Equal(ls_From <> "True", CType(lo_Page.FindControl("imgPayee"), WebControl).Attributes("onclick") IsNot Nothing)
        Next
    End Sub

    ' Expense details tick the entries the session already excludes, so an OK that changes nothing keeps them.
    <Fact>
    Public Sub APExpenseDetailsKeepTheEarlierExclusions()
        InSite("005_WebSuite", AddressOf EarlierExclusions)
    End Sub
    Private Shared Sub EarlierExclusions()
        PageHost.LogIn()
        PageHost.Session("ExcludedELs") = New ArrayList From {"E2"}
        Dim lo_Page = PageHost.Built("AccountsPayable/APExpenseDetails.aspx")
        ' The bill's entries as fp_GetRembExpense reads them (Exclude 0), marked from the session and bound.
        Dim lo_Entries As New DataTable
        lo_Entries.Columns.Add("Exclude", GetType(Integer)) : lo_Entries.Columns.Add("ELID")
        For Each ls_Column In {"ELUnits", "ELCost", "CostAmount", "ELChgAmt"}
            lo_Entries.Columns.Add(ls_Column, GetType(Decimal))
        Next
        lo_Entries.Rows.Add(0, "E1", 1, 5, 5, 5) : lo_Entries.Rows.Add(0, "E2", 2, 5, 10, 10)
        GetType(WebSuite.APExpenseDetails).GetField("f_dtExplog", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(lo_Page, lo_Entries)
        Run(lo_Page, "fp_CheckExcludedELIds")
        Dim lo_Grid = CType(lo_Page.FindControl("grdExpenseDetails"), GridView)
        lo_Grid.DataSource = lo_Entries
        lo_Grid.DataBind()
        Assert.Equal({False, True}, lo_Grid.Rows.Cast(Of GridViewRow).Select(Function(r) CType(r.FindControl("chkExclude"), CheckBox).Checked))
        PageHost.Click(lo_Page, "lnkOK") ' clicked with nothing changed
        Assert.Equal(New Object() {"E2"}, CType(PageHost.Session("ExcludedELs"), ArrayList).ToArray())
    End Sub

    ' An entry excluded on one page of the expense details stays excluded when the user pages on and presses OK.
    <Fact>
    Public Sub APExpenseDetailsKeepTheExclusionsOfOtherPages()
        InSite("005_WebSuite", AddressOf OtherPageExclusions)
    End Sub
    Private Shared Sub OtherPageExclusions()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("FROM ExpenseLog", Table("Exclude,ELID,ELUnits,ELCost,CostAmount,ELChgAmt", {"0", "E1", "1", "5", "5", "5"}, {"0", "E2", "2", "5", "10", "10"}))
            Dim lo_Page = PageHost.Built("AccountsPayable/APExpenseDetails.aspx")
            Dim lo_Grid = CType(lo_Page.FindControl("grdExpenseDetails"), GridView)
            lo_Grid.PageSize = 1
            Run(lo_Page, "fp_GetRembExpense", "", "")
            CType(lo_Grid.Rows(0).FindControl("chkExclude"), CheckBox).Checked = True ' E1, on the first page
            Run(lo_Grid, "OnPageIndexChanging", New GridViewPageEventArgs(1))
            Assert.Equal("E2", lo_Grid.Rows(0).Cells(5).Text)
            PageHost.Click(lo_Page, "lnkOK")
            Assert.Equal(New Object() {"E1"}, CType(PageHost.Session("ExcludedELs"), ArrayList)?.ToArray())
        End Using
    End Sub

    ' Numbers typed into the assign check numbers grid and posted with OK are the ones its OK reads
    ' (manual numbering; the UPDATE itself waits for mdlAP, which Mono's OleDb keeps from loading).
    <Fact>
    Public Sub AssignCheckNumbersOKTakesTheTypedNumbers()
        InSite("005_WebSuite", AddressOf TypedCheckNumbers)
    End Sub
    Private Shared Sub TypedCheckNumbers()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("AssignCheckNo_CheckIDs") = "'C1','C2'"
            Dim checks As New DataTable
            For Each c In {"Check Number", "Check Date", "Payee", "Amount", "CheckID", "CreditAccountID", "APTransactionID"}
                checks.Columns.Add(c)
            Next
            checks.Rows.Add("To Print", "1/5/2026", "V1", "10", "C1", "1010", "A1")
            checks.Rows.Add("To Print", "1/5/2026", "V2", "20", "C2", "1010", "A2")
            host.Answer("FROM CheckDetails INNER JOIN APTransactionDetails", checks)
            Dim r = Open("AccountsPayable/AssignCheckNo.aspx?FromPayVB=true")
            Dim ls_Boxes = From row In r.Control(Of GridView)("gridCheck").Rows.Cast(Of GridViewRow)() Select row.FindControl("txtCheckNumber").UniqueID
            r = PostBack(r, "lnkOK", New NameValueCollection From {{"AssignChkNo", "rdManAssignChkNum"}, {ls_Boxes(0), "2001"}, {ls_Boxes(1), "2002"}})
            Assert.Contains("window.close()", r.Output)
            Assert.Equal({"2001", "2002"}, From row In r.Control(Of GridView)("gridCheck").Rows.Cast(Of GridViewRow)() Select CType(row.FindControl("txtCheckNumber"), TextBox).Text)
        End Using
    End Sub

    ' OK keeps the window open when the numbers can't be written (here no connection to the Access
    ' database can be made): it is not closed as if they were saved.
    <Fact>
    Public Sub AssignCheckNumbersOKThatFailsKeepsTheWindowOpen()
        InSite("005_WebSuite", AddressOf CheckNumbersNotWritten)
    End Sub
    Private Shared Sub CheckNumbersNotWritten()
        PageHost.LogIn()
        PageHost.Session("gs_DataProvider") = "JET"
        Dim lo_Page = PageHost.Built("AccountsPayable/AssignCheckNo.aspx")
        Dim lo_Grid = CType(lo_Page.FindControl("gridCheck"), GridView)
        lo_Grid.DataSource = Table("CheckID,Check Date,APTransactionID,Check Number,Payee,Amount,CreditAccountID", {"C1", "1/5/2026", "A1", "2001", "V1", "10", "1010"})
        lo_Grid.DataBind()
        CType(lo_Page.FindControl("rdManAssignChkNum"), RadioButton).Checked = True
        PageHost.Click(lo_Page, "lnkOK")
        Assert.False(lo_Page.ClientScript.IsClientScriptBlockRegistered(GetType(WebSuite.AssignCheckNo), "RefreshParent"))
    End Sub

    ' The payee's reimbursable entries prompt (PnlUnbilledTes) and the alert (PanelAlert) are not on the
    ' page until the code asks; a payee with such entries asks, the question and its OK and Cancel in its panel.
    <Fact>
    Public Sub WriteChecksPromptsAreInTheirPanelsAndShownOnlyWhenAsked()
        InSite("005_WebSuite", AddressOf WriteChecksPrompts)
    End Sub
    Private Shared Sub WriteChecksPrompts()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gs_ProdFlavor") = "ENT"
            PageHost.Session("ELCustomLabel") = "Expense"
            Dim lo_Page = PageHost.Built("AccountsPayable/WriteChecks.aspx")
            Assert.DoesNotMatch("BtnOkPnlMsgOnbilled|cmdAlertOk", Redrawn(New PageHost.Response With {.Page = lo_Page}).Output)
            host.Answer("FROM ExpenseLog INNER JOIN VendorBill", "ItemID", "EXP")
            For Each f In {"hdnMode:New", "hdnPayeeCheck:True", "hdnPayeeId:E1"}
                CType(lo_Page.FindControl(f.Split(":"c)(0)), HiddenField).Value = f.Split(":"c)(1)
            Next
            Run(lo_Page.FindControl("txtPayee"), "OnTextChanged", EventArgs.Empty)
            Assert.Matches("<div id=""PnlUnbilledTes""[^>]*>\s*<span id=""LblMsgUnbilledTendEl"">There are reimbursable Expense entries[^<]*</span>\s*<input [^>]*BtnOkPnlMsgOnbilled[^>]*/>\s*<input [^>]*BtnCancelPnlMsgOnbilled[^>]*/>\s*</div>", Redrawn(New PageHost.Response With {.Page = lo_Page}).Output)
        End Using
    End Sub

    ' The linked-credit question (pnlCheckCredit) and the time and expense dialog (pnlfrmTE) are not on the
    ' page until asked: Yes posted unasked is refused and deletes nothing; a check's delete that finds credits
    ' linked to it asks in the panel, No takes the question away and Yes deletes the credits.
    <Fact>
    Public Sub WriteChecksDeletesLinkedCreditsOnlyWhenAsked()
        InSite("005_WebSuite", AddressOf LinkedCredits)
    End Sub
    Private Shared Sub LinkedCredits()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("gs_ProdFlavorFullName") = "Enterprise"
            host.Answer("AccountList.AccountTypeID=2", "n", "1")
            host.Answer("FROM APCreditUsed", "CreditID", "CR-1")
            Dim lo_Page = PageHost.Built("AccountsPayable/WriteChecks.aspx")
            CType(lo_Page.FindControl("hdnAPTransID"), HiddenField).Value = Guid.NewGuid.ToString ' a check loaded
            Dim r = Redrawn(New PageHost.Response With {.Page = lo_Page, .Context = HttpContext.Current})
            Assert.DoesNotMatch("lnkYesCCredit|lnkOkTE", r.Output)
            Assert.Throws(Of HttpUnhandledException)(Function() PostBack(r, "", New NameValueCollection From {{"lnkYesCCredit", "Yes"}}))
            Assert.DoesNotContain("DELETE", host.Received())
            r = PostBack(r, "lnkDelete")
            Assert.Matches("<div id=""pnlCheckCredit""[^>]*>\s*<span id=""lblCCreditDescription"">This transaction is linked to others[^<]*</span>\s*<input [^>]*value=""Yes"" id=""lnkYesCCredit"" />\s*<input [^>]*value=""No"" id=""lnkNoCCredit"" />\s*</div>", r.Output)
            Assert.DoesNotContain("linked to others", PostBack(r, "", New NameValueCollection From {{"lnkNoCCredit", "No"}}).Output)
            PostBack(r, "", New NameValueCollection From {{"lnkYesCCredit", "Yes"}})
            Assert.Contains("DELETE FROM APCreditUsed WHERE CreditID ='CR-1'", host.Received())
        End Using
    End Sub

    ' A check line updated with no payee (-1, as the pages set it) stores a null payee type, as its insert
    ' does (issue 58).
    <Fact>
    Public Sub CheckLineUpdatedWithNoPayeeStoresANullPayeeType()
        InSite("005_WebSuite", AddressOf NoPayeeLine)
    End Sub
    Private Shared Sub NoPayeeLine()
        Using host As New DataHost
            PageHost.LogIn(host)
            Dim lo_Line As New WebSuite.mdlAP.APTransactionDetails(Guid.NewGuid.ToString, "'1/5/2026'", WebSuite.mdlAP.TransactionType.Check, "101", "-1", "", 0, "5000", "1000", "", "25")
            lo_Line.UpdateAPTransactionDetails(Guid.NewGuid.ToString)
            Assert.Contains("PayeeType=null,", host.Received())
        End Using
    End Sub

    ' A void archives the check's time and expense lines, looked up by the line's expense account, whose ID
    ' is text (issue 58).
    <Fact>
    Public Sub VoidArchiveLooksUpTimeAndExpenseLinesByTheAccountIDAsText()
        InSite("005_WebSuite", AddressOf ArchivedByAccount)
    End Sub
    Private Shared Sub ArchivedByAccount()
        Using host As New DataHost
            PageHost.LogIn(host)
            host.Answer("HasTE =-1", Table("APTransDetailID,ClassID,DebitAccountID", {Guid.NewGuid.ToString, "", "Travel"}))
            Dim lo_Archive As New WebSuite.mdlAP.APTransactionDetailsArchive(Guid.NewGuid.ToString)
            lo_Archive.InsertApTransactionDetailsArchive()
            Assert.Contains("AND ExpenseAccountID ='Travel' UNION ", host.Received())
        End Using
    End Sub

    ' A reconciled debit line that is cleared again is recorded as a change of its cleared status (3), as a
    ' credit line is (issue 58).
    <Fact>
    Public Sub ReconciledDebitLineClearedAgainIsAClearedStatusChange()
        InSite("005_WebSuite", AddressOf ClearedAgain)
    End Sub
    Private Shared Sub ClearedAgain()
        Using host As New DataHost
            PageHost.LogIn(host)
            Dim ls_Line = Guid.NewGuid.ToString
            Dim lo_Stored = Table("IsCleared,DebitAccountID,ReconID,APTransDetailID", {"0", "1000", Guid.NewGuid.ToString, ls_Line})
            lo_Stored.Columns.Add("DebitAmount", GetType(Double))
            lo_Stored.Rows(0)("DebitAmount") = 100.0
            host.Answer("AND ReconID IS NOT NULL", lo_Stored)
            Dim lo_Lines = Table("APTransDetailID,DebitAccountID,IsCleared", {ls_Line, "1000", "0"})
            lo_Lines.Columns.Add("DebitAmount", GetType(Double))
            lo_Lines.Rows(0)("DebitAmount") = 100.0
            lo_Lines.AcceptChanges()
            lo_Lines.Rows(0)("IsCleared") = "-1"
            Dim lt_Cancel As TriState = TriState.False
            Dim lo_Changes = WebSuite.mdlAP.gf_CheckAndUpdateSplitEntryRenconciliation(lo_Lines, lt_Cancel, Guid.NewGuid.ToString)
            Assert.Equal({"3"}, From r In lo_Changes.Rows.Cast(Of DataRow)() Select v = r("ChangeType").ToString)
        End Using
    End Sub

End Class
