Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports Xunit

' The projects page group (issue 10): rules of its pages that run without the data host.
Public Class ProjectPagesTests

    Private Class RemindersPage
        Inherits WebSuite.Reminders
        Public Sub New()
            gridReminder = New DataGrid
        End Sub
        ' A details row's Remove link, as the markup joins it (OnDeleteCommand of gridReminderDetails).
        Public Sub Remove(ByVal pGrid As DataGrid, ByVal pItem As DataGridItem)
            gridReminderDetails_DeleteCommand(pGrid, New DataGridCommandEventArgs(pItem, pGrid, New CommandEventArgs("Delete", Nothing)))
        End Sub
    End Class

    Private Class ClientHistoryPage
        Inherits WebSuite.ClientHistory
        Public Function Grid() As DataGrid
            grdClientHistory = New DataGrid With {.AutoGenerateColumns = False}
            For Each ls_Field In {"TranType", "Invoice", "TranDate", "ProjectID", "Amount"}
                grdClientHistory.Columns.Add(New BoundColumn With {.DataField = ls_Field, .HeaderText = ls_Field})
            Next
            Return grdClientHistory
        End Function
    End Class

    Private Shared Function Table(ByVal pColumns As String, ByVal ParamArray pRows()() As String) As DataTable
        Dim dt As New DataTable
        For Each ls_Name In pColumns.Split(","c)
            dt.Columns.Add(ls_Name)
        Next
        For Each lr In pRows
            dt.Rows.Add(lr)
        Next
        Return dt
    End Function

    ' Details grid of one reminder group, with the columns of Reminders/Reminders.aspx.
    Private Shared Function DetailsGrid(ByVal pDetails As DataTable, ByVal pGroup As String) As DataGrid
        Dim grid As New DataGrid With {.AutoGenerateColumns = False}
        For Each ls_Field In {"Description", "Index", "FromName", "Date", "ReminderGroup"}
            grid.Columns.Add(New BoundColumn With {.DataField = ls_Field, .HeaderText = ls_Field, .Visible = ls_Field.StartsWith("D")})
        Next
        grid.DataSource = pDetails.Select("ReminderGroup = '" & pGroup & "'").CopyToDataTable
        grid.DataBind()
        Return grid
    End Function

    Private Shared Function NewReminders(ByVal pAllowRemove As Boolean) As HttpContext
        Dim context = NewContext("http://127.0.0.1/Reminders/Reminders.aspx")
        context.Session("AllowRemove_Reminder") = pAllowRemove
        context.Session("f_dtReminderDetails") = Table("Description,Date,FromName,Index,ReminderGroup",
            {"Invoice 1", "", "Invoice", "1", "Invoice"}, {"Invoice 2", "", "Invoice", "2", "Invoice"}, {"Schedule", "", "Billing", "3", "Billing"})
        context.Session("f_dtReminderSummary") = Table("ReminderGroup,ReminderGroupDesc", {"Invoice", "Invoice (2)"}, {"Billing", "Billing (1)"})
        Return context
    End Function

    <Fact>
    Public Sub RemovedReminderLeavesTheListAndItsGroupCount()
        Dim context = NewReminders(True)
        Dim page As New RemindersPage
        Dim details = CType(context.Session("f_dtReminderDetails"), DataTable)
        Dim grid = DetailsGrid(details, "Invoice")
        page.Remove(grid, grid.Items(0))
        Dim left = CType(context.Session("RemovedRemainderDetails"), DataTable)
        Assert.Equal({"2", "3"}, left.AsEnumerable.Select(Function(r) r("Index").ToString).OrderBy(Function(s) s).ToArray)
        Dim summary = CType(context.Session("RemovedRemainderSummary"), DataTable)
        Assert.Equal("Invoice (1)", summary.Rows(0)("ReminderGroupDesc"))

        ' The last reminder of a group takes the group off the list.
        grid = DetailsGrid(left, "Billing")
        page.Remove(grid, grid.Items(0))
        summary = CType(context.Session("RemovedRemainderSummary"), DataTable)
        Assert.Equal({"Invoice"}, summary.AsEnumerable.Select(Function(r) r("ReminderGroup").ToString).ToArray)
    End Sub

    <Fact>
    Public Sub ReminderStaysWithoutTheRightToRemove()
        Dim context = NewReminders(False)
        Dim grid = DetailsGrid(CType(context.Session("f_dtReminderDetails"), DataTable), "Invoice")
        Call New RemindersPage().Remove(grid, grid.Items(0))
        Assert.Null(context.Session("RemovedRemainderDetails"))
        Assert.Null(context.Session("RemovedReminder"))
    End Sub

    <Fact>
    Public Sub ClientHistoryShowsRetainerRowsWithoutInvoiceNumber()
        NewContext("http://127.0.0.1/Client/ClientHistory.aspx")
        Dim grid = New ClientHistoryPage().Grid()
        grid.DataSource = Table("TranType,TranDate,Invoice,Amount,ProjectID",
            {".   Retainer Applied", "1/2/2026", "0", "50", "{CLIENT RETAINER}"}, {" Invoice", "1/1/2026", "1001", "100", "P1"})
        grid.DataBind()
        Dim cells = Function(i As Integer) grid.Items(i).Cells.Cast(Of TableCell).Select(Function(c) c.Text).ToArray
        Assert.Equal({"Retainer", "", "1/2/2026", "Retainer (C)", "50"}, cells(0))
        Assert.Equal({" Invoice", "1001", "1/1/2026", "P1", "100"}, cells(1))
    End Sub

End Class
