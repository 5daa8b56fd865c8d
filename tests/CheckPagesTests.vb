Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The accounts payable check pages of 005 (issue 12): write checks, print checks, pay bills, AP register.
Public Class CheckPagesTests

    ' A grid row's controls, as the grid's template column holds them (type from the ID's prefix).
    Private Class RowTemplate
        Implements ITemplate
        Private ReadOnly fIDs() As String
        Public Sub New(ByVal ParamArray pIDs() As String)
            fIDs = pIDs
        End Sub
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            For Each id In fIDs
                Dim c As Control = If(id.StartsWith("chk"), New CheckBox, If(id.StartsWith("hdn"), New HiddenField, If(id.StartsWith("dd"), CType(New DropDownList, Control), New TextBox)))
                c.ID = id
                container.Controls.Add(c)
            Next
        End Sub
    End Class

    Private Shared Function TemplateGrid(ByVal pColumns As Integer, ByVal ParamArray pIDs() As String) As GridView
        Dim grid As New GridView With {.AutoGenerateColumns = False}
        grid.Columns.Add(New TemplateField With {.ItemTemplate = New RowTemplate(pIDs)})
        For i = 2 To pColumns
            grid.Columns.Add(New TemplateField)
        Next
        Return grid
    End Function

    Private Class WriteChecksPage
        Inherits WebSuite.APWriteChecks
        Public Sub New()
            DeclareControls(Me, GetType(WebSuite.APWriteChecks))
            gridItems = TemplateGrid(13, "txtItemID", "txtDescription", "txtProjectID", "txtQuantity", "txtCost", "chkBillable", "hdnExpenseAccountID", "ddItemClass", "hdnItemType", "hdnItemOperationMode")
        End Sub
        Public ReadOnly Property Items As GridView
            Get
                Return gridItems
            End Get
        End Property
        Public ReadOnly Property State As StateBag
            Get
                Return ViewState
            End Get
        End Property
    End Class

    <Fact>
    Public Sub WriteChecksItemLineAmountIsQuantityTimesCostRoundedHalfAwayAndANewLineIsAdded()
        Dim context = NewContext("http://127.0.0.1/AccountsPayable/WriteChecks.aspx")
        Try
            context.Session("DecimalPlacesForAmounts") = 2
            WebSuite.mdlGProc.gs_decChar = "."
            Dim items As New DataTable
            For Each c In {"ItemID", "ItemDescription", "ProjectID", "Account", "CLassID", "ItemType", "Mode"}
                items.Columns.Add(c)
            Next
            items.Columns.Add("ItemQuantity", GetType(Decimal)) : items.Columns.Add("ItemCost", GetType(Decimal)) : items.Columns.Add("ItemAmount", GetType(Decimal))
            items.Columns.Add("ItemBillable", GetType(Boolean)) : items.Columns.Add("ItemRecordID", GetType(Guid))
            items.Rows.Add("EXP", "", "", "", DBNull.Value, "Expense", "Edit", 0, 0, 0, False, Guid.NewGuid)
            Dim page As New WriteChecksPage
            page.Items.DataSource = items
            page.Items.DataBind()
            DirectCast(page.Items.Rows(0).FindControl("txtQuantity"), TextBox).Text = "3"
            DirectCast(page.Items.Rows(0).FindControl("txtCost"), TextBox).Text = "2.675"
            DirectCast(page.Items.Rows(0).FindControl("hdnItemOperationMode"), HiddenField).Value = "Edit"
            page.State("fdt_ItemsSource") = items

            Run(page, "AddNewItemRow", True)

            Dim saved = DirectCast(page.State("fdt_ItemsSource"), DataTable)
            Assert.Equal(8.03D, saved.Rows(0)("ItemAmount"))
            Assert.Equal(2, saved.Rows.Count)
            Assert.Equal("Add", saved.Rows(1)("Mode"))
            Assert.Equal(2, page.Items.Rows.Count)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    Private Class PrintChecksPage
        Inherits WebSuite.PrintChecks
        Public Sub New()
            DeclareControls(Me, GetType(WebSuite.PrintChecks))
            gridChecks = TemplateGrid(1, "chkSelected", "txtCheckNum")
        End Sub
        Public Function Tick(ByVal pFirstNumber As String, ByVal pChecks As DataTable, ByVal ParamArray pSelected() As Boolean) As GridView
            gridChecks.DataSource = pChecks
            gridChecks.DataBind()
            For i = 0 To pSelected.Length - 1
                DirectCast(gridChecks.Rows(i).FindControl("chkSelected"), CheckBox).Checked = pSelected(i)
            Next
            txtCheckNumber.Text = pFirstNumber
            ViewState("CheckDetails") = pChecks
            chkSelected_CheckedChanged(Nothing, EventArgs.Empty)
            Return gridChecks
        End Function
    End Class

    <Fact>
    Public Sub PrintChecksNumbersTheSelectedChecksOnFromTheFirstNumber()
        NewContext("http://127.0.0.1/AccountsPayable/PrintChecks.aspx")
        Try
            Dim checks As New DataTable
            checks.Columns.Add("SEL", GetType(Integer)) : checks.Columns.Add("CheckNum")
            For i = 1 To 3
                checks.Rows.Add(0, DBNull.Value)
            Next
            Dim grid = New PrintChecksPage().Tick("1001", checks, True, False, True)
            Assert.Equal({"1001", "", "1002"}, From r In grid.Rows.Cast(Of GridViewRow)() Select DirectCast(r.FindControl("txtCheckNum"), TextBox).Text)
            Assert.Equal({"1", "0", "1"}, From r In checks.Rows.Cast(Of DataRow)() Select v = r("SEL").ToString)
            Assert.Equal({"1001", "", "1002"}, From r In checks.Rows.Cast(Of DataRow)() Select v = r("CheckNum").ToString)
        Finally
            HttpContext.Current = Nothing
        End Try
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
            PageHost.LogIn()
            PageHost.Session("gs_ConnectStringSQLNative") = host.ConnectString
            host.Answer("FROM VendorBill INNER JOIN", "VendorBillID", Guid.NewGuid().ToString())
            PageHost.Click(PageHost.Built("AccountsPayable/PayVendorBills.aspx"), "lnkRefresh")
            Assert.Contains("(TransactionType =4 OR TransactionType=-4 OR TransactionType=11", host.Received())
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

End Class
