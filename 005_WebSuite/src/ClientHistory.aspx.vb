' Shows one client's transaction history (invoices, payments, applied and used retainers, credits,
' debits and write-offs) in a paged, sortable DataGrid with a total. Page_Load checks the session
' and fills the labels from session values. On the first request it also seeds Session("TotAmt")
' and calls fp_FillHistoryGrid. fp_FillHistoryGrid builds one UNION query over TransactionTable
' and Payment for Session("cClientID"), counts its rows for the pager, then fetches and binds the
' rows. The paging, sorting and rows-per-page handlers all rebuild the grid through
' fp_FillHistoryGrid; only the sort handler sets sortField first.
#Region "Imports"
Imports System
Imports System.AppDomain
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Exchange.WebServices.Data
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security
Imports System.Drawing.Color
Imports System.Web
#End Region

Public Class ClientHistory
    Inherits BasePage

    Dim l_ds As New Data.DataSet
    ''' <summary>
    ''' Read from settings only on the first request; on postbacks this field keeps its default of 0
    ''' when passed to gf_GetDataTable.
    ''' </summary>
    Dim fs_MaxRecords As Integer
    ''' <summary>
    ''' Set only by the sort handler just before it refills the grid; a new page instance on each
    ''' request starts it empty again.
    ''' </summary>
    Dim sortField As String = String.Empty

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' A mismatch between the stored ID and the current session ID ends the request through
        ' Response.End, before any label or query uses session data.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        Page.Title = Session("Client_CustomLabel") & " History"
        lblClientHistory.Text = Session("Client_CustomLabel") & " History"

        ' Appending "" turns a missing session value into an empty string, so the header changes
        ' only when a custom project label exists.
        If Session("gs_Project_CusLabels_0") & "" <> "" Then
            grdClientHistory.Columns(gp_GetCellIndex(grdClientHistory, "ProjectID")).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
        End If

        ' The client ID and name labels are filled when the client data is set.
        If Session("cClientID") & "" <> "" OrElse Session("cClientCompany") & "" <> "" Then
            If Session("cClientID") & "" <> "" Then
                lblClientID.Text = Session("Client_CustomLabel") & " ID : " & Session("cClientID")
            End If
            If Session("cClientCompany") & "" <> "" Then
                lblClientName.Text = Session("Client_CustomLabel") & " Name : " & Session("cClientCompany")
            End If
        End If

        grdClientHistory.ShowFooter = True

        If Not Page.IsPostBack Then
            gp_FillNumofGridRowsDropdown(ddRows)
            fs_MaxRecords = CInt(gf_GetSettings(Session("cnGlobal"), "MAX_RECORDS", Session("MaximumRecords"), False, "", False))
            ' The total restarts at 0 before fp_FillHistoryGrid adds the fetched amounts;
            ' postbacks never reset or re-add it.
            Session("TotAmt") = 0
            fp_FillHistoryGrid()
        End If
        ' Runs on every request, so postbacks redisplay the total stored on the first load.
        lblTotAmt.Text = "Total: " & Format(Session("TotAmt"), "C")

    End Sub
    Private Sub fp_FillHistoryGrid(Optional PageNumber As Integer = 0)

        Try

            Dim ds As DataSet
            Dim dt As DataTable
            Dim strsql_invoice As String
            Dim strsql_payments As String
            Dim strsql_Retainer As String
            Dim strsql_Credit As String
            Dim strsql_Debit As String
            Dim strsql_Writeoff As String
            Dim strsql_APRetainer As String

            Dim row_count As Integer
            Dim viewSource As DataView
            Dim VirtualCount As Integer

            dt = Nothing

            ds = New DataSet

            If PageNumber = 0 Then
                grdClientHistory.CurrentPageIndex = 0
            Else
                grdClientHistory.CurrentPageIndex = PageNumber
            End If

            ' The page size follows the rows dropdown, which must already be filled for
            ' SelectedValue to hold a number.
            grdClientHistory.PageSize = ddRows.SelectedValue

            'Invoice
            Dim strSQL_Where As String
            ' Single quotes are doubled so an ID such as A'B stays one SQL string literal; every
            ' UNION branch reuses this client filter.
            strSQL_Where = " AND (TransactionTable.ClientID='" & Replace(Session("cClientID") & "", "'", "''") & "') "

            ' Invoices are transaction rows without a PayID, shown at their billed amount as
            ' positive values.
            strsql_invoice = "SELECT ' Invoice' AS TranType, TransactionTable.InvoiceDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, TransactionTable.TransactionInvBillAmt AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.TransactionID AS TranID, TransactionTable.ClientID "
            strsql_invoice = strsql_invoice & "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID=Payment.PayID "
            strsql_invoice = strsql_invoice & " WHERE (((TransactionTable.PayID) Is Null) " & strSQL_Where & " ) "

            'Regular Payment
            strsql_payments = " UNION "
            ' Payments are stored as negatives, so a 200 payment against a 500 invoice adds -200.
            ' Methods 3, 6 and 4 are left out here because the credit, debit and write-off
            ' branches list them.
            strsql_payments = strsql_payments & "SELECT '.   Payment' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, -1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.PayID AS TranID, TransactionTable.ClientID "
            strsql_payments = strsql_payments & " FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strsql_payments = strsql_payments & " WHERE (((TransactionTable.PayID) Is Not Null) " & strSQL_Where & " ) AND (Payment.PayMethod<>'3') AND (Payment.PayMethod<>'6') AND (Payment.PayMethod<>'4')"

            'Retainer Repayment
            strsql_Retainer = "UNION "
            ' Retainer applied at invoicing is dated by the invoice date, kept positive, and
            ' listed only when the applied amount is above 0.
            strsql_Retainer = strsql_Retainer & "SELECT '.   Retainer Applied' AS TranType, TransactionTable.InvoiceDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, TransactionTable.InvRetainerAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.TransactionID AS TranID, TransactionTable.ClientID "
            strsql_Retainer = strsql_Retainer & "FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID=Payment.PayID "
            strsql_Retainer = strsql_Retainer & " WHERE (((TransactionTable.PayID) Is Null) AND (TransactionTable.InvRetainerAmtApplied>0) " & strSQL_Where & " ) "

            'Retainer Repayment from  Employee Unbilled
            strsql_APRetainer = " UNION "
            ' Rows paid with method A are listed as retainer used, with the applied amount kept
            ' positive.
            strsql_APRetainer = strsql_APRetainer & "SELECT '.   Retainer Used' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.PayID AS TranID, TransactionTable.ClientID "
            strsql_APRetainer = strsql_APRetainer & " FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strsql_APRetainer = strsql_APRetainer & " WHERE ((Payment.PayMethod = 'A') AND ((TransactionTable.PayID) Is Not Null) " & strSQL_Where & " ) "

            ' Credit 
            strsql_Credit = " UNION "
            ' Method 3 rows are shown as credits, negated like payments.
            strsql_Credit = strsql_Credit & "SELECT '.   Credit' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, -1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.PayID AS TranID, TransactionTable.ClientID "
            strsql_Credit = strsql_Credit & " FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strsql_Credit = strsql_Credit & " WHERE (((TransactionTable.PayID) Is Not Null) " & strSQL_Where & " ) AND (Payment.PayMethod='3')"

            ' Debit 
            strsql_Debit = " UNION "
            ' Method 6 rows are shown as debits, also negated.
            strsql_Debit = strsql_Debit & "SELECT '.   Debit' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, -1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.PayID AS TranID, TransactionTable.ClientID "
            strsql_Debit = strsql_Debit & " FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strsql_Debit = strsql_Debit & " WHERE (((TransactionTable.PayID) Is Not Null) " & strSQL_Where & " ) AND  (Payment.PayMethod='6')"

            ' Write-off
            strsql_Writeoff = " UNION "
            ' Method 4 rows are shown as write-offs, also negated.
            strsql_Writeoff = strsql_Writeoff & "SELECT '.   Writeoff' AS TranType, Payment.PayDate AS TranDate, TransactionTable.TransactionInvNum AS Invoice, -1*TransactionTable.TransactionPayAmtApplied AS Amount, TransactionTable.ProjectID AS ProjectID, TransactionTable.PayID AS TranID, TransactionTable.ClientID "
            strsql_Writeoff = strsql_Writeoff & " FROM TransactionTable LEFT JOIN Payment ON TransactionTable.PayID = Payment.PayID "
            strsql_Writeoff = strsql_Writeoff & " WHERE (((TransactionTable.PayID) Is Not Null) " & strSQL_Where & " ) AND  (Payment.PayMethod='4')"

            ' The count covers the full union, not one page, so the pager can offer every page.
            ' UNION drops exactly identical rows, so two matching lines count once.
            row_count = gf_GetDataTable2(Session("cnGlobal"), strsql_invoice & strsql_payments & strsql_Retainer & strsql_APRetainer & strsql_Credit & strsql_Debit & strsql_Writeoff, True).Rows.Count

            If Not IsNothing(row_count) Or row_count < 1 Then
                VirtualCount = row_count
            Else
                VirtualCount = 1
            End If

            grdClientHistory.VirtualItemCount = VirtualCount

            ' With no rows the grid is not rebound and keeps whatever it showed before.
            If VirtualCount > 0 Then
                grdClientHistory.Visible = True
            Else
                Exit Sub
            End If

            If Not Page.IsPostBack Then
                ' Only the first load adds up Amount over the returned rows. For example, an
                ' invoice of 500 and a payment of -200 give a total of 300.
                dt = gf_GetDataTable(Session("cnGlobal"), strsql_invoice & strsql_payments & strsql_Retainer & strsql_APRetainer & strsql_Credit & strsql_Debit & strsql_Writeoff, PageNumber, ddRows.SelectedValue, fs_MaxRecords, True)

                For I = 0 To dt.Rows.Count - 1
                    Session("TotAmt") = Session("TotAmt") + dt.Rows(I).Item("Amount")
                Next
            Else
                ' Postbacks ask for the union already ordered by invoice and date before the page
                ' of rows is fetched.
                dt = gf_GetDataTable(Session("cnGlobal"), strsql_invoice & strsql_payments & strsql_Retainer & strsql_APRetainer & strsql_Credit & strsql_Debit & strsql_Writeoff & " ORDER BY Invoice, TranDate", PageNumber, ddRows.SelectedValue, fs_MaxRecords, False)
            End If

            viewSource = dt.DefaultView
            ' The default view order groups each invoice's lines by date; a requested sort field
            ' replaces it below.
            viewSource.Sort = "Invoice, TranDate"
            If sortField <> "" Then
                ' The direction comes from fp_toggle, which is inverted after each use, so
                ' repeated sorts alternate between DESC and ASC.
                If fp_toggle Then
                    viewSource.Sort = sortField & " DESC "
                Else
                    viewSource.Sort = sortField & " ASC "
                End If
                fp_toggle = Not fp_toggle
            End If

            grdClientHistory.DataSource = viewSource
            grdClientHistory.DataBind()

        Catch ex As Exception
            ' On any failure the error is logged and the browser shows an alert; the grid is not
            ' rebound.
            gp_LogExceptionHandler(ex, False, "")
            Page.ClientScript.RegisterStartupScript(GetType(ClientHistory), "History Error", "<script language=Javascript> alert('The history could not be loaded.'); </script>")
        End Try

    End Sub

    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click

        ' Errors in this handler are ignored so the close script can still be registered.
        On Error Resume Next

        MaintainScrollPositionOnPostBack = False
        ' The script block runs when the returned page loads and closes the browser window.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ClientHistory), "Close Window", "<script language=Javascript> window.close(); </script>")

    End Sub

    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click

        On Error Resume Next

        ' Does the same as the image close button.
        MaintainScrollPositionOnPostBack = False
        Page.ClientScript.RegisterClientScriptBlock(GetType(ClientHistory), "Close Window", "<script language=Javascript> window.close(); </script>")

    End Sub
    Protected Sub grdClientHistory_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles grdClientHistory.ItemDataBound
        ' Trim removes the leading space of the ' Invoice' label so invoice rows get the highlight
        ' colour.
        If e.Item.Cells(0).Text.Trim() = "Invoice" Then
            e.Item.BackColor = System.Drawing.Color.AliceBlue
        End If
        ' An invoice number of "0" marks a retainer line: the number is blanked, the type cell
        ' reads Retainer, and the {CLIENT RETAINER} project shows as Retainer (C).
        If e.Item.Cells(gp_GetCellIndex(grdClientHistory, "Invoice")).Text = "0" Then
            If e.Item.Cells(gp_GetCellIndex(grdClientHistory, "ProjectID")).Text = "{CLIENT RETAINER}" Then
                e.Item.Cells(gp_GetCellIndex(grdClientHistory, "ProjectID")).Text = "Retainer (C)"
            End If
            e.Item.Cells(gp_GetCellIndex(grdClientHistory, "Invoice")).Text = ""
            e.Item.Cells(0).Text = "Retainer"
        End If
    End Sub
    Protected Sub grdClientHistory_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles grdClientHistory.SortCommand

        sortField = e.SortExpression
        ' Refills the current page so the sort applies without moving back to page one.
        fp_FillHistoryGrid(grdClientHistory.CurrentPageIndex)

    End Sub
    Protected Sub grdClientHistory_PageIndexChanged(source As Object, e As DataGridPageChangedEventArgs) Handles grdClientHistory.PageIndexChanged
        ' The new index must be set before the refill, which reads CurrentPageIndex to fetch that
        ' page.
        grdClientHistory.CurrentPageIndex = e.NewPageIndex
        fp_FillHistoryGrid(grdClientHistory.CurrentPageIndex)
    End Sub
    Protected Sub ddRows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddRows.SelectedIndexChanged
        ' Going back to page one keeps the index inside the page count for the new page size.
        grdClientHistory.CurrentPageIndex = 0
        grdClientHistory.PageSize = ddRows.SelectedValue
        fp_FillHistoryGrid(grdClientHistory.CurrentPageIndex)
    End Sub

    Protected Sub grdClientHistory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grdClientHistory.SelectedIndexChanged
        ' Passes the selected grid row to gp_ShowInvoicePayment.
        gp_ShowInvoicePayment(grdClientHistory.SelectedItem)
    End Sub

End Class
