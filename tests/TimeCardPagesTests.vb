Imports System.Reflection
Imports System.Threading
Imports System.Web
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
        GetType(Page).GetMethod("SetContext", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lo_Page, {HttpContext.Current})
        For Each p In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If GetType(Control).IsAssignableFrom(p.PropertyType) Then p.SetValue(lo_Page, Activator.CreateInstance(p.PropertyType))
        Next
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

    <Fact>
    Public Sub AnotherViewEmptiesBothBoxes()
        NewContext("http://127.0.0.1/TimeExpense/TC1_AJAX.aspx")
        Dim lo_Page = TimeCard()
        Ctl(Of TextBox)(lo_Page, "txtEmpProj").Text = "E1"
        Ctl(Of TextBox)(lo_Page, "txtEmpProj2").Text = "P1"
        Choose(lo_Page, "cmbViewBy", "Project")
        Assert.Equal("", Ctl(Of TextBox)(lo_Page, "txtEmpProj").Text)
        Assert.Equal("", Ctl(Of TextBox)(lo_Page, "txtEmpProj2").Text)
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
        Assert.Equal(WebSuite.mdlGProc.gf_ConvertDateToString("31", "12", "2020"), Ctl(Of TextBox)(lo_Page, "txtDateTo").Text)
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

End Class
