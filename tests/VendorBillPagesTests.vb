Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The vendor bill and payment pages (005, issue 12): rules that need no database.
Public Class VendorBillPagesTests

    ' A grid cell holding the control a template column of the markup holds.
    Private Class Holds
        Implements ITemplate
        Private ReadOnly fs_ID As String
        Public Sub New(ByVal pID As String)
            fs_ID = pID
        End Sub
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            container.Controls.Add(New Image With {.ID = fs_ID})
        End Sub
    End Class

    Private Class VendorBillPage
        Inherits WebSuite.frmVendorBills
        Public Function Items(ByVal ParamArray pStatus() As Object) As DataGridItemCollection
            Dim dt As New DataTable
            dt.Columns.Add("ApprovalStatus")
            For Each s In pStatus
                dt.Rows.Add(s)
            Next
            Dim grid As New DataGrid With {.AutoGenerateColumns = False, .DataSource = dt}
            grid.Columns.Add(New TemplateColumn With {.ItemTemplate = New Holds("imgSubmit")})
            grid.DataBind()
            ' the grid's own column handlers are left out: this grid holds the image column alone
            GetType(WebSuite.frmVendorBills).GetField("_gridVendorBillsItems", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Me, grid)
            Run(Me, "fp_BindSubmitImages", dt)
            Return grid.Items
        End Function
    End Class

    <Fact>
    Public Sub BillItemsShowTheirApprovalStatusAndHideItWhenNotSubmitted()
        Dim items = New VendorBillPage().Items("2", "4", "0", DBNull.Value)
        Dim img = Function(i As Integer) CType(items(i).FindControl("imgSubmit"), Image)
        Assert.Equal("../Theme/CustomImages/2.png", img(0).ImageUrl)
        Assert.Equal("Approved Line Item", img(0).ToolTip)
        Assert.Equal("Rejected Line Item", img(1).ToolTip)
        Assert.False(img(2).Visible)
        Assert.False(img(3).Visible)
    End Sub

    Private Class PaymentPage
        Inherits WebSuite.BQWS_Payments.Payment
        Public Function Headers() As String()
            grdApplyPayments = New DataGrid
            For i = 0 To 11
                grdApplyPayments.Columns.Add(New BoundColumn)
            Next
            Run(Me, "InitializeLayoutGridInvoices")
            Return (From c As DataGridColumn In grdApplyPayments.Columns Select c.HeaderText).ToArray()
        End Function
    End Class

    <Fact>
    Public Sub InvoicesToApplyTakeTheCustomLabelsWithNetBillAsDefault()
        Dim context = WebContext.NewContext("http://127.0.0.1/Payments/Payment.aspx")
        Try
            context.Session("gs_Project_CusLabels_0") = "Job"
            Dim h = New PaymentPage().Headers()
            Assert.Equal("Job ID", h(3))
            Assert.Equal("Net Bill", h(7))
            context.Session("NetBill_CustomLabel") = "Total"
            Assert.Equal("Total", New PaymentPage().Headers()(7))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    ' The bill's account lines, in the accounts grid's columns (cell 5 the line's id, cell 6 its class).
    Private Class AccountRow
        Implements ITemplate
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            For Each id In {"txtAccountID", "txtMemo", "txtAccountAmount", "txtACCTInactiveClass"}
                container.Controls.Add(New TextBox With {.ID = id})
            Next
            container.Controls.Add(New HiddenField With {.ID = "hdnRowAccountID"})
            container.Controls.Add(New HiddenField With {.ID = "hdnAcctInactiveClass"})
            container.Controls.Add(New DropDownList With {.ID = "ddClassAcct"})
        End Sub
    End Class

    <Fact>
    Public Sub BillAccountLinesKeepTheirIDsAndANewLineIsAdded()
        Dim context = WebContext.NewContext("http://127.0.0.1/VendorBills/frmVendorBills.aspx")
        Try
            WebSuite.mdlGProc.gs_decChar = "."
            Dim page As New WebSuite.frmVendorBills
            Dim t = GetType(WebSuite.frmVendorBills), f = BindingFlags.Instance Or BindingFlags.NonPublic
            Dim grid As New GridView With {.AutoGenerateColumns = False}
            grid.Columns.Add(New TemplateField With {.ItemTemplate = New AccountRow})
            For i = 1 To 4
                grid.Columns.Add(New TemplateField)
            Next
            grid.Columns.Add(New BoundField With {.DataField = "VendorBillDetailID"})
            grid.Columns.Add(New BoundField With {.DataField = "ClassID"})
            t.GetField("_gridVBAccounts", f).SetValue(page, grid)
            t.GetField("_hdnInnerTabSel", f).SetValue(page, New HiddenField)
            t.GetField("_divVBAccount", f).SetValue(page, New HtmlControls.HtmlGenericControl)
            Dim lines As New DataTable
            lines.Columns.Add("VendorBillDetailID", GetType(Guid)) : lines.Columns.Add("Amount", GetType(Double))
            For Each c In {"AccountID", "TransactionMemo", "ClassID", "CreatedBy", "LastupdatedBy", "CreatedOn", "Lastupdated", "QBLinkID", "MYOBLinkID", "PTLinkID"}
                lines.Columns.Add(c)
            Next
            Dim id = Guid.NewGuid
            lines.Rows.Add(id)
            grid.DataSource = lines
            grid.DataBind()
            CType(grid.Rows(0).FindControl("txtAccountID"), TextBox).Text = "6000"
            CType(grid.Rows(0).FindControl("hdnRowAccountID"), HiddenField).Value = "6000"
            CType(grid.Rows(0).FindControl("txtAccountAmount"), TextBox).Text = "12.50"
            Dim state = CType(GetType(Control).GetProperty("ViewState", f).GetValue(page), StateBag)
            state("fdt_AccountsSource") = lines

            Run(page, "AddNewAccountRow", True, False)

            Assert.Equal(2, lines.Rows.Count)
            Assert.Equal(id, lines.Rows(0)("VendorBillDetailID"))
            Assert.Equal("6000", lines.Rows(0)("AccountID"))
            Assert.Equal(12.5, lines.Rows(0)("Amount"))
            Assert.NotEqual(id, lines.Rows(1)("VendorBillDetailID"))
            Assert.Equal(2, grid.Rows.Count)
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    Private Shared Sub LogIn(Optional ByVal pHost As DataHost = Nothing)
        PageHost.LogIn(pHost)
        PageHost.Session("MainSecurity_VendorBill") = True
    End Sub

    ' The activity and project boxes post back on focus once their full list was opened, as flagged in hidden
    ' fields of the form that the list's click sets.
    <Fact>
    Public Sub VendorBillListFlagsAreInTheForm()
        InSite("005_WebSuite", AddressOf ListFlags)
    End Sub
    Private Shared Sub ListFlags()
        LogIn()
        Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx") ' its Load reaches OleDb
        For Each ls_ID In {"gridVendorBillsItems", "pnlVBItemDetails"} ' shown or hidden, as the Load leaves them
            CType(lo_Page.FindControl(ls_ID), WebControl).Style("display") = "none"
        Next
        PageHost.PreRender(lo_Page)
        Dim ls_Markup = String.Concat(lo_Page.Form.Controls.OfType(Of LiteralControl).Select(Function(c) c.Text)) ' the form's plain markup
        For Each ls_Box In {"txtActivity", "txtProj"}
            Dim ls_Flag = Text.RegularExpressions.Regex.Match(CType(lo_Page.FindControl(ls_Box), TextBox).Attributes("onfocus"), "getElementById\('(\w+)'\)").Groups(1).Value
            Assert.Contains("<input type=""hidden"" id=""" & ls_Flag & """", ls_Markup)
        Next
    End Sub

    ' The bill's bottom links are in pnlBottom: the unbilled time and expense dialog turns them off, and
    ' its close, the alert's and the unbilled message's cancel and the PO receipts' close turn them back
    ' on; the Previous Bills tab leaves Close on and Save off, the General tab turns them on again.
    <Fact>
    Public Sub VendorBillDialogsAndTabsTurnTheBottomLinksOffAndOn()
        InSite("005_WebSuite", AddressOf BottomLinks)
    End Sub
    Private Shared Sub BottomLinks()
        LogIn()
        Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx")
        Dim lo_Bottom = CType(lo_Page.FindControl("pnlBottom"), Panel)
        CType(lo_Page.FindControl("txtVendorID"), TextBox).Text = "V1"
        For Each ls_Close In {"lnkCloseTE", "cmdAlertCancel", "BtnCancelPnlMsgOnbilled", "lnkPORecvClose"}
            PageHost.Click(lo_Page, "lnkTD")
            Assert.False(lo_Bottom.Enabled)
            PageHost.Click(lo_Page, ls_Close)
            Assert.True(lo_Bottom.Enabled, ls_Close)
        Next
        WebSuite.mdlWebUI.gp_FillNumofGridRowsDropdown(CType(lo_Page.FindControl("ddRows"), DropDownList)) ' as the page's Load fills it
        Dim lo_Save = CType(lo_Page.FindControl("lnkSave"), LinkButton)
        PageHost.Click(lo_Page, "lnkEPreviousBillsTab")
        Assert.False(lo_Save.Enabled)
        Assert.True(CType(lo_Page.FindControl("lnkClose"), LinkButton).Enabled)
        PageHost.Click(lo_Page, "lnkViewGeneralTab")
        Assert.True(lo_Bottom.Enabled And lo_Save.Enabled)
    End Sub

    ' The bill's prompts are in their panels, which start hidden, their OK buttons with them: a vendor
    ' with approved unbilled entries shows the unbilled entries' prompt, and its Cancel hides it.
    <Fact>
    Public Sub VendorBillPromptsAreInTheirPanels()
        InSite("005_WebSuite", AddressOf VendorBillPrompts)
    End Sub
    Private Shared Sub VendorBillPrompts()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("giVB_AllowAddNew") = True ' as the page's Load reads the rights of a user with security off
            host.Answer("TimeEntry.TEID as gID", "n", "2")
            Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx")
            Dim lo_Ok = lo_Page.FindControl("BtnOkPnlMsgOnbilled"), lo_Vendor = CType(lo_Page.FindControl("txtVendorID"), TextBox)
            Assert.False(lo_Page.FindControl("cmdAlertOk").Visible Or lo_Page.FindControl("cmdPnlOk").Visible Or lo_Ok.Visible)
            lo_Vendor.Text = "V1"
            Record.Exception(Sub() Run(lo_Vendor, "OnTextChanged", EventArgs.Empty)) ' its end reaches module mdlAP, which Mono's OleDb keeps from loading
            Assert.True(lo_Ok.Visible)
            PageHost.Click(lo_Page, "BtnCancelPnlMsgOnbilled")
            Assert.False(lo_Ok.Visible)
        End Using
    End Sub

    ' The form's plain markup (its hidden inputs) of a page built from its .aspx.
    Private Shared Function Markup(ByVal pPage As Page) As String
        Return String.Concat(pPage.Form.Controls.OfType(Of LiteralControl).Select(Function(c) c.Text))
    End Function

    ' The flag that box pBox's focus script reads (at 1 the focus posts the box back) is a hidden
    ' field of the form, so that the script finds it.
    Private Shared Sub FocusFlagIsInTheForm(ByVal pPage As Page, ByVal pBox As String)
        Dim ls_Flag = Text.RegularExpressions.Regex.Match(CType(pPage.FindControl(pBox), WebControl).Attributes("onfocus"), "getElementById\('(\w+)'\)").Groups(1).Value
        Assert.Contains("<input type=""hidden"" id=""" & ls_Flag & """", Markup(pPage))
    End Sub

    ' The session of a user who may open purchase orders, reading and writing at data host pHost
    ' (a company with no closing date, as the log-in leaves it).
    Private Shared Sub PurchaseOrderLogIn(ByVal pHost As DataHost)
        PageHost.LogIn(pHost)
        PageHost.Session("MainSecurity_PurchaseOrder") = True
        PageHost.Session("gs_ClosingDate") = WebSuite.mdlGProc.gf_ConvertDateToString("1", "1", "1900")
    End Sub

    ' A new user opens the purchase order: it renders with the previous orders tab closed and no
    ' order asked for, and the flags of its order number, vendor, ship-to, project and item boxes
    ' are in the form.
    <Fact>
    Public Sub PurchaseOrderOpensWithTheFlagsItsBoxesRead()
        InSite("005_WebSuite", AddressOf PurchaseOrderOpens)
    End Sub
    Private Shared Sub PurchaseOrderOpens()
        Using host As New DataHost
            PurchaseOrderLogIn(host)
            Dim r = Open("PurchaseOrder/PurchaseOrder.aspx")
            Assert.Equal("none", r.Control(Of Panel)("pnlGridPreviousPOs").Style("display"))
            Assert.DoesNotContain("PONumber cannot be left blank.", r.Output)
            For Each ls_Box In {"TxtBxAjxListPON", "TxtAjxVendor", "txtShipToAjx", "txtProjectIDajxForPoDet", "txtItemIDajxForPoDet"}
                FocusFlagIsInTheForm(r.Page, ls_Box)
            Next
        End Using
    End Sub

    ' Opened from a vendor bill's link, the purchase order keeps its order: selecting its line fills
    ' the line's boxes in the edit panel, with the delete prompt off the page; Update sends the
    ' order's and the line's UPDATE; the line's delete button shows the prompt in its panel.
    <Fact>
    Public Sub PurchaseOrderFromAVendorBillKeepsItsOrderAndAsksInItsPanel()
        InSite("005_WebSuite", AddressOf PurchaseOrderFromVendorBill)
    End Sub
    Private Shared Sub PurchaseOrderFromVendorBill()
        Using host As New DataHost
            PurchaseOrderLogIn(host)
            Dim po = Guid.NewGuid().ToString(), line = Guid.NewGuid().ToString()
            Dim order As New DataTable, lines As New DataTable
            For Each c In "VendorID ShipToType PODate ShipToAddress POMemo DueDate ClientID CliConID ProjectID IsInActive TermID ApprovalStatus ApprovedBy SubmittedBy CreatedBy".Split(" "c)
                order.Columns.Add(c)
            Next
            order.Rows.Add("V1", "3", "1/5/2026") ' a custom ship-to address
            For Each c In "PODetailID ProjectID ItemID Description ItemType POID PODMemo ClientID LineNumber".Split(" "c)
                lines.Columns.Add(c)
            Next
            lines.Columns.Add("Units", GetType(Double)) : lines.Columns.Add("Rate", GetType(Double))
            lines.Rows.Add(line, "P-1", "A1", "Parts", "0", po, "", "", "0", 2, 5)
            host.Answer("FROM PurchaseOrder WHERE POID", order)
            host.Answer("WHERE POID='{" & po & "}' order by", lines)
            host.Answer("WHERE PODetailID", lines)
            host.Answer("LineNumber is NULL", "n", "0")
            host.Answer("WHERE POID='{" & po & "}';", "n", "1")
            Dim r = Open("PurchaseOrder/PurchaseOrder.aspx?RedirectedFrom=VendorBill&PONumber=PO-1001&POID=" & po)
            Assert.Equal(po, PageHost.Session("POID"))
            Assert.Equal("PO-1001", r.Control(Of TextBox)("TxtBxAjxListPON").Text)
            Dim press = Function(pButton As String) ' the line's image button pButton, as a click posts it
                            Dim ls_Name = r.Control(Of DataGrid)("GridPODetail").Items(0).FindControl(pButton).UniqueID
                            Return New Collections.Specialized.NameValueCollection From {{ls_Name & ".x", "1"}, {ls_Name & ".y", "1"}}
                        End Function
            r = PostBack(r, "", press("imgSelect"))
            Assert.DoesNotContain("cmdPnlAlertOk", r.Output)
            Assert.Matches("(?s)<div id=""PanelEditPOdetail""[^>]*>\s*<input type=""text"" value=""P-1"" name=""txtProjectIDajxForPoDet""(?:(?!</div>).)*name=""txtUnits""", r.Output)
            host.Received()
            r = PostBack(r, "lnkUpdate")
            Assert.Matches("UPDATE PurchaseOrder SET .* WHERE POID='\{" & po & "\}';(?s:.*)\nUPDATE PurchaseOrderDetail SET ProjectID = 'P-1', ItemID = 'A1',.* WHERE PODetailID='\{" & line & "\}';", host.Received())
            Assert.Matches("<div id=""PanelAlert"">\s*<span id=""lblTextDesc"">Are you sure you want to delete this Item\?</span>\s*<input type=""submit"" name=""cmdPnlAlertOk""",
                PostBack(r, "", press("imgDeleteButton")).Output)
        End Using
    End Sub

    ' The payment page's views (client, project, invoice, reference) take their labels as it loads,
    ' the reference view lists reference numbers (ListHandler's REFNUM, txtBx=30), and its project
    ' box's flag is in the form. Its Load builds its data objects on OleDb, which Mono lacks: the
    ' page is built from its .aspx, the view posted chosen, its list's Load and the PreRender run.
    <Fact>
    Public Sub PaymentViewsLoadAndTheReferenceViewListsReferenceNumbers()
        InSite("005_WebSuite", AddressOf PaymentViews)
    End Sub
    Private Shared Sub PaymentViews()
        PageHost.LogIn()
        PageHost.Session("Client_CustomLabel") = "Customer"
        PageHost.Session("PaymentSecurity") = "11111"
        Dim lo_Page = PageHost.Built("Payments/Payment.aspx")
        Dim lo_ViewBy = CType(lo_Page.FindControl("ddViewBy"), DropDownList)
        lo_ViewBy.SelectedValue = "Reference"
        Run(lo_ViewBy, "OnLoad", EventArgs.Empty)
        Assert.Equal("Customer", lo_ViewBy.Items(0).Text)
        PageHost.PreRender(lo_Page)
        Assert.Contains("txtBx=30&", CType(lo_Page.FindControl("lstclient"), Image).Attributes("onclick"))
        FocusFlagIsInTheForm(lo_Page, "txtProjectID")
    End Sub

    ' The allocations page's form holds the flag that its project box's focus script reads, and a
    ' project posted in the box reaches the select of its allocations (EmployeeProjectData's, with
    ' the project as a parameter).
    <Fact>
    Public Sub AllocationsProjectFlagIsInTheForm()
        InSite("005_WebSuite", AddressOf AllocationsFlag)
    End Sub
    Private Shared Sub AllocationsFlag()
        Using host As New DataHost
            PageHost.LogIn(host)
            PageHost.Session("MainSecurity_AllocateHoursAndUnits") = True
            PageHost.Session("gs_ClosingDate") = ""
            PageHost.Session("gs_Project_CusLabels_0") = "Project"
            PageHost.Session("gs_Employee_CusLabels_0") = "Employee"
            host.Answer("EmployeeProjectData", "EmployeeID") ' no allocations
            Dim r = Open("AllocateHrsUnits/AllocateHrsUnits.aspx")
            FocusFlagIsInTheForm(r.Page, "txtProject")
            PostBack(r, "txtProject", New Collections.Specialized.NameValueCollection From {{"txtProject", "P1"}})
            Assert.Contains("FROM EmployeeProjectData WHERE EmployeeProjectData.PROJECTID=@ProjectID; @ProjectID=P1", host.Received())
        End Using
    End Sub

    ' On an approved bill that the user may not edit, the time and expense dialog's and the received
    ' items dialog's OK are not on the page until asked: their post is refused, Save stays off and
    ' no UPDATE VendorBill is sent. A new bill's vendor with received items not yet billed shows the
    ' prompt with its question; its OK lists the vendor's received orders from the first without asking again.
    <Fact>
    Public Sub VendorBillDialogsRefuseAnUnaskedOkAndTheReceivedItemsPromptAsks()
        InSite("005_WebSuite", AddressOf VendorBillDialogs)
    End Sub
    Private Shared Sub VendorBillDialogs()
        Using host As New DataHost
            LogIn(host)
            host.Answer("SELECT * FROM VendorBill WHERE", Table("VendorID,BillMemo,BillRef,BillDate,BillDueDate,TermID,APAccountID,ApprovalStatus",
                                                               {"V1", "", "R-1", "1/5/2026", "2/4/2026", Nothing, Nothing, "2"}))
            Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx"), id = Guid.NewGuid().ToString()
            For Each ls_ID In {"gridVendorBillsItems", "pnlVBItemDetails"} ' as the Load leaves them, and its terms list
                CType(lo_Page.FindControl(ls_ID), WebControl).Style("display") = "none"
            Next
            CType(lo_Page.FindControl("ddVBTerm"), DropDownList).Items.Add("")
            Run(lo_Page, "fp_getUserSecurity_VB", "ADMIN")
            PageHost.Session("giVB_AllowEditApproved") = False
            Run(lo_Page, "fp_GetVendorBillIDJetSql", id) ' the bill opened, as its selection opens it
            Run(lo_Page, "fp_VBDetails", id)
            Dim r = Redrawn(New PageHost.Response With {.Page = lo_Page, .Context = HttpContext.Current})
            For Each ls_Link In {"lnkOkTE", "lnkOk", "lnkSave"}
                Assert.IsType(Of ArgumentException)(Assert.ThrowsAny(Of HttpUnhandledException)(Function() PostBack(r, ls_Link)).InnerException)
            Next
            Assert.DoesNotContain("UPDATE VendorBill", host.Received())

            host.Answer("SELECT Count(*) FROM PurchaseOrder", "n", "1")
            host.Answer("[PurchaseOrder].[PONumber]", Table("POID,PODate,PONumber", {"1", "1/2/2026", "PO-1001"}, {"2", "1/3/2026", "PO-1002"})) ' the vendor's received orders, listed in gridPORecv
            r = New PageHost.Response With {.Page = PageHost.Built("VendorBills/frmVendorBills.aspx"), .Context = HttpContext.Current}
            Dim lo_Vendor = r.Control(Of TextBox)("txtVendorID")
            lo_Vendor.Text = "V1"
            Record.Exception(Sub() Run(lo_Vendor, "OnTextChanged", EventArgs.Empty)) ' its end reaches module mdlAP, which Mono's OleDb keeps from loading
            Assert.Matches("<div id=""Panel3""[^>]*>\s*<span id=""lblTextDesc"">There are received purchase order items not yet billed for this vendor\.", Redrawn(r).Output)
            Record.Exception(Sub() PageHost.Click(r.Page, "cmdPnlOk")) ' so does its OK's, through the vendor change
            Assert.Matches("(?s)<div id=""pnlPODetails""[^>]*>.*<table [^>]*id=""gridPORecv"".*<td>PO-1001</td>.*<td>PO-1002</td>", Redrawn(r).Output)
            Assert.DoesNotContain("lblTextDesc", r.Output)
        End Using
    End Sub

    ' The view state of page pPage.
    Private Shared Function State(ByVal pPage As Page) As StateBag
        Return CType(GetType(Control).GetProperty("ViewState", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pPage), StateBag)
    End Function

    ' Update on the previous bills' tab, with no term and no payables account chosen, sends an UPDATE
    ' VendorBill that goes on from LastUpdated straight to its WHERE.
    <Fact>
    Public Sub UpdatingABillWithNoTermSendsAWholeUpdate()
        InSite("005_WebSuite", AddressOf UpdateWithNoTerm)
    End Sub
    Private Shared Sub UpdateWithNoTerm()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("giVB_AllowUpdate") = True
            Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx"), id = Guid.NewGuid().ToString()
            CType(lo_Page.FindControl("txtDate"), TextBox).Text = "1/5/2026"
            CType(lo_Page.FindControl("txtDueDate"), TextBox).Text = "2/4/2026"
            State(lo_Page)("VendorBillGuidID") = id
            host.Received()
            PageHost.Click(lo_Page, "lnkUpdateVB")
            Assert.Matches("UPDATE VendorBill SET .*LastUpdated = '[^']*' WHERE VendorBillID = '\{" & id & "\}';", host.Received())
        End Using
    End Sub

    ' A bill's eleventh line is alone on the items grid's second page: deleting it deletes that line
    ' (its TimeEntry row), not the bill.
    <Fact>
    Public Sub DeletingTheOnlyLineOnALaterPageKeepsTheBill()
        InSite("005_WebSuite", AddressOf DeleteLineOnLaterPage)
    End Sub
    Private Shared Sub DeleteLineOnLaterPage()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("giVB_AllowDelete") = True
            PageHost.Session("gs_ClosingDate") = WebSuite.mdlGProc.gf_ConvertDateToString("1", "1", "1900")
            PageHost.Session("ls_VbDate") = "1/5/2026"
            Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx"), bill = Guid.NewGuid().ToString(), line = Guid.NewGuid().ToString()
            Dim lines As New DataTable
            For Each c In "dDate ProjectID ProjectName ItemID Description Units Cost MarkUp Amount gID BillStatus Type ApprovalStatus TransactionID VendorBillID bMemo Classification PurchaseTaxRate ClassID EmployeeID".Split(" "c)
                lines.Columns.Add(c)
            Next
            For Each c In {"IsService", "Xtra", "Billable", "HasLinkedFiles"}
                lines.Columns.Add(c, GetType(Integer))
            Next
            For i = 1 To 11
                Dim r = lines.Rows.Add("1/5/2026", "P-1", "Project", "A1 |. Work", "Work", "1", "5", "0", "5", If(i = 11, line, Guid.NewGuid().ToString()))
                r("IsService") = 1 : r("Xtra") = 0 : r("Billable") = 0 : r("HasLinkedFiles") = 0
            Next
            Dim grid = CType(lo_Page.FindControl("gridVendorBillsItems"), DataGrid)
            grid.PageSize = 10
            grid.CurrentPageIndex = 1
            grid.DataSource = lines
            grid.DataBind()
            grid.SelectedIndex = 0
            CType(lo_Page.FindControl("chkdServiceOrExp"), CheckBox).Checked = True
            Dim accounts As New DataTable
            accounts.Columns.Add("AccountID") : accounts.Columns.Add("Amount")
            accounts.Rows.Add(DBNull.Value, DBNull.Value) ' the bill's blank account line
            State(lo_Page)("fdt_AccountsSource") = accounts
            State(lo_Page)("VendorBillGuidID_AsString") = bill
            PageHost.Session("ls_GridGuid") = line
            host.Received()
            Run(lo_Page, "fp_DeleteLineItem")
            Dim ls_Sent = host.Received()
            Assert.Contains("DELETE FROM TimeEntry WHERE TEID='{" & line & "}'", ls_Sent)
            Assert.DoesNotContain("DELETE FROM VendorBill ", ls_Sent)
        End Using
    End Sub

    ' A bill with a memorized schedule and payments: the schedule's and the payments' confirms are
    ' each asked once, and the schedule is deleted only by the delete alert's OK, with the bill.
    <Fact>
    Public Sub MemorizedScheduleIsDeletedOnlyWithTheBill()
        InSite("005_WebSuite", AddressOf MemorizedScheduleWithBill)
    End Sub
    Private Shared Sub MemorizedScheduleWithBill()
        Using host As New DataHost
            LogIn(host)
            PageHost.Session("gs_ClosingDate") = WebSuite.mdlGProc.gf_ConvertDateToString("1", "1", "1900")
            host.Answer("FROM RecurringSchedules", "n", "1")
            host.Answer("FROM APTransactionDetails", "n", "1")
            Dim lo_Page = PageHost.Built("VendorBills/frmVendorBills.aspx")
            CType(lo_Page.FindControl("txtBillNo"), TextBox).Text = "B-1"
            CType(lo_Page.FindControl("txtVendorID"), TextBox).Text = "V1"
            CType(lo_Page.FindControl("txtDate"), TextBox).Text = "1/5/2026"
            State(lo_Page)("VendorBillGuidID") = Guid.NewGuid().ToString()
            For Each ls_Confirmed In {"hdnDeleteVBMemorized", "hdnDeleteVB"} ' each confirm's OK posts back, and the Load calls the delete
                PageHost.Serve("VendorBills/frmVendorBills.aspx", New Collections.Specialized.NameValueCollection From {{ls_Confirmed, "1"}}).Handler = lo_Page
                Run(lo_Page, "SetContext", HttpContext.Current)
                PageHost.Click(lo_Page, "lnkDelete")
            Next
            Assert.False(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(WebSuite.BQJavaScriptGlobalLib), "ConfirmhdnDeleteVBMemorized"))
            Assert.True(lo_Page.FindControl("PanelAlert").Visible)
            Assert.DoesNotContain("DELETE", host.Received())
            Record.Exception(Sub() PageHost.Click(lo_Page, "cmdAlertOk")) ' the bill's delete reaches OleDb
            Assert.Contains("DELETE FROM RecurringSchedules", host.Received())
        End Using
    End Sub

    ' A last vendor bill number (setting VB_LASTVBNUM) saved without braces keeps its zero padding
    ' when they are added, so the next bill after "0042" is "0043", not "43".
    <Fact>
    Public Sub LastVendorBillNumberKeepsItsPaddingInBraces()
        Dim page As New WebSuite.frmVendorBills
        Dim m = GetType(WebSuite.frmVendorBills).GetMethod("ff_AddCurlyBrackets", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.Equal("{0042}", m.Invoke(page, New Object() {"0042", False}))
    End Sub

    ' The previous payments searched by reference with a chosen reference column and void payments
    ' shown: the paid half and the archived (void) half both look in the chosen column.
    <Fact>
    Public Sub PreviousPaymentsByReferenceLookInTheChosenColumnInBothHalves()
        Dim lo_Queries As New PaymentQueries With {.ReferenceNum = "R-1", .ReferenceMethod = "RFNumber", .ShowVoidPayments = True}
        Dim ls_SQL = CStr(Run(lo_Queries, "GenerateQuery_PreviousPaymentByReferenceNum"))
        Assert.Contains("WHERE (((TransactionTable.[RFNumber])='R-1'))", ls_SQL)
        Assert.Contains("WHERE TransactionArchive.[RFNumber] = 'R-1'", ls_SQL)
    End Sub
    Private Class PaymentQueries
        Inherits WebSuite.BQENUMS.BL_Payments_Queries
    End Class

    ' The reference list with a chosen reference column takes the invoices that have a value in it.
    <Fact>
    Public Sub ReferenceListTakesInvoicesWithAValueInTheChosenColumn()
        Dim ls_SQL = CStr(Run(New PaymentQueries With {.ReferenceMethod = "RFNumber"}, "GenerateQuery_GetReferenceNumbers"))
        Assert.Contains("WHERE (isDraft IS NULL OR isDraft = 0) and ([RFNumber] IS NOT NULL)", ls_SQL)
    End Sub

    ' The payment page's invoice details (time and expense lines) are each page's own: a page that
    ' another request opens starts without the lines of the first, which keeps its own through its state.
    <Fact>
    Public Sub PaymentDetailsAreEachPagesOwn()
        InSite("005_WebSuite", AddressOf PaymentDetailsOwn)
    End Sub
    Private Shared Sub PaymentDetailsOwn()
        PageHost.LogIn()
        Dim details = Function(p As Page) CType(GetType(WebSuite.BQWS_Payments.Payment).GetProperty("fdt_PayDetails", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(p), DataTable)
        Dim lo_First = PageHost.Built("Payments/Payment.aspx")
        Run(lo_First, "fp_CreateDataTableForDetails")
        details(lo_First).Rows.Add(Today, "P-1", "E1", "A1", "", 100, 0, 100, 100, 1, "1", "INV-1", Guid.NewGuid, 0)
        Dim ls_State = Text.RegularExpressions.Regex.Match(Redrawn(New PageHost.Response With {.Page = lo_First}).Output, "__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        Assert.Contains("INV-1", Text.Encoding.UTF8.GetString(Convert.FromBase64String(ls_State)))
        Dim lo_Second = PageHost.Built("Payments/Payment.aspx")
        Run(lo_Second, "fp_CreateDataTableForDetails")
        Assert.Equal(0, details(lo_Second).Rows.Count)
        Assert.Equal("INV-1", details(lo_First).Rows(0)("Inv #"))
    End Sub

    ' A previous payment applied to two invoices whose rows are on two pages of the grid: its
    ' amount is the sum of both rows' applied amounts.
    <Fact>
    Public Sub PreviousPaymentAmountSumsItsRowsOnEveryPage()
        InSite("005_WebSuite", AddressOf PaymentRowsOnTwoPages)
    End Sub
    Private Shared Sub PaymentRowsOnTwoPages()
        PageHost.LogIn()
        Dim lo_Page = PageHost.Built("Payments/Payment.aspx"), id = Guid.NewGuid().ToString()
        Dim dt = Table("TransactionInvNum,PayID,ClientID,PayDate,PayAmt,TransactionPayAmtApplied,PaymentID,PayRef,PayMethod,PayMemo,PayRetainer,IsVoid,ProjectID",
                       {"INV-1", id, "C1", "1/5/2026", "150", "100", "1", "", "1", "", "", "0", "P-1"}, {"INV-2", id, "C1", "1/5/2026", "150", "50", "2", "", "1", "", "", "0", "P-1"})
        PageHost.Session("PreviousPayments") = dt ' as the grid's load keeps it
        Dim grid = CType(lo_Page.FindControl("gridPreviousPayments"), DataGrid)
        grid.PageSize = 1
        grid.DataSource = dt
        grid.DataBind()
        Assert.Equal(id, grid.Items(0).Cells(7).Text) ' the PayID that choosing a row takes
        Assert.Equal("150", Run(lo_Page, "TotalPaymentAmount", id))
    End Sub

End Class
