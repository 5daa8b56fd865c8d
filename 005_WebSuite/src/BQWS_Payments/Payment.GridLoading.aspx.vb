' Fills the two payment grids on the Payment page from one shared business object, Obj_BL_Payment.
' Its filter properties are set from the client/invoice text box and the project text box,
' according to the chosen view mode. GridPLoad loads the apply-payments grid of invoices and pages
' it by the rows drop-down. GridPreviousPaymentsLoad loads earlier payments, caches them in
' Session and may bind them through a stored per-user sort. Both write the retainer and balance
' totals from the same object into the page's currency text boxes, using the session's decimal
' places, and the two layout routines set the column headers, some from session custom labels.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports BQAccounting2009
Imports System.Data.OleDb
Imports System.Web.Security.AntiXss
Imports BQTimeLock2017Netx64
Imports System.Web.Services
Imports WebSuite.BQENUMS
Imports System.Web.DynamicData
Imports System.BQ_Configurations
Imports System.BQAccounting2017
Imports WebSuite.BQ_EMAIL
Imports BQAccounting2017

Namespace BQWS_Payments
#Region "Payments"
    Partial Public Class Payment
        Inherits BasePage



#Region "Methods"
        ''' <summary>
        ''' Loading data in the apply payments grid
        ''' </summary>
        ''' <param name="ViewBy">Determines whether invoices are retrieved by client, invoice, project or reference number</param>
        ''' <param name="pIsPreviousPayment">If true, paid invoices are not hidden</param>
        Private Sub GridPLoad(ByVal ViewBy As BQWS_ViewBY, Optional ByVal pIsPreviousPayment As Boolean = False)

            ' dt is declared outside the Try so the Catch block can rebind whatever was retrieved;
            ' it is still Nothing if the failure happened before retrieval.
            Dim dt As DataTable = Nothing
            Try

                ' The view mode is stored first, and the branches below fill only the filter that
                ' matches it; a blank text box leaves the object's earlier value for that filter
                ' unchanged.
                Obj_BL_Payment.ViewBy = ViewBy

                If ViewBy = BQWS_ViewBY.Client Then

                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim()
                    End If

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Invoice Then

                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.InvoiceNo = txtInv_ClientID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Project Then

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.ReferenceNum Then
                    ' Reference lookups also need the reference field name kept in ViewState under
                    ' "lsReferenceField", which is set next to the number itself.
                    Obj_BL_Payment.ReferenceMethod = CStr(ViewState("lsReferenceField"))
                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.ReferenceNum = txtInv_ClientID.Text.Trim()
                    End If

                End If


                ' When previous payments are being shown, paid invoices are always included,
                ' whatever the check box says.
                If pIsPreviousPayment Then
                    Obj_BL_Payment.HidePaidInvoices = False
                Else
                    Obj_BL_Payment.HidePaidInvoices = chkHidePaidInvoices.Checked
                End If

                ' The grid's current page index is passed before binding so the business object
                ' returns the matching page.
                Obj_BL_Payment.CurrentPage = grdApplyPayments.CurrentPageIndex


                ' The rows drop-down sets the grid's page size, which is then copied to the
                ' business object so both page the same way; a non-numeric selected value throws
                ' here and is logged by the Catch.
                grdApplyPayments.PageSize = CInt(ddRows.SelectedValue)


                Obj_BL_Payment.PageSize = grdApplyPayments.PageSize
                Obj_BL_Payment.MaximumRecords = CInt(Session("MaximumRecords"))
                ' The session user ID is upper-cased before it is used as the employee filter.
                Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper
                Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")

                ' The filters are applied a second time. This pass also sets ProjectID for the
                ' invoice and reference views and fills in a missing client.
                If ViewBy = BQWS_ViewBY.Client Then

                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim()
                    End If

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Invoice Or ViewBy = BQWS_ViewBY.ReferenceNum Then

                    If ViewBy = BQWS_ViewBY.ReferenceNum Then
                        Obj_BL_Payment.ReferenceMethod = CStr(ViewState("lsReferenceField"))
                    End If
                    If txtInv_ClientID.Text <> String.Empty Then
                        If ViewBy = BQWS_ViewBY.Invoice Then
                            Obj_BL_Payment.InvoiceNo = txtInv_ClientID.Text.Trim()
                        Else
                            Obj_BL_Payment.ReferenceNum = txtInv_ClientID.Text.Trim()
                        End If
                    End If

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                        ' When a project is given but no client is known yet (empty or Nothing),
                        ' the client is looked up from the project through GetProjectClient.
                        If Obj_BL_Payment.ClientID = "" Or IsNothing(Obj_BL_Payment.ClientID) Then
                            Obj_BL_Payment.ClientID = Obj_BL_Payment.GetProjectClient
                        End If
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Project Then

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()

                        ' In project view the client text box supplies ClientID only when none is
                        ' set already; And evaluates both sides.
                        If txtInv_ClientID.Text <> String.Empty And Obj_BL_Payment.ClientID = "" Then
                            Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim()
                        End If
                    End If

                End If


                ' The retainer and balance totals are read from the business object after its
                ' filters are set and before the detail rows are retrieved. Each is formatted with
                ' the session's decimal places.
                txtProjectRetainerAvailable.Text = FormatCurrency(Obj_BL_Payment.ProjectRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtClientRetainerAvailable.Text = FormatCurrency(Obj_BL_Payment.ClientRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtPPRA.Text = FormatCurrency(Obj_BL_Payment.ParentProjectRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtBalance.Text = FormatCurrency(Obj_BL_Payment.NetBalance, CType(Session("DecimalPlacesForAmounts"), Integer))

                dt = Obj_BL_Payment.RetrievePaymentDetails()
                grdApplyPayments.DataSource = Nothing
                grdApplyPayments.DataSource = dt
                grdApplyPayments.DataBind()


            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
                ' An HttpException with the page index at or past the page count (for example
                ' index 5 when only 3 pages exist) is handled by returning to the first page and
                ' rebinding the same table. Other exceptions are only logged.
                If (TypeOf ex Is HttpException) AndAlso grdApplyPayments.CurrentPageIndex >= grdApplyPayments.PageCount Then
                    grdApplyPayments.CurrentPageIndex = 0
                    grdApplyPayments.DataSource = dt
                    grdApplyPayments.DataBind()

                End If
            Finally

            End Try

        End Sub

        ''' <summary>
        ''' Sets ViewBy inside each branch, so a view value that matches no branch leaves the
        ''' object's ViewBy as it was. The page size comes from the grid's own setting, not from the
        ''' rows drop-down.
        ''' </summary>
        Private Sub GridPreviousPaymentsLoad(ByVal ViewBy As BQWS_ViewBY)

            Dim dt As DataTable = Nothing
            Try


                If ViewBy = BQWS_ViewBY.Client Then

                    Obj_BL_Payment.ViewBy = BQWS_ViewBY.Client

                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.ClientID = txtInv_ClientID.Text.Trim()
                    End If

                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Invoice Then

                    Obj_BL_Payment.ViewBy = BQWS_ViewBY.Invoice
                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.InvoiceNo = txtInv_ClientID.Text.Trim()
                    End If

                ElseIf ViewBy = BQWS_ViewBY.Project Then

                    Obj_BL_Payment.ViewBy = BQWS_ViewBY.Project
                    If txtProjectID.Text <> String.Empty Then
                        Obj_BL_Payment.ProjectID = txtProjectID.Text.Trim()
                    End If
                ElseIf ViewBy = BQWS_ViewBY.ReferenceNum Then

                    Obj_BL_Payment.ViewBy = BQWS_ViewBY.ReferenceNum
                    Obj_BL_Payment.ReferenceMethod = CStr(ViewState("lsReferenceField"))
                    If txtInv_ClientID.Text <> String.Empty Then
                        Obj_BL_Payment.ReferenceNum = txtInv_ClientID.Text.Trim()
                    End If

                End If

                ' The void-payments check box decides whether voided payments are returned.
                Obj_BL_Payment.ShowVoidPayments = ChkShowVoidPayments.Checked

                Obj_BL_Payment.PageSize = gridPreviousPayments.PageSize

                Obj_BL_Payment.MaximumRecords = CInt(Session("MaximumRecords"))

                dt = Obj_BL_Payment.RetrievePreviousPayment()

                ' Holds the last valid zero-based page index.
                Dim dblNoOfPages As Int16 = 0

                If dt.Rows.Count > 0 Then
                    ' The last page index is Floor((rows - 1) / page size). With 25 rows and a
                    ' page size of 10 it is Floor(2.4) = 2, so a current index of 3 resets to page
                    ' 0. An empty result skips this check and keeps the current index.
                    dblNoOfPages = Floor((dt.Rows.Count - 1) / gridPreviousPayments.PageSize)
                    If gridPreviousPayments.CurrentPageIndex > dblNoOfPages Then
                        gridPreviousPayments.CurrentPageIndex = 0
                    End If
                End If
                ' The clamped index is passed to the business object after retrieval.
                Obj_BL_Payment.CurrentPage = gridPreviousPayments.CurrentPageIndex
                ' The table is kept in Session so the sorted binding below can read it from there.
                Session("PreviousPayments") = dt
                ' A per-user "Payments_SortOrder" setting, read through the global OleDb
                ' connection in Session, picks the path. If it is present, it is parsed as a
                ' Boolean into fp_toggle and the grid is bound through fp_BindGrid with the stored
                ' "Payments_SortField". If it is empty, the table is bound in the order retrieved.
                Dim ls_SortOrder As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "Payments_SortOrder", "", True, UCase(Session("gs_UserID")), False)
                If ls_SortOrder <> "" Then
                    fp_toggle = CBool(ls_SortOrder)
                    Dim ls_SortField As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "Payments_SortField", "", True, UCase(Session("gs_UserID")), False)
                    fp_BindGrid(CType(Session("PreviousPayments"), DataTable), gridPreviousPayments, ls_SortField)
                Else
                    gridPreviousPayments.DataSource = Nothing
                    gridPreviousPayments.DataSource = dt
                    gridPreviousPayments.DataBind()
                End If

                ' Here the totals are read after retrieval, the reverse of the order used in
                ' GridPLoad.
                txtProjectRetainerAvailable.Text = FormatCurrency(Obj_BL_Payment.ProjectRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtPPRA.Text = FormatCurrency(Obj_BL_Payment.ParentProjectRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtClientRetainerAvailable.Text = FormatCurrency(Obj_BL_Payment.ClientRetainerAvailable, CType(Session("DecimalPlacesForAmounts"), Integer))
                txtBalance.Text = FormatCurrency(Obj_BL_Payment.NetBalance, CType(Session("DecimalPlacesForAmounts"), Integer))

            Catch ex As Exception
                ' Errors are only logged, including a Nothing result whose Rows access fails or a
                ' sort setting that CBool cannot parse; there is no page reset here as in
                ' GridPLoad.
                gp_LogExceptionHandler(ex, False, "")
            Finally
                ' Only the local reference is dropped; the table stays reachable through
                ' Session("PreviousPayments").
                If dt IsNot Nothing Then
                    dt = Nothing
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Sets headers for columns 1 to 6 of the previous-payments grid; column 0 keeps its
        ''' existing header.
        ''' </summary>
        Private Sub InitializeLayoutGridPayment()

            With gridPreviousPayments

                .Columns(1).HeaderText = "Invoice"
                .Columns(2).HeaderText = "Pay ID"
                ' The client column header is the session's client custom label followed by " ID".
                .Columns(3).HeaderText = Session("Client_CustomLabel") & " ID"
                .Columns(4).HeaderText = "Date"
                .Columns(5).HeaderText = "Amount"
                .Columns(6).HeaderText = "Applied"

            End With

        End Sub

        ''' <summary>
        ''' Sets headers for all twelve invoice columns, indexes 0 to 11; the grid must have at
        ''' least that many columns, or the indexer throws.
        ''' </summary>
        Private Sub InitializeLayoutGridInvoices()

            With grdApplyPayments

                .Columns(0).HeaderText = "Apply"
                .Columns(1).HeaderText = "Amount Applied"
                .Columns(2).HeaderText = "LateFee Applied"
                ' The project ID and name columns both take their label from the session value
                ' "gs_Project_CusLabels_0".
                .Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
                .Columns(4).HeaderText = Session("gs_Project_CusLabels_0") & " Name"
                .Columns(5).HeaderText = "Invoice No"
                .Columns(6).HeaderText = "Invoice Date"
                ' Concatenating with "" turns a missing session value into an empty string, so a
                ' missing or blank custom label falls back to "Net Bill".
                .Columns(7).HeaderText = IIf(Session("NetBill_CustomLabel") & "" = "", "Net Bill", Session("NetBill_CustomLabel"))
                .Columns(8).HeaderText = "Paid"
                .Columns(9).HeaderText = "Balance"
                .Columns(10).HeaderText = "Late Fee"
                .Columns(11).HeaderText = "Foreign"

            End With

        End Sub

#End Region

    End Class
#End Region

End Namespace
