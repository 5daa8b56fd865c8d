Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' The billing pages (issue 10): processing bills what the review grid shows as the user left it;
' the invoice review and settings buttons reach the work their handlers start.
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
        GetType(Page).GetMethod("SetContext", Hidden).Invoke(pPage, {NewContext(pUrl)})
        Return pPage
    End Function

    Private Shared Sub Run(ByVal pPage As Object, ByVal pName As String)
        Dim t As Type = pPage.GetType()
        Do Until t.GetMethod(pName, Hidden) IsNot Nothing
            t = t.BaseType
        Loop
        t.GetMethod(pName, Hidden).Invoke(pPage, Nothing)
    End Sub

    Private Class Box
        Implements ITemplate
        Private ReadOnly Make As Func(Of Control)
        Public Sub New(ByVal pMake As Func(Of Control))
            Make = pMake
        End Sub
        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            container.Controls.Add(Make())
        End Sub
    End Class

    ' The review grid over the page's own review table (its columns, the boxes the user types in).
    Private Shared Function ReviewGrid(ByVal pPage As WebSuite.br) As GridView
        GetType(WebSuite.br).GetField("_gridBR", Hidden).SetValue(pPage, New GridView)
        Run(pPage, "fp_CreateDataStructure")
        Dim dt As DataTable = Member(pPage, "f_dtBillingReview")
        Dim grid As New GridView With {.AutoGenerateColumns = False}
        For Each c As DataColumn In dt.Columns
            grid.Columns.Add(New BoundField With {.DataField = c.ColumnName, .HeaderText = c.ColumnName})
        Next
        grid.Columns.Add(New TemplateField With {.ItemTemplate = New Box(Function() New CheckBox With {.ID = "chkBill"})})
        grid.Columns.Add(New TemplateField With {.ItemTemplate = New Box(Function() New HiddenField With {.ID = "UsedWUD", .Value = "0"})})
        grid.Columns.Add(New TemplateField With {.ItemTemplate = New Box(Function() New HiddenField With {.ID = "hdnWUDGrid"})})
        For Each sBox In {"txtAmtNextDue", "txtDiscount", "txtRetainer", "txtPercentComplete", "txtExpenses", "txtGrp", "txtInvDate"}
            Dim sID As String = sBox
            grid.Columns.Add(New TemplateField With {.ItemTemplate = New Box(Function() New TextBox With {.ID = sID, .Text = "0"})})
        Next
        dt.Rows.Add(dt.NewRow())
        dt.Rows.Add(dt.NewRow())
        dt.Rows(0)("ProjectID") = "P-1"
        dt.Rows(1)("ProjectID") = "R&D"
        dt.Rows(1)("ContractAmount") = 1000
        grid.DataSource = dt
        grid.DataBind()
        Return grid
    End Function

    <Fact>
    Public Sub ProcessingBillsTheTickedRowsWithTheAmountsAsEntered()
        Dim page = Served(New WebSuite.br, "http://127.0.0.1/Billing/br.aspx")
        Dim grid = ReviewGrid(page)
        CType(grid.Rows(1).FindControl("chkBill"), CheckBox).Checked = True
        CType(grid.Rows(1).FindControl("txtAmtNextDue"), TextBox).Text = "250"
        GetType(WebSuite.br).GetField("_gridBR", Hidden).SetValue(page, grid)
        Run(page, "fp_ReFillArrays")
        Assert.Equal(2S, Member(page, "fi_Rows"))
        Assert.Equal({"0", "-1"}, Member(page, "fs_Bill"))
        Assert.Equal({"P-1", "R&D"}, Member(page, "fs_ProjID"))
        Assert.Equal("1000", Member(page, "fs_ConAmt")(1))
        Assert.Equal("250", Member(page, "fs_AmtNextDue")(1))
        HttpContext.Current = Nothing
    End Sub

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
            lnkMemorize.GetType().GetMethod("OnClick", Hidden).Invoke(lnkMemorize, {EventArgs.Empty})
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

    Private Class SettingsPage
        Inherits WebSuite.GlobalSettings
        Public Function Close() As Boolean
            cmdClose = New ImageButton
            cmdClose.GetType().GetMethod("OnClick", Hidden, Nothing, {GetType(ImageClickEventArgs)}, Nothing).Invoke(cmdClose, {New ImageClickEventArgs(0, 0)})
            Return ClientScript.IsClientScriptBlockRegistered(GetType(WebSuite.GlobalSettings), "Alert Message")
        End Function
    End Class

    <Fact>
    Public Sub SettingsCloseButtonLogsOut()
        Try
            Assert.True(Served(New SettingsPage, "http://127.0.0.1/ApplicationSettings/GlobalSettings.aspx").Close())
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

End Class
