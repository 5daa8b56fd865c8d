' Binds the pay-bills and previous-payments grids of the page and decorates their rows, footers
' and client-side controls. fp_FillGridPayBills loads bills, keeps those still owing, keeps the
' page index in range, binds a plain or sorted view, caches the result in ViewState and refreshes
' the bank balance. The row-bound handlers add up totals in ViewState keys that fp_ResetViewState
' zeroes, and they write those totals into the footers, so the totals must be reset before each
' paging or sorting rebind. fp_ExcludeRemExpense builds the fs_ELID list from excluded expense
' rows. fp_AdaptInvoicePayment_gridMode marks bills listed in fPaidVBString as paid and then
' clears that state.
Imports System.Data.SqlClient
Imports System.Data

Partial Public Class PayVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Loads bills through GetPayBillsTable, which gets a schema-only table when lb_schemaonly is
    ''' True and is filtered by unPaidInClause. An empty sortExp binds rows in loaded order. Any
    ''' exception is logged and not rethrown, so the grid keeps whatever it showed before.
    ''' </summary>
    Private Sub fp_FillGridPayBills(Optional ByVal lb_schemaonly As Boolean = False, Optional ByVal sortExp As String = "", Optional ByVal unPaidInClause As String = "")
        Try
            Dim PayBillsTable As DataTable

            PayBillsTable = GetPayBillsTable(lb_schemaonly, unPaidInClause)
            'To AVOid displaying invoice having all of the payment and to avoid -ve amount for 
            'invoice which are paid in multiple check issue. 
            If PayBillsTable.Rows.Count > 0 Then
                ' CopyToDataTable throws on an empty row array, so the length is checked before
                ' copying the rows with a positive Amount Due.
                Dim drs As DataRow() = PayBillsTable.Select("[Amount Due] > 0")
                If drs.Length > 0 Then
                    PayBillsTable = drs.CopyToDataTable
                Else
                    ' When every row is fully paid, a schema-only table is loaded again so the
                    ' grid binds its columns with no rows instead of showing the paid bills.
                    PayBillsTable = GetPayBillsTable(True, "")
                End If
            End If
            
            gridPayBills.VirtualItemCount = PayBillsTable.Rows.Count
            ' PageSize takes the row-count dropdown value through an implicit string-to-number
            ' conversion.
            gridPayBills.PageSize = ddRows.SelectedValue

            Dim MaxPageIndex As Int16 = 0
            If PayBillsTable.Rows.Count > 0 Then
                ' Example: 45 rows at page size 20 gives Floor(44 / 20) = 2, so pages 0 to 2
                ' exist; a current index of 3, left from a larger earlier result, is reset to 0.
                MaxPageIndex = Math.Floor((PayBillsTable.Rows.Count - 1) / (gridPayBills.PageSize))
                If gridPayBills.CurrentPageIndex > MaxPageIndex Then
                    gridPayBills.CurrentPageIndex = 0
                End If
            End If
            If sortExp = "" Then
                gridPayBills.DataSource = Nothing
                gridPayBills.DataSource = PayBillsTable
                gridPayBills.DataBind()
                ' The bound table is cached under PayGridBillsTable so later postbacks can reuse
                ' the rows that are on screen.
                ViewState("PayGridBillsTable") = PayBillsTable
            Else
                Dim DV As Data.DataView = Nothing
                DV = PayBillsTable.DefaultView
                If sortExp <> "" Then
                    DV.Sort = sortExp
                End If

                gridPayBills.DataSource = Nothing
                gridPayBills.DataSource = DV
                gridPayBills.DataBind()
                ' ToTable stores the rows in the sorted view's order, so the cached table matches
                ' what the grid displays.
                ViewState("PayGridBillsTable") = DV.ToTable
            End If

            ' The bank balance is refreshed after every successful bind.
            fp_GetBankBalance()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    '//  Purpose:To generate Expense ID list of Non Reiminsible Exclude Record
    '/////////////////////////////////////////////////////////////////////////

    Private Sub fp_ExcludeRemExpense()
        Try
            ' fs_ELID is cleared on each call, so the list reflects only the current contents of
            ' f_dtExplog.
            fs_ELID = ""
            If f_dtExplog IsNot Nothing Then
                If f_dtExplog.Rows.Count <> 0 Then
                    Dim NRdrs As DataRow()
                    ' Only rows whose Exclude column is 1 add an ID.
                    NRdrs = f_dtExplog.Select("Exclude=1")
                    For i As Integer = 0 To NRdrs.Length - 1
                        Select Case UCase(Session("gs_DataProvider"))
                            ' The JET provider gets {guid {...}} literals and every other provider
                            ' gets quoted braced strings; for IDs a and b on a non-JET provider
                            ' the result is " '{a}', '{b}'".
                            Case "JET"
                                If fs_ELID = "" Then
                                    fs_ELID = " {guid {" & NRdrs(i).Item("ELID").ToString & "}}"
                                Else
                                    fs_ELID = fs_ELID & ", {guid {" & NRdrs(i).Item("ELID").ToString & "}}"
                                End If
                            Case Else
                                If fs_ELID = "" Then
                                    fs_ELID = " '{" & NRdrs(i).Item("ELID").ToString & "}'"
                                Else
                                    fs_ELID = fs_ELID & ", " & "'{" & NRdrs(i).Item("ELID").ToString & "}'"
                                End If
                        End Select
                    Next
                End If
            End If

            ' With no excluded rows, the value becomes two single quotes so fs_ELID is never blank
            ' for its users.
            If fs_ELID.Trim = "" Then
                fs_ELID = "''"
            End If
        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' pdt is filtered to bills named in fPaidVBString; each match gets Pay set to -1 and Pay
    ''' Amount copied from the fdt_PaidVB row whose VBID equals its VendorBillID.
    ''' </summary>
    Private Sub fp_AdaptInvoicePayment_gridMode(ByRef pdt As DataTable)
        Try
            Dim strWhere As String
            ' fPaidVBString is split on spaces, empty pieces are skipped and braces are stripped,
            ' so "{A} {B}" becomes "VendorBillID ='A' OR VendorBillID ='B' OR ".
            Dim InvoiceID() As String = fPaidVBString.Split(" "c)
            For i As Integer = 0 To InvoiceID.Length - 1
                If InvoiceID(i) = "" Then Continue For
                strWhere += "VendorBillID ='" & InvoiceID(i).Replace("{", "").Replace("}", "") & "' OR "
            Next
            ' Removing from the last " OR " drops the trailing joiner. With no IDs, strWhere stays
            ' Nothing, this call throws, and control goes to the Catch.
            strWhere = strWhere.Remove(strWhere.LastIndexOf(" OR "))

            Dim dv As DataView
            dv = pdt.DefaultView
            ' The filter is set on pdt.DefaultView itself, so it stays on the table's default view
            ' after this method returns.
            dv.RowFilter = strWhere
            For i As Integer = 0 To dv.Count - 1
                dv(i)("Pay") = -1
                ' Index (0) takes the first matching row, which requires fdt_PaidVB to hold a row
                ' for every filtered bill.
                dv(i)("Pay Amount") = fdt_PaidVB.Select("VBID='" & dv(i)("VendorBillID").ToString & "'")(0).Item("PayAmt")
            Next
            'delete values after payment, not to interfere in edit mode
            fPaidVBString = ""
            fdt_PaidVB.Dispose()
        Catch ex As Exception
            ' The Catch repeats the clearing, so the paid state is dropped even when building the
            ' filter or the lookup fails.
            fPaidVBString = ""
            fdt_PaidVB.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Re-attaches client handlers on every render. Typing in the payee, bill-number and
    ''' payment-account boxes calls GetItemsGeneral against EmpVen_Engine.aspx with a lookup name,
    ''' blur hides the lstMatch list, and autocomplete is off so browser suggestions do not cover
    ''' that list.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender

        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/pay_vendor_bills_overview.htm',false);return false;")
        lnkHelpDisCredit.Attributes.Add("onclick", "javascript:DisplayHelp('/discounts_and_credits.htm',false);return false;")

        'getSearchElements
        txtFromPayeeID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','PayeeIDTable','false');")
        txtFromPayeeID.Attributes.Add("autocomplete", "off")
        txtFromPayeeID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtToPayeeID');")

        txtToPayeeID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','PayeeIDTable','false');")
        txtToPayeeID.Attributes.Add("autocomplete", "off")
        txtToPayeeID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtToPayeeID');")

        imgListFromPayeeID.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&showConsultants=True&flts=False','divFullList','txtFromPayeeID',false); ")
        imgListToPayeeID.Attributes.Add("onclick", "javascript:GetFullList('txtBx=2&ReqObj=1&showConsultants=True&flts=False','divFullList','txtToPayeeID',false); ")
        ' The trailing return false stops the image click from posting the page back.
        imgPayAcct.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&FromPayVB=true&PaymentMethod=2&getBalance=true', 'divFullList', 'txtPaymentAcct', false); return false; ")

        txtBillNo.Attributes.Add("autocomplete", "off")
        txtBillNo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtBillNo');")
        txtBillNo.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BillNumberAjax','false');")

        txtPaymentAcct.Attributes.Add("autocomplete", "off")
        txtPaymentAcct.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtPaymentAcct');")
        txtPaymentAcct.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','PaymentAccountsAP',false,'','txtPaymentAcct','undefined','0',false,'',true); return false")
    End Sub

    ''' <summary>
    ''' Only the two credit and discount arguments act; they record the detail kind in
    ''' ViewState("action") before fp_fillCredits runs, and other arguments are ignored.
    ''' </summary>
    Private Sub gridPayBills_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridPayBills.ItemCommand
        Dim sCommand As String = e.CommandArgument.ToString

        If sCommand = "SelectCreditRow" Then
            ViewState("action") = "CreditDetails"
            fp_fillCredits(False)
        ElseIf sCommand = "SelectDiscountRow" Then
            ViewState("action") = "DiscountDetails"
            fp_fillCredits(False)
        End If
    End Sub

    ''' <summary>
    ''' Runs for each row. The sums are kept in ViewState and read by the footer, so they keep
    ''' growing across binds unless fp_ResetViewState zeroes them first.
    ''' </summary>
    Private Sub gridPayBills_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridPayBills.ItemDataBound
        Try
            If Not e.Item.ItemType = ListItemType.Header AndAlso Not e.Item.ItemType = ListItemType.Footer Then
                ' Label texts are parsed with CDec; a non-numeric text throws, and the Catch logs
                ' it and skips the rest of that row's work.
                ViewState("TotalDiscount") += CDec(CType(e.Item.FindControl("lblDiscount"), Label).Text)
                ViewState("TotalCredits") += CDec(CType(e.Item.FindControl("lblCredits"), Label).Text)
                ViewState("TotalAmtDue") += CDec(CType(e.Item.FindControl("lblAmountDue"), Label).Text)
                ViewState("TotalPayAmt") += CDec(CType(e.Item.FindControl("txtPayAmtGrid"), TextBox).Text)
                If DataBinder.Eval(e.Item.DataItem, "VendorBillID") IsNot Nothing Then
                    Dim MaxFileCount As Integer
                    Dim EntryType As mdlGProc.FileAttachmentEntryType = FileAttachmentEntryType.VendorBill
                    ' The tooltip comes from gf_GetLinkFilesCount for this bill's ID and the
                    ' vendor-bill entry type.
                    CType(e.Item.FindControl("imgAttachments"), LinkButton).ToolTip = gf_GetLinkFilesCount(EntryType, DataBinder.Eval(e.Item.DataItem, "VendorBillID").ToString, MaxFileCount)
                    If DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") IsNot Nothing AndAlso DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") & "".ToString <> "0" Then
                        CType(e.Item.FindControl("imgAttachments"), LinkButton).CssClass = "icon-paper-clip"
                    Else
                        CType(e.Item.FindControl("imgAttachments"), LinkButton).CssClass = "icon-paper-clip"
                    End If
                    ' The click opens FileAttach.aspx for this bill and entry type, using window
                    ' options taken from Session.
                    CType(e.Item.FindControl("imgAttachments"), LinkButton).Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FileAttach/FileAttach.aspx?ID=" & DataBinder.Eval(e.Item.DataItem, "VendorBillID").ToString & "&Type=" & EntryType & "','',"  & Session("FileLinkingWindowsOpenParams") & ");Nwnd.focus(); return false;")
                End If

                Dim imgSubmit As Image = e.Item.FindControl("imgSubmit")
                Dim ApprovalLevels As New Hashtable
                Dim StatusColor As String

                ' Status codes 0 to 4 map to tooltip texts, and the icon file is named after the
                ' code itself.
                ApprovalLevels.Add("0", "Un Submitted")
                ApprovalLevels.Add("1", "Submitted")
                ApprovalLevels.Add("2", "Approved")
                ApprovalLevels.Add("3", "Forwarded")
                ApprovalLevels.Add("4", "Rejected")
                If IsNothing(CType(e.Item.FindControl("HdnApprovalSatusValue"), HiddenField)) Then
                    StatusColor = "0"
                Else
                    StatusColor = CType(e.Item.FindControl("HdnApprovalSatusValue"), HiddenField).Value
                End If

                ' Example: a hidden value of "2" shows 2.png with the tooltip Approved. A missing
                ' hidden field counts as "0", and any other value hides the icon.
                Select Case String.Concat(StatusColor, "")
                    Case "1", "2", "3", "4", "0"
                        If Not imgSubmit Is Nothing Then
                            imgSubmit.ImageUrl = "~/Theme/CustomImages/" & StatusColor & ".png"
                            imgSubmit.ToolTip = ApprovalLevels(StatusColor)
                        End If
                    Case Else
                        If Not imgSubmit Is Nothing Then
                            CType(e.Item.FindControl("imgSubmit"), Image).Visible = False
                        End If
                End Select
            End If

            Select Case e.Item.ItemType
                Case ListItemType.Header
                    If Not e.Item.FindControl("chkSelectAllPayBills") Is Nothing Then
                        DirectCast(e.Item.FindControl("chkSelectAllPayBills"), CheckBox).Attributes.Add("onclick", "javascript:selectAllPayBills(); ")
                    End If
                Case ListItemType.Footer
                    ' The footer binds after all item rows, so the accumulated totals are complete
                    ' by the time they are formatted here.
                    If gridPayBills.Items.Count > 0 Then
                        CType(e.Item.FindControl("lblTotalDiscount"), Label).Text = FormatCurrency(ViewState("TotalDiscount").ToString(), gs_DecimalPlaces)
                        CType(e.Item.FindControl("lblTotalCredits"), Label).Text = FormatCurrency(ViewState("TotalCredits").ToString(), gs_DecimalPlaces)
                        CType(e.Item.FindControl("lblTotalAmountDue"), Label).Text = FormatCurrency(ViewState("TotalAmtDue").ToString(), gs_DecimalPlaces)
                        CType(e.Item.FindControl("lblTotalPayAmtGrid"), Label).Text = FormatCurrency(ViewState("TotalPayAmt").ToString(), gs_DecimalPlaces)
                    End If
            End Select

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Totals are zeroed before the rebind so the new page's rows are not added onto the old sums;
    ''' fp_FillGridPayBills then keeps the new index in range.
    ''' </summary>
    Private Sub gridPayBills_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridPayBills.PageIndexChanged
        fp_ResetViewState()

        gridPayBills.CurrentPageIndex = e.NewPageIndex
        fp_FillGridPayBills()
    End Sub

    ''' <summary>
    ''' Zeroes the totals used by both grids' footers and clears the selected bill ID held in the
    ''' hidden field.
    ''' </summary>
    Private Sub fp_ResetViewState()
        ViewState("TotalDiscount") = 0
        ViewState("TotalCredits") = 0
        ViewState("TotalAmtDue") = 0
        ViewState("TotalPayAmt") = 0
        ViewState("TotalPreAmount") = 0 'for previous payment
        hdnSelBillNoVBID.Value = ""
    End Sub

    ''' <summary>
    ''' Vendor and bill number are read from cell positions 3 and 1, so reordering the grid's
    ''' columns changes what is shown here.
    ''' </summary>
    Private Sub gridPayBills_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPayBills.SelectedIndexChanged
        lblVendor.Text = gridPayBills.SelectedItem.Cells(3).Text
        lblBillNo.Text = gridPayBills.SelectedItem.Cells(1).Text

        Dim lblAmt As Label = gridPayBills.SelectedItem.FindControl("lblAmountDue")
        lblAmtDue.Text = lblAmt.Text

        Dim lblDis As Label = gridPayBills.SelectedItem.FindControl("lblDiscount")
        lblDiscount.Text = lblDis.Text
        Dim Creds As String = CType(gridPayBills.SelectedItem.FindControl("lblCredits"), Label).Text
        Dim txtPayAmt As String = CType(gridPayBills.SelectedItem.FindControl("txtPayAmtGrid"), TextBox).Text

        ' The pay amount text goes through gf_ConvertUSNumToGlobalDecimal and then CDbl before it
        ' is displayed.
        lblAmtToPay.Text = CDbl(gf_ConvertUSNumToGlobalDecimal(txtPayAmt))
        txtDiscountAmt.Text = lblDiscount.Text

        GetDiscountAmountDetails()
    End Sub

    Private Sub gridPayBills_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridPayBills.SortCommand
        fp_ResetViewState()
        Dim sortExp As String = ""

        ' Not on an unset entry yields a true value, so the first sort is ascending and each later
        ' sort flips direction, whichever column was clicked.
        ViewState("Toggle") = Not ViewState("Toggle")
        If ViewState("Toggle") = True Then
            ' Brackets let column names that contain spaces, such as Amount Due, work in the sort
            ' expression.
            sortExp = "[" & e.SortExpression & "]" & " ASC"
        Else
            sortExp = "[" & e.SortExpression & "]" & " DESC"
        End If

        ' Sorting reloads the table, and the totals were reset above because the rebind adds them
        ' up again.
        fp_FillGridPayBills(False, sortExp)
    End Sub

    ''' <summary>
    ''' Sums previous payment amounts into TotalPreAmount. The type icon depends on the text in cell
    ''' 3; when both phrases appear, Credit Used wins because it is checked second.
    ''' </summary>
    Private Sub gridPreviousPayments_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridPreviousPayments.ItemDataBound
        Try
            Select Case e.Item.ItemType
                Case ListItemType.Item, ListItemType.EditItem, ListItemType.AlternatingItem
                    ViewState("TotalPreAmount") += CDec(CType(e.Item.FindControl("lblPreAmount"), Label).Text)
                    Dim imgType As ImageButton = e.Item.FindControl("imgType")
                    If (e.Item.Cells(3).Text.Contains("Credit Card")) Then
                        imgType.ImageUrl = "~/Theme/CustomImages/CreditCard.png"
                        imgType.ToolTip = "Credit Card Payment"
                    End If

                    If (e.Item.Cells(3).Text.Contains("Credit Used")) Then
                        imgType.ImageUrl = "~/Theme/CustomImages/CreditUsed.png"
                        imgType.ToolTip = "Credit Used"
                    End If
                Case ListItemType.Footer
                    If gridPreviousPayments.Items.Count > 0 Then
                        ' The accumulated total is converted with gf_ConvertUSNumToGlobalDecimal
                        ' before currency formatting.
                        CType(e.Item.FindControl("lblTotalPreAmount"), Label).Text = _
                        FormatCurrency(gf_ConvertUSNumToGlobalDecimal(ViewState("TotalPreAmount").ToString), gs_DecimalPlaces)
                    End If

            End Select

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub gridPreviousPayments_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridPreviousPayments.PageIndexChanged
        gridPreviousPayments.CurrentPageIndex = e.NewPageIndex
        ' An empty sort expression is passed, so the sort direction chosen earlier is not handed
        ' to the reload.
        fp_FillGridPreviousPayments("")
    End Sub

    Private Sub gridPreviousPayments_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridPreviousPayments.SortCommand
        Dim sortExp As String = ""

        ' This grid has its own TogglePrePay key, so its sort direction alternates separately from
        ' the pay-bills grid.
        ViewState("TogglePrePay") = Not ViewState("TogglePrePay")
        If ViewState("TogglePrePay") = True Then
            sortExp = "[" & e.SortExpression & "]" & " ASC"
        Else
            sortExp = "[" & e.SortExpression & "]" & " DESC"
        End If

        fp_FillGridPreviousPayments(sortExp)
    End Sub

End Class
