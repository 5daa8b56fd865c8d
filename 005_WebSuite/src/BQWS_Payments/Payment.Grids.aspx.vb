' Handles events for two DataGrids on the payment page: grdApplyPayments, which lists invoices a
' payment can be applied to, and gridPreviousPayments, which lists payments already recorded. Init
' handlers set currency formats from the session's decimal places. ItemDataBound handlers wire
' client-side script to each invoice row and turn pay-method codes into enum names. Selecting a
' previous payment copies its fields into the entry controls, locks them, and re-marks its invoice
' through fp_SetClearSelection. Session holds the PaymentSecurity flag string and the
' PreviousPayments table; ViewState carries PayID and SelectedInvNum between postbacks.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.DataGrid
Imports WebSuite.EmailClass
Imports WebSuite.iFrameFooter
Imports WebSuite.BQA_BL
Imports System.Web.Security.AntiXss
Imports System.Web
Imports System.Drawing
Imports WebSuite.BQENUMS

Namespace BQWS_Payments
Partial Public Class Payment
    Inherits BasePage

#Region " Event Procedures "

    ''' <summary>
    ''' Rebuilds Session("PayProjects") under the new active-only setting, then reloads the client's
    ''' invoices when the view is by client and a client ID is filled in.
    ''' </summary>
    Private Sub chkShowActiveProjectIDonly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowActiveProjectIDonly.CheckedChanged

        If chkShowActiveProjectIDonly.Checked Then
            Obj_BL_Payment.ShowActiveOnly = True
        Else
            Obj_BL_Payment.ShowActiveOnly = False
        End If
        Obj_BL_Payment.EmployeeID = Session("gs_UserID").ToUpper

        Obj_BL_Payment.SkipEmployeeControl = Session("giPayment_SkipEmployeeControl")
        ' PaymentSecurity is read as a string of single-character flags; the character at index 4
        ' being "0" limits the project list to the current employee's projects.
        If DirectCast(Session("PaymentSecurity"), String).Substring(4, 1) = "0" Then

            Obj_BL_Payment.RetrieveEmployeeProjectsOnly = True
            Session("PayProjects") = Obj_BL_Payment.GetProjects()
        Else

            Session("PayProjects") = Obj_BL_Payment.GetProjects()
        End If

        ' Index 0 of ddViewBy is the client view, as the mapping in
        ' gridPreviousPayments_PageIndexChanged shows. Passing Nothing for sender and e reruns the
        ' client lookup as if the text had been edited.
        If ddViewBy.SelectedIndex = 0 Then
            If txtInv_ClientID.Text.Trim <> "" Then
                txtInv_ClientID_TextChanged(Nothing, Nothing)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Gives the same currency format to each of these four columns. For example,
    ''' DecimalPlacesForAmounts of 2 builds "{0:C2}", so 1234.5 renders with two decimals in the
    ''' current culture's currency style. A column whose header text is not found is skipped.
    ''' </summary>
    Private Sub grdApplyPayments_Init(sender As Object, e As EventArgs) Handles grdApplyPayments.Init

        Dim dgBoundColumn As BoundColumn
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(grdApplyPayments, "Net Bill")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(grdApplyPayments, "Paid")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(grdApplyPayments, "Balance")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(grdApplyPayments, "Foreign")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If
    End Sub

    ''' <summary>
    ''' Only the View_Details command is acted on; any other command name is ignored.
    ''' </summary>
    Private Sub grdApplyPayments_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles grdApplyPayments.ItemCommand
        If e.CommandName = "View_Details" Then
            fp_GetDetails(e)
        End If
    End Sub

    ''' <summary>
    ''' Rebinds at the new page index, then clears the selection so a highlighted row does not carry
    ''' over to the same position on the new page.
    ''' </summary>
    Private Sub grdApplyPayments_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles grdApplyPayments.PageIndexChanged
        grdApplyPayments.CurrentPageIndex = e.NewPageIndex
        RefreshGridP()
        grdApplyPayments.SelectedIndex = -1
    End Sub

    Private Sub grdApplyPayments_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grdApplyPayments.ItemDataBound

        ' Any statement below that fails, such as CDbl on a non-numeric cell or a cast of a
        ' missing control, is skipped and the next statement runs, so a row can end up only partly
        ' wired.
        On Error Resume Next

        ' Only data rows (Item, AlternatingItem, EditItem) are wired; header, footer, pager and
        ' selected rows return at once.
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem

            Case ListItemType.SelectedItem
                Return
            Case Else
                Return
        End Select

        If Not e.Item.FindControl("chkSelInv") Is Nothing Then
            ' Cell 5 holds the invoice number and cell 9 an amount, which is passed as a number to
            ' CheckApplyPayment along with the remaining amount read from txtrem in the browser.
            ' Unchecking a row first asks for confirmation about that invoice.
            DirectCast(e.Item.FindControl("chkSelInv"), CheckBox).Attributes.Add("onclick", "javascript: if(this.checked==false)ShowConfirmation('" & DirectCast(e.Item.FindControl("txtAmntApp"), TextBox).ClientID & "','" & e.Item.Cells(5).Text & "');" & _
                                                            "CheckApplyPayment('" & DirectCast(e.Item.FindControl("chkSelInv"), CheckBox).ClientID & "','" & CDbl(e.Item.Cells(9).Text) & "', document.getElementById('txtrem').value,'" & DirectCast(e.Item.FindControl("txtAmntApp"), TextBox).ClientID & "','" & DirectCast(e.Item.FindControl("imgDetails"), ImageButton).ClientID & "');ShowDetailsIcon();")
        End If
        If Not e.Item.FindControl("imgDetails") Is Nothing Then
            ' The details icon starts hidden on every row; fp_SetClearSelection makes it visible
            ' only on the selected invoice.
            DirectCast(e.Item.FindControl("imgDetails"), ImageButton).Style.Add("visibility", "hidden")
        End If

        If Not e.Item.FindControl("txtAmntApp") Is Nothing Then
            DirectCast(e.Item.FindControl("txtAmntApp"), TextBox).Attributes.Add("onfocus", "javascript:Focused(this)")
            DirectCast(e.Item.FindControl("txtAmntApp"), TextBox).Attributes.Add("onchange", "javascript:ShowConfirmation(this,'" & e.Item.Cells(5).Text & "')")
            DirectCast(e.Item.FindControl("txtAmntApp"), TextBox).Attributes.Add("onkeyup", "javascript:calculate()")
        End If

        ' The flag at index 1 enables the project journal link. Cell 3 supplies the project ID and
        ' cell 5 the invoice number as the link ID.
        If CStr(Session("PaymentSecurity")).Substring(1, 1) = "1" Then ' 1 = active , 0 = Inactive
            Dim mInvoiceNum As String = e.Item.Cells(5).Text
            CType(e.Item.FindControl("lstProjJournal"), LinkButton).Attributes.Remove("href")
            ' The journal opens in Edit mode while a previous payment is being viewed and in New
            ' mode otherwise.
            If obj_PreviousPayment = True Then
                CType(e.Item.FindControl("lstProjJournal"), LinkButton).Attributes.Add("href", "javascript:var Nwnd= window.open('../Project/ProjectJournal.aspx?jProjectID=" & e.Item.Cells(3).Text + "&jLinkID=" & mInvoiceNum + "&JMode=Edit&JType=3','ProjectJournal','status=0,top=200,left=50,toolbar=0,width=980,height=260,scrollbars=0,resizable=0');Nwnd.focus();")
            Else
                CType(e.Item.FindControl("lstProjJournal"), LinkButton).Attributes.Add("href", "javascript:var Nwnd= window.open('../Project/ProjectJournal.aspx?jProjectID=" & e.Item.Cells(3).Text + "&jLinkID=" & mInvoiceNum + "&JMode=New&JType=3','ProjectJournal','status=0,top=200,left=50,toolbar=0,width=980,height=260,scrollbars=0,resizable=0');Nwnd.focus();")
            End If
        End If

        ' A Boolean assigned to HiddenField.Value becomes the string "True" or "False", which
        ' client script reads to tell negative invoices apart.
        If CDbl(e.Item.Cells(mdlWebUI.gp_GetCellIndex(grdApplyPayments, "NetBill")).Text) < 0 Then
            CType(e.Item.FindControl("hdnIsNegativeInvoice"), System.Web.UI.WebControls.HiddenField).Value = True
        Else
            CType(e.Item.FindControl("hdnIsNegativeInvoice"), System.Web.UI.WebControls.HiddenField).Value = False
        End If

    End Sub

    ''' <summary>
    ''' Lays out the invoice grid on every render. On first load it refreshes unless FromRegister is
    ''' set; an unset ViewState entry is Nothing, which compares equal to False, so the refresh
    ''' runs.
    ''' </summary>
    Private Sub grdApplyPayments_PreRender(sender As Object, e As EventArgs) Handles grdApplyPayments.PreRender
        InitializeLayoutGridInvoices()
        If Not Page.IsPostBack Then
            If ViewState("FromRegister") = False Then
                lnkRefresh_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub gridPreviousPayments_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPreviousPayments.Init
        Dim dgBoundColumn As BoundColumn
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(gridPreviousPayments, "Amount")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If
        dgBoundColumn = mdlWebUI.GetColumnByHeaderText(gridPreviousPayments, "Applied")
        If Not dgBoundColumn Is Nothing Then
            dgBoundColumn.DataFormatString = "{0:C" & Session("DecimalPlacesForAmounts") & "}"
        End If

    End Sub

    Protected Sub gridPreviousPayments_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridPreviousPayments.ItemDataBound
        ' Rows whose cell 12 holds "1" are drawn in gray.
        If e.Item.Cells(12).Text = "1" Then
            e.Item.ForeColor = Color.Gray
        End If
        If ((e.Item.ItemType = ListItemType.Item) Or
       (e.Item.ItemType = ListItemType.AlternatingItem) Or
       (e.Item.ItemType = ListItemType.SelectedItem)) Then
            Dim prMethod As BQWS_PayMethod
            ' The stored code "A" maps to UseRetainer, and any other code is cast as a number to
            ' BQWS_PayMethod. The cell then shows the enum name, which
            ' gridPreviousPayments_SelectedIndexChanged parses back.
            If e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "PayMethod")).Text = "A" Then
                prMethod = BQWS_PayMethod.UseRetainer
            Else
                prMethod = CInt(e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "PayMethod")).Text)
            End If

            e.Item.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "PayMethod")).Text = prMethod.ToString
        End If
    End Sub

    ''' <summary>
    ''' Lays out the payment grid every time it binds.
    ''' </summary>
    Private Sub gridPreviousPayments_DataBinding(sender As Object, e As EventArgs) Handles gridPreviousPayments.DataBinding

        InitializeLayoutGridPayment()

    End Sub

    ''' <summary>
    ''' View-by index 0 loads by client, or by project when a project ID is entered. Index 1 always
    ''' loads by project. Indexes 2 and 3 load by project when a project ID is present, otherwise by
    ''' invoice or reference number. Only the index 0 checks trim the text.
    ''' </summary>
    Private Sub gridPreviousPayments_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridPreviousPayments.PageIndexChanged
        gridPreviousPayments.CurrentPageIndex = e.NewPageIndex

        If ddViewBy.SelectedIndex = 0 And CStr(txtProjectID.Text.Trim) = "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Client)
        ElseIf ddViewBy.SelectedIndex = 0 And CStr(txtProjectID.Text.Trim) <> "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Project)
        ElseIf ddViewBy.SelectedIndex = 1 Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Project)
        ElseIf ddViewBy.SelectedIndex = 2 And txtProjectID.Text <> "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Project)
        ElseIf ddViewBy.SelectedIndex = 2 And txtProjectID.Text = "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Invoice)
        ElseIf ddViewBy.SelectedIndex = 3 And txtProjectID.Text <> "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.Project)
        ElseIf ddViewBy.SelectedIndex = 3 And txtProjectID.Text = "" Then
            GridPreviousPaymentsLoad(BQWS_ViewBY.ReferenceNum)
        End If
        gridPreviousPayments.SelectedIndex = -1
        ' The previous-payments panel is shown again after paging, because selecting a row hides
        ' it.
        divPreviousPayment.Style("visibility") = "visible"
        divPreviousPayment.Style("display") = "inline"

    End Sub

    ''' <summary>
    ''' Loads the chosen payment into the entry form and switches the page into view mode. Cell 7 is
    ''' the PayID, kept in the data object, Session and ViewState for later handlers.
    ''' </summary>
    Private Sub gridPreviousPayments_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridPreviousPayments.SelectedIndexChanged

        obj_PreviousPayment = True
        Obj_DL_Payment.PreviousPayId = gridPreviousPayments.SelectedItem.Cells(7).Text

        Session("PrevPayID") = gridPreviousPayments.SelectedItem.Cells(7).Text
        ViewState("PayID") = gridPreviousPayments.SelectedItem.Cells(7).Text

        txtPreviousPayment.Text = gridPreviousPayments.SelectedItem.Cells(2).Text
        txtPaymentDate.Text = gridPreviousPayments.SelectedItem.Cells(4).Text

        ' An empty DataGrid cell renders as "&nbsp;", not as an empty string.
        If gridPreviousPayments.SelectedItem.Cells(8).Text <> "&nbsp;" Then
            txtReference.Text = gridPreviousPayments.SelectedItem.Cells(8).Text
        Else
            txtReference.Text = ""
        End If

        If gridPreviousPayments.SelectedItem.Cells(10).Text <> "&nbsp;" Then
            txtMemo.Text = gridPreviousPayments.SelectedItem.Cells(10).Text
        Else
            txtMemo.Text = ""
        End If

        If gridPreviousPayments.SelectedItem.Cells(6).Text <> "&nbsp;" Then
            ' The amount shown is the total of every row with this PayID across the whole table,
            ' not just this row's applied amount.
            txtAmount.Text = TotalPaymentAmount(ViewState("PayID"))
        End If

        If gridPreviousPayments.SelectedItem.Cells(9).Text <> "&nbsp;" Then
            Dim tMethod As String = gridPreviousPayments.SelectedItem.Cells(9).Text
            ' Cell 9 holds the enum name written during ItemDataBound. Enum.Parse turns it back
            ' into the enum, and CStr yields its number. Both branches select the value minus one,
            ' so 10 selects index 9 and 3 selects index 2.
            Dim prMethod As String = CStr(System.[Enum].Parse(GetType(BQWS_PayMethod), tMethod))
            If prMethod = "10" Then
                ddPayMethod.SelectedIndex = 9
            Else
                ddPayMethod.SelectedIndex = CInt(prMethod) - 1
            End If

        End If
        ' The client of the selected payment is kept for later NSF handling.
        ViewState("ClientIDForNSF") = gridPreviousPayments.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "ClientID")).Text

        If ddViewBy.SelectedValue = "Client" Then
            txtInv_ClientID.Text = CStr(gridPreviousPayments.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "ClientID")).Text)
            Obj_DL_Payment.ViewBy = BQWS_ViewBY.Client
        ElseIf ddViewBy.SelectedValue = "Project" Then
            txtProjectID.Text = gridPreviousPayments.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridPreviousPayments, "ProjectID")).Text
            Obj_DL_Payment.ViewBy = BQWS_ViewBY.Project
        ElseIf ddViewBy.SelectedValue = "Invoice" Then
            Obj_DL_Payment.ViewBy = BQWS_ViewBY.Invoice
        ElseIf ddViewBy.SelectedValue = "Reference" Then
            Obj_DL_Payment.ViewBy = BQWS_ViewBY.ReferenceNum
        End If

        If txtInv_ClientID.Text <> String.Empty Then
            Obj_DL_Payment.ClientID = CStr(Me.txtInv_ClientID.Text.Trim)
        End If
        If txtProjectID.Text <> String.Empty Then
            Obj_DL_Payment.ProjectID = CStr(Me.txtProjectID.Text.Trim)
        End If

        ' The retainer amount is written to a label so client script can read it.
        Dim amnt As Double = Obj_DL_Payment.GetRetainerPaymentPaid 'Retainer balance
        lblJsRtn.Text = amnt

        ViewState("SelectedInvNum") = gridPreviousPayments.SelectedItem.Cells(1).Text
        hdnPaymentSavedMode.Value = "False"
        lnkDeleteAndReenter.Enabled = True
        ' Payments dated on or before the company closing date cannot be voided or deleted. Their
        ' links only show an alert and return false, which cancels the postback.
        If CDate(gridPreviousPayments.SelectedItem.Cells(4).Text) <= Session("gs_ClosingDate") Then
            lnkDelete.Attributes.Remove("onclick")
            lnkVoid.Attributes.Remove("onclick")
            lnkVoid.Attributes.Add("onclick", "javascript:alert('Payments with date prior to the closing date cannot be made Void.');return false;")
            lnkDelete.Attributes.Add("onclick", "javascript:alert('Payments with date prior to the closing date cannot be deleted.');return false;")
            hdnCompanyClosingDateExpired.Value = "True"
        Else
            lnkVoid.Attributes.Add("onclick", "javascript:return DeletePaymentRecord(false);")
            lnkDelete.Attributes.Add("onclick", "javascript:return DeletePaymentRecord(true);")
            If DirectCast(Session("PaymentSecurity"), String) IsNot Nothing Then

                ' The flag at index 2 of PaymentSecurity grants permission to delete.
                If DirectCast(Session("PaymentSecurity"), String).Substring(2, 1) = "1" Then
                    lnkDelete.Enabled = True
                End If
            End If

        End If

        ' Cell 1 is the invoice number and is also stored as SelectedInvNum; the value "0" marks a
        ' payment applied to the retainer.
        chkApplyRet.Checked = CStr(gridPreviousPayments.SelectedItem.Cells(1).Text.Trim) = "0"
        chkApplyRet.Enabled = False
        ' The payment's own fields are locked while it is viewed; Cancel stays enabled so the user
        ' can leave view mode.
        txtMemo.Enabled = False
        lstbxmemo.Enabled = False
        txtAmount.Enabled = False
        ddPayMethod.Enabled = False
        txtReference.Enabled = False
        lstbxReference.Enabled = False
        lnkNew.Enabled = False
        lnkSave.Enabled = False
        lnkCancel.Enabled = True
        chkAutoApply.Checked = False
        chkAutoApply.Enabled = False
        divPreviousPayment.Style("visibility") = "hidden"
        divPreviousPayment.Style("display") = "none"
        lstReporttypes.Items.Clear()
        lstReporttypes.Visible = False
        fp_GetLinkedFilesCount()
        ' The grid is reloaded first so that fp_SetClearSelection can find and mark the row of
        ' SelectedInvNum. The optional argument defaults to False, which leaves every checkbox
        ' disabled.
        fp_LoadGridBySelection(True)
        fp_SetClearSelection(False)
        ' A negative retainer payment is checked for an associated check; otherwise the
        ' association marker is cleared.
        If CDbl(txtAmount.Text) < 0 AndAlso chkApplyRet.Checked Then
            PaymentAssocaitedWithCheck(ViewState("PayID"))
        Else
            hdnIsAssoCheck.Value = String.Empty
        End If



    End Sub

    ''' <summary>
    ''' Sums TransactionPayAmtApplied for every row of Session("PreviousPayments") that matches
    ''' payID. Each amount string is converted to Decimal as it is added. Any exception, including a
    ''' value that will not convert, is logged and gives "".
    ''' </summary>
    Public Function TotalPaymentAmount(payID As String) As String
        Try
            Dim existAmt As Decimal = Decimal.Zero
            Dim CPayID As String

            ' The rows of every grid page (the whole table the grid pages through) are summed.
            ' For example, rows of 100 and 50 under the same PayID give "150".
            For Each itm As DataRow In CType(Session("PreviousPayments"), DataTable).Rows
                CPayID = itm("PayID").ToString
                Dim CAmount As String = itm("TransactionPayAmtApplied").ToString
                If CPayID = payID Then
                    existAmt = Decimal.Add(existAmt, CAmount)
                End If

            Next
            TotalPaymentAmount = existAmt.ToString
            Return TotalPaymentAmount

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' With pClear True, every invoice row is unchecked, its icon hidden and its checkbox enabled.
    ''' With pClear False, the row whose cell 5 equals SelectedInvNum is checked, shows its icon and
    ''' receives txtAmount; the other rows are unchecked. When SelectedInvNum is empty, check marks
    ''' are left as they are, but enablement still follows pEnableGridCheckbox.
    ''' </summary>
    Private Sub fp_SetClearSelection(ByVal pClear As Boolean, Optional ByVal pEnableGridCheckbox As Boolean = False)
        If pClear Then
            For k As Integer = 0 To grdApplyPayments.Items.Count - 1
                CType(grdApplyPayments.Items(k).FindControl("imgDetails"), ImageButton).Style.Add("visibility", "hidden")
                CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Checked = False
                CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Enabled = True
            Next
        Else
            For k As Integer = 0 To grdApplyPayments.Items.Count - 1
                If ViewState("SelectedInvNum") IsNot Nothing AndAlso ViewState("SelectedInvNum") <> String.Empty Then
                    If ViewState("SelectedInvNum") = grdApplyPayments.Items(k).Cells(5).Text Then
                        CType(grdApplyPayments.Items(k).FindControl("imgDetails"), ImageButton).Style.Add("visibility", "visible")
                        CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Checked = True
                        CType(grdApplyPayments.Items(k).FindControl("txtAmntApp"), TextBox).Text = mdlGProc.gf_CleanNumber(CDbl(txtAmount.Text))
                    Else
                        CType(grdApplyPayments.Items(k).FindControl("imgDetails"), ImageButton).Style.Add("visibility", "hidden")
                        CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Checked = False
                    End If
                End If
                If pEnableGridCheckbox = False Then
                    CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Enabled = False
                Else
                    CType(grdApplyPayments.Items(k).FindControl("chkSelInv"), CheckBox).Enabled = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' An invalid payment date is replaced by today's date. When the pay method is Credit Card and
    ''' the flag at index 8 of PaymentSecurity is "0", an alert is shown and nothing is saved.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        lnkNew.Enabled = True
        If Not IsDate(txtPaymentDate.Text) Then
            txtPaymentDate.Text = Today
            txtPaymentDate.Text = gf_ConvertDateToString(Today.Day, Today.Month, Today.Year)
        End If

        If ddPayMethod.SelectedValue = "Credit Card" AndAlso DirectCast(Session("PaymentSecurity"), String).Substring(8, 1) = "0" Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(Payment), "Alert Message", "<script language=Javascript>BRINOMEXShowModalAlert('Payment','Cannot save Payment, Please! check your security permissions'); </script>")
            Exit Sub
        End If

        ' Only a successful SavePayment resets the form. The pending transaction and payment
        ' tables are cleared so the next entry starts empty, and hdnPaymentSavedMode "True" tells
        ' client script the payment was saved.
        If SavePayment() Then
            fp_PostSaveOperations()
            ViewState("dt_TransactionTable") = Nothing
            ViewState("dt_PaymentTable") = Nothing
            txtAmount.Text = String.Empty
            lnkSave.Enabled = False
            txtReference.Text = String.Empty
            txtrem.Text = String.Empty
            txtPreviousPayment.Text = String.Empty
            txtMemo.Text = String.Empty
            lnkCancel.Enabled = False
            hdnPaymentSavedMode.Value = "True"
            hdnShowWriteCheck.Value = ""
            fp_SaveDisplaySettings()

        End If
    End Sub

#End Region

End Class
End Namespace
