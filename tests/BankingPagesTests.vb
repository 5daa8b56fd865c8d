Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports Xunit

' The banking pages of the web suite (005): budgets and credit card entries.
Public Class BankingPagesTests

    ' A page with the controls its markup declares.
    Private Shared Function WithControls(Of T As Page)(ByVal pPage As T) As T
        For Each p In GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If GetType(Control).IsAssignableFrom(p.PropertyType) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso p.DeclaringType.Assembly Is GetType(T).Assembly Then p.SetValue(pPage, Activator.CreateInstance(p.PropertyType))
        Next
        Return pPage
    End Function

    Private Shared Function Run(ByVal pTarget As Object, ByVal pMethod As String, ByVal ParamArray pArgs() As Object) As Object
        Return pTarget.GetType().GetMethod(pMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(pTarget, pArgs)
    End Function

    ' Opened with the data host away, the budget page still lists its blank choices and shows a
    ' zero budget; its tabs show the services fields (hours, rates, activity) or the expense
    ' fields (units, cost, markup, expense).
    <Fact>
    Public Sub BudgetOpensAndItsTabsShowTheirOwnFields()
        Dim context = NewContext("http://127.0.0.1/Budget/Budget.aspx")
        Try
            context.Session("ID") = context.Session.SessionID
            context.Session("NumberFormat") = "0.00"
            Dim page = WithControls(New WebSuite.Budget())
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

    ' Credit card SQL puts ids inside GUID literals: an id with or without braces gives the bare
    ' GUID, and one that is no GUID gives the empty GUID, so the literal stays well formed.
    <Fact>
    Public Sub CreditCardIdsGoIntoSqlAsBareGuids()
        Dim page = New WebSuite.CreditCard()
        Dim g = Guid.NewGuid()
        Assert.Equal(g.ToString(), Run(page, "fp_SqlGuid", "{" & g.ToString().ToUpper() & "}"))
        Assert.Equal(Guid.Empty.ToString(), Run(page, "fp_SqlGuid", "&nbsp;"))
    End Sub

End Class
