#Region " Imports "

Imports System
Imports System.Resources
Imports System.IO
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Web.UI

#End Region

Partial Public Class InvReview
    Inherits BasePage

#Region "Datagrid Related"

    ''' <summary>
    ''' Runs once per grid row as gridIR binds. Data rows (normal, alternating and edit) get
    ''' client-side handlers on the invoice number and template boxes, formatted number and amount
    ''' cells, and job and AR account names looked up from their IDs. The header row gets the
    ''' select-all checkbox handler. Afterwards, any row carrying a DataItem gets template tooltips,
    ''' a hover on joint invoices and, for drafts, a locked invoice number. Several later handlers
    ''' read the controls this method prepares.
    ''' </summary>
    Private Sub gridIR_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridIR.ItemDataBound
        'handles datarow's color code
        Select Case e.Item.ItemType
            ' EditItem is listed with the normal rows, so the row being edited gets the same
            ' wiring and lookups as a display row.
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem
                'Invoice No
                If CType(e.Item.FindControl("txtInvoiceNo"), TextBox) IsNot Nothing Then
                    ' Each row's textbox has its own ClientID, so the script is given that ID to
                    ' act on the right row's invoice number.
                    CType(e.Item.FindControl("txtInvoiceNo"), TextBox).Attributes.Add("onchange", "javascript: txtIsValidInvNo('" & CType(e.Item.FindControl("txtInvoiceNo"), TextBox).ClientID & "');")
                    CType(e.Item.FindControl("txtInvoiceNo"), TextBox).Attributes.Add("onfocus", "javascript: txtBoxFocused('" & CType(e.Item.FindControl("txtInvoiceNo"), TextBox).ClientID & "');")
                    CType(e.Item.FindControl("txtInvoiceNo"), TextBox).Style.Add("width", "72px")
                End If

                'Invoice Template
                If CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox) IsNot Nothing Then
                    ' When the template box is empty, both values stay empty, so the browse window
                    ' opens with blank folder and file parameters.
                    Dim lsCustomPath As String = ""
                    Dim lsCustomRptFile As String = ""
                    If CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Text <> "" Then
                        ' For a template text of "C:\Inv\Std.rpt", the folder becomes "C:\Inv" and
                        ' the file becomes "Std.rpt".
                        lsCustomPath = Path.GetDirectoryName(CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Text)
                        lsCustomRptFile = Path.GetFileName(CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Text)
                    End If

                    ' Returning false from onkeypress blocks typing, so the template can only
                    ' change through the browse window wired below.
                    CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Attributes.Add("onkeypress", "javascript:return false;")
                    Dim strLAType As String = String.Empty
                    ' Cells 32 and 33 hold flags where "-1" means set. The joint flag is tested
                    ' first, so a row with both flags is labelled Joint Invoice.
                    If e.Item.Cells(32).Text = "-1" Then
                        strLAType = "Joint Invoice"
                    ElseIf e.Item.Cells(33).Text = "-1" Then
                        strLAType = "Manual Invoice"
                    Else
                        strLAType = "Standard Invoice"
                    End If

                    ' The check script runs only while the hidden field Hdn_CheckTemplateChange
                    ' holds 'true'. It receives cell 4's text and the invoice type label chosen
                    ' above.
                    CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Attributes.Add("onfocus", "javascript:if (document.getElementById('Hdn_CheckTemplateChange').value=='true'){js_CheckTemplateChange(this,'" & e.Item.Cells(4).Text & "','" & strLAType & "');return false;}")
                    ' Folder and file are escaped into the InvoiceTemplate.aspx query string,
                    ' along with the IDs of the textbox and hidden field the window works with.
                    ' The trailing return false stops the image button from posting back.
                    CType(e.Item.FindControl("cmdBrowseInvTemplate"), ImageButton).Attributes.Add("onclick", "javascript:window.open('InvoiceTemplate.aspx?pInvoiceFolder=" & Uri.EscapeDataString(lsCustomPath) & "&pInvoiceFile=" & Uri.EscapeDataString(lsCustomRptFile) & "&pTextBox=" & CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).ClientID & "&pHdn_ChkTemplateCahnge=" & Hdn_CheckTemplateChange.ClientID & "','InvoiceTempalte1','width=1000px,height=795px,status=0,top=0,left=0,toolbar=0,scrollbars=1,resizable=1');js_TrapTemplateChange('" & CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).ClientID & "');return false;")

                    'format number
                    If e.Item.Cells(16).Text.Replace("&nbsp;", "") <> "" Then
                        ' Zero decimals with the culture's grouping; under en-US, "1234" shows as
                        ' "1,234".
                        e.Item.Cells(16).Text = FormatNumber(e.Item.Cells(16).Text, 0, , , )
                    End If
                    ' The number of decimal places comes from the session value
                    ' DecimalPlacesForAmounts.
                    CType(e.Item.FindControl("txtEditNetAmnt"), TextBox).Text = FormatCurrency(CType(e.Item.FindControl("txtEditNetAmnt"), TextBox).Text, HttpContext.Current.Session("DecimalPlacesForAmounts"), , , )
                    If CType(e.Item.FindControl("txtEditNetAmnt"), TextBox) IsNot Nothing Then CType(e.Item.FindControl("txtEditNetAmnt"), TextBox).ReadOnly = True
                End If

                Dim lsSql As String = ""
                Dim txtTemp As TextBox

                '******************   Job No.   ******************
                txtTemp = CType(e.Item.FindControl("txtClassName"), TextBox)
                ' The job name box is display-only; its text comes from the lookup below.
                txtTemp.ReadOnly = True
                Dim lgClassID As Guid
                ' Cell 43 holds the class ID. The query runs only when that ID parses as a Guid,
                ' so only the parsed value goes into the SQL.
                If e.Item.Cells(43).Text.Replace("&nbsp;", "") <> "" AndAlso Guid.TryParse(e.Item.Cells(43).Text, lgClassID) Then
                    lsSql = "SELECT ClassName FROM ClassList "
                    ' Format "D" gives the hyphenated digits without braces, which are added here.
                    ' The SQL provider gets a quoted '{...}' literal; every other provider gets
                    ' the {guid {...}} escape form.
                    If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                        lsSql &= "WHERE ClassID = '{" & lgClassID.ToString("D") & "}';"
                    Else
                        lsSql &= "WHERE ClassID = {guid {" & lgClassID.ToString("D") & "}};"
                    End If
                    txtTemp.Text = gf_ExecuteQueryScalar(lsSql, HttpContext.Current.Session("cnGlobal"))
                    ' In a single-line If, every statement after Then depends on the condition. A
                    ' name longer than 9 characters moves to the tooltip and the box shows 9
                    ' characters plus "..."; "Renovation" becomes "Renovatio...".
                    If txtTemp.Text.Length > 9 Then txtTemp.ToolTip = txtTemp.Text : txtTemp.Text = txtTemp.Text.Substring(0, 9) & "..."
                End If
                ' Clearing the variable lets it be reused for the AR account box without carrying
                ' over the job box.
                txtTemp = Nothing

                '******************   AR Account   ******************
                txtTemp = CType(e.Item.FindControl("txtARAccountName"), TextBox)
                txtTemp.ReadOnly = True
                If e.Item.Cells(44).Text.Replace("&nbsp;", "") <> "" Then
                    ' Single quotes in the account ID from cell 44 are doubled before it enters
                    ' the SQL. The query returns the ID and name joined by " . ".
                    lsSql = "SELECT AccountID + ' . ' + AccountName FROM ACCOUNTLIST WHERE AccountID='" & e.Item.Cells(44).Text.Replace("'", "''") & "';"
                    txtTemp.Text = gf_ExecuteQueryScalar(lsSql, HttpContext.Current.Session("cnGlobal"))
                    ' The same 9-character truncation, with the full text in the tooltip, as the
                    ' job name.
                    If txtTemp.Text.Length > 9 Then txtTemp.ToolTip = txtTemp.Text : txtTemp.Text = txtTemp.Text.Substring(0, 9) & "..."
                End If

            Case ListItemType.Header
                If CType(e.Item.FindControl("chkSelectHeader"), CheckBox) IsNot Nothing Then
                    ' The script receives the header checkbox's ClientID, the row checkbox ID, the
                    ' grid ID and 3.
                    CType(e.Item.FindControl("chkSelectHeader"), CheckBox).Attributes.Add("onclick", "javascript:selectAllChk('" & CType(e.Item.FindControl("chkSelectHeader"), CheckBox).ClientID & "','chkSelected','gridIR',3)")
                End If
        End Select

        ' Only rows with a DataItem get the hover handlers, so header and footer rows are skipped
        ' even if they contain a template box.
        If Not e.Item.DataItem Is Nothing AndAlso CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox) IsNot Nothing Then CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Attributes.Add("onmouseover", "ShowToolTip('" & CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).ClientID & "', event);") : CType(e.Item.FindControl("txtInvoiceTemplate"), TextBox).Attributes.Add("onmouseout", "HideToolTip();")


        If Not e.Item.DataItem Is Nothing AndAlso e.Item.Cells(4).Text = "JOINT INV" Then
            ' ProjIDJoint goes through JavaScriptStringEncode so quotes in project IDs cannot
            ' break the inline script.
            e.Item.Cells(4).Attributes.Add("onmouseover", "ShowTooltipOnJOINTINV('" & System.Web.HttpUtility.JavaScriptStringEncode(DataBinder.Eval(e.Item.DataItem, "ProjIDJoint").ToString) & "', event);")
            e.Item.Cells(4).Attributes.Add("onmouseout", "HideToolTip();")
        End If

        If Not e.Item.DataItem Is Nothing Then
            ' Drafts store "-1" in IsDraft. Blocking keypress keeps a draft's invoice number from
            ' being typed over in the grid.
            If DataBinder.Eval(e.Item.DataItem, "IsDraft").ToString = "-1" Then
                CType(e.Item.FindControl("txtInvoiceNo"), TextBox).Attributes.Add("onkeypress", "javascript:return false;")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates to fp_ReverseInvoice with False; the Boolean's meaning is defined in that method.
    ''' </summary>
    Private Sub lnkReverse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkReverse.Click
        fp_ReverseInvoice(False)
    End Sub

#End Region

#Region "Link Buttons"

    Private Sub gridIR_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridIR.SelectedIndexChanged
        ' This must run first: the checks below read IsVoidInv, IR_IsManualInv and IR_TransID from
        ' the session, which it fills for the selected row.
        fp_FloodSessionVariables()
        ' Only disables the link; nothing in this method turns it back on for a later non-void
        ' selection.
        If Session("IsVoidInv") = True Then lnkReverse.Enabled = False

        If Session("IR_IsManualInv") = True Then
            Dim blnMemorizedInv As Boolean
            ' Whether the memorize link shows for a manual invoice depends on the
            ' MemorizedInvoices security setting.
            blnMemorizedInv = gf_GetSingleSecuritySetting(SecurityModuleID.MemorizedInvoices, 1)
            lnkMemorize.Visible = blnMemorizedInv

            ' When earlier schedules exist, a confirm prompt is attached that shows their count.
            ' Otherwise the onclick is removed, so a prompt from a previously selected invoice
            ' does not carry over.
            Dim strResult As String = fp_CheckScheduledMemorizedInvoices(Session("IR_TransID"))
            If strResult > 0 Then
                lnkMemorize.Attributes.Add("onclick", "javascript:return confirm('This Invoice has already been scheduled " & strResult & " time(s). Do you want to schedule it again?');")
            Else
                lnkMemorize.Attributes.Remove("onclick")
            End If
        Else
            ' Only manual invoices can be memorized, so the link is hidden for every other kind.
            lnkMemorize.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Switches the page between draft and posted invoice views. It clears the invoice number
    ''' filter, sets each filter and action control, then refills the combos and reloads the grid.
    ''' The draft branch fills the combos before retrieving; the other branch retrieves first. Any
    ''' exception is shown as an alert.
    ''' </summary>
    Private Sub chkDraftInv_CheckedChanged(sender As Object, e As EventArgs) Handles chkDraftInv.CheckedChanged
        Try
        txtInvNo.Text = ""
        chkInv.Checked = False

        ' Stores the draft mode in the session for the other methods to read.
        Session("IsDraft") = chkDraftInv.Checked
        If chkDraftInv.Checked Then
            lnkVoid.Visible = False
            chkPrinted.Checked = False
            chkPrinted.Enabled = False
            chkUnprinted.Checked = False
            chkUnprinted.Enabled = False
            chkISC.Checked = False
            chkISC.Enabled = False
            chkISO.Checked = False
            chkISO.Enabled = False
            ' The same lnkMarkPrinted_Click handler serves both modes; only its label and tooltip
            ' change here.
            lnkMarkPrinted.Text = "Process Invoice"
            lnkMarkPrinted.ToolTip = "Click to Process Selected Draft Invoice(s)"
            lnkProcessAndPreview.Visible = True
            chkShowLateFeeInv.Checked = False
            chkShowLateFeeInv.Enabled = False
            chkLateFee.Enabled = False
            lnkCalLateFee.Enabled = False
            fp_FillInvoiceCombos(True)
            fp_RetrieveInvoices(False)
            Exit Sub
        Else
            lnkProcessAndPreview.Visible = False
            lnkVoid.Visible = True
            chkPrinted.Enabled = True
            chkUnprinted.Enabled = True
            chkISC.Enabled = True
            chkISO.Enabled = True
            chkShowLateFeeInv.Enabled = True
            Call fp_RetrieveInvoices(False)
            lnkMarkPrinted.Text = "Post"
            lnkMarkPrinted.ToolTip = "Post Selected Invoices"

            ' In this branch chkDraftInv is unchecked, so only chkLateFee can disable the button.
            ' Otherwise the AllowCreateLateFeeInvoices_IR permission decides.
            If chkDraftInv.Checked Or chkLateFee.Checked Then
                lnkCalLateFee.Enabled = False
            Else
                lnkCalLateFee.Enabled = CType(Session("AllowCreateLateFeeInvoices_IR"), Boolean)
            End If

            fp_FillInvoiceCombos(False)
        End If
        Catch ex As Exception
            Alert.Show(ex.Message.ToString, "", False, "", Me.Page.Title)
        End Try

    End Sub
    Private Sub chkShowLateFeeInv_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowLateFeeInv.CheckedChanged
        fp_RetrieveInvoices(False)
    End Sub
    Private Sub lnkApprove_Click(sender As Object, e As EventArgs) Handles lnkApprove.Click
        fp_Approve()
    End Sub
    Private Sub lnkSubmit_Click(sender As Object, e As EventArgs) Handles lnkSubmit.Click
        fp_Submit()
    End Sub
    ''' <summary>The details window opens from the link's href once an invoice is selected; before that the click posts back here.</summary>
    Private Sub LinkInvoiceDetails_Click(sender As Object, e As EventArgs) Handles LinkInvoiceDetails.Click
        Alert.Show("Please select atleast one invoice record.", "", False, "", Page.Title)
    End Sub
    ''' <summary>The memo is one of the invoice changes: opens the change window, as LnkBtnChangeInvoice does.</summary>
    Private Sub lnkMemo_Click(sender As Object, e As EventArgs) Handles lnkMemo.Click
        ClientScript.RegisterStartupScript(GetType(InvReview), "InvoiceChange", "<script language=Javascript>var Nwnd= window.open('InvoiceChange.aspx','InvoiceChange','status=0,top=200,left=50,toolbar=0,width=710,height=400,scrollbars=0,resizable=0');Nwnd.focus();</script>")
    End Sub
    ''' <summary>Schedules the selected manual invoice on the memorized invoices page, which returns here.</summary>
    Private Sub lnkMemorize_Click(sender As Object, e As EventArgs) Handles lnkMemorize.Click
        ' Appending "" turns a missing session value into an empty string, so both count as no
        ' selection.
        If Session("IR_TransID") & "" = "" Then
            Alert.Show("Please select atleast one invoice record.", "", False, "", Page.Title)
            Exit Sub
        End If
        ' Both IDs are escaped so that characters such as "&" or "#" in an invoice number survive
        ' in the query string.
        Response.Redirect("MemorizedInvoicesMain.aspx?CalledFrom=IR&TransactionID=" & Uri.EscapeDataString(Session("IR_TransID") & "") & "&TransactionInvNum=" & Uri.EscapeDataString(Session("IR_InvNum") & ""))
    End Sub
    ''' <summary>The selected invoice's attached files (to add one or pick an existing one), as the other entry pages open them.</summary>
    Private Sub lnkAttachFiles_Click(sender As Object, e As EventArgs) Handles lnkAttachFiles.Click, lnkSelectExisting.Click
        ' With no selected invoice, the click does nothing and shows no message.
        If Session("IR_TransID") & "" = "" Then Exit Sub
        ' The window's size and options come from the session value FileLinkingWindowsOpenParams.
        ClientScript.RegisterClientScriptBlock(GetType(InvReview), "MyWin", "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & Uri.EscapeDataString(Session("IR_InvNum").ToString) &
                                               "&Type=" & FileAttachmentEntryType.Invoice & "','FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>")
    End Sub
    Private Sub lnkUpdateInvNo_Click(sender As Object, e As EventArgs) Handles lnkUpdateInvNo.Click
        fp_UpdateInvNo()
    End Sub

    Private Sub lnkMarkPrinted_Click(sender As Object, e As EventArgs) Handles lnkMarkPrinted.Click
        ' False marks the selection printed or processed without the preview that
        ' lnkProcessAndPreview requests with True.
        fp_MarkPrinted(False)
    End Sub
    Private Sub lnkProcessAndPreview_Click(sender As Object, e As EventArgs) Handles lnkProcessAndPreview.Click
        fp_MarkPrinted(True)
    End Sub

    ''' <summary>
    ''' Sorts the cached invoice table. Clicking the same column again flips the direction; a new
    ''' column starts ascending. For example, two clicks on "Amount" give "Amount ASC" and then
    ''' "Amount DESC".
    ''' </summary>
    Private Sub gridIR_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridIR.SortCommand
        Dim lsSortStr As String = String.Empty
        Dim ldvDataView As DataView = Nothing

        Try
            If Session("IR_LastSortField") = e.SortExpression.ToString Then
                If Session("IR_LastSortOrder") = "ASC" Then
                    lsSortStr = e.SortExpression.ToString & " DESC"
                    Session("IR_LastSortOrder") = "DESC"
                Else
                    lsSortStr = e.SortExpression.ToString & " ASC"
                    Session("IR_LastSortOrder") = "ASC"
                End If
            Else
                lsSortStr = e.SortExpression.ToString & " ASC"
                Session("IR_LastSortOrder") = "ASC"
            End If

            ' Sorting works on the table cached in Session("dtIR") rather than re-querying.
            ldvDataView = New DataView(Session("dtIR"))
            ldvDataView.Sort = lsSortStr
            ' Row positions change after sorting, so the selection is cleared rather than left
            ' pointing at a different invoice.
            gridIR.SelectedIndex = -1
            gridIR.DataSource = ldvDataView
            gridIR.DataBind()
            ' The sorted copy replaces the cached table, so later rebinds and lookups see rows in
            ' the displayed order.
            Session("dtIR") = ldvDataView.ToTable
            Session("IR_LastSortField") = e.SortExpression.ToString
            ' Binding does not restore the invoice number column or the row colours, so both are
            ' reapplied after it.
            fp_FillInvNoGridColumn()
            fp_ApplyColorCode()

        Catch ex As Exception
            Alert.Show(ex.Message.ToString, "", False, "", Me.Page.Title)
        Finally
            ' The view is disposed in Finally so it is released even when sorting or binding
            ' fails.
            If ldvDataView IsNot Nothing Then ldvDataView.Dispose()

        End Try
    End Sub

    Private Sub lnkProjFilter_Click(sender As Object, e As EventArgs) Handles lnkProjFilter.Click
        fp_projectFilters()
    End Sub
    Private Sub fp_projectFilters()
        ' The return URL and the saved display settings let this page rebuild its state when the
        ' filter page sends the user back.
        Session("ReturnURL") = "Billing/InvReview.aspx"
        fp_SaveDisplaySettings()
        Response.Redirect("../Filters/FilterPageProjectBI.aspx")
    End Sub
    Private Sub lnkClientFilters_Click(sender As Object, e As EventArgs) Handles lnkClientFilters.Click
        fp_clientFilters()
    End Sub
    Private Sub fp_clientFilters()
        Session("ReturnURL") = "Billing/InvReview.aspx"
        fp_SaveDisplaySettings()
        Response.Redirect("../Filters/FilterPageClient.aspx")
    End Sub
    Private Sub lnkPMFilters_Click(sender As Object, e As EventArgs) Handles lnkPMFilters.Click
        ' Unlike the project and client filters, this return URL starts with "/".
        Session("ReturnURL") = "/Billing/InvReview.aspx"
        fp_SaveDisplaySettings()
        Response.Redirect("../Filters/FilterPageEmployee.aspx")
    End Sub
    Private Sub chkFilters_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilters.CheckedChanged
        fp_FloodDropDownCombos()
    End Sub
    Private Sub lnkPrint_Click(sender As Object, e As EventArgs) Handles lnkPrint.Click
        ' Batch preview applies only when more than one row is checked, and the "BAS" product
        ' flavour is refused.
        If fp_getGridSelectedItemsCount() > 1 Then
            If Session("gs_ProdFlavor") = "BAS" Then
                Dim lsMsgBox As String = "Invoice Batch Preview feature is only available in <b> Pro and Enterprise </b> version." &
                                         "For more information, please contact sales@vendor.example."
                Alert.Show(lsMsgBox, "alert", False, "MID", "Information")
                Exit Sub
            Else
                ' The order matters: the template map is rebuilt first and both session keys are
                ' cleared. fp_BatchInvoiceTemplates appends to BatchInvTemplates unless it is
                ' Nothing, so stale keys would otherwise be kept.
                Call IsBatchInvoiceTemplates.Clear()
                fp_PreProcessingBatchInvTemplate()
                Session("BatchInvTemplates") = Nothing
                Session("CurBatchSelectionFormula") = Nothing
                fp_BatchInvoiceTemplates()
            End If

        Else
            ' With one row or none checked, the single-invoice viewer path is used.
            ViewState("ViewAs") = "VIEWER"
            fp_Print("PV") 'View Report
        End If
    End Sub
    ''' <summary>
    ''' Appends one report selection clause for an invoice number to
    ''' Session("CurBatchSelectionFormula"), ending with " OR" so the next clause can follow. An
    ''' empty number adds nothing. For example, "1001" adds "({TransactionTable.TransactionInvNum} =
    ''' '1001' AND  ISNULL({TransactionTable.payID})) OR". Exceptions are logged, not shown.
    ''' </summary>
    Private Sub fp_BatchAccumulateSelectionFormula(PRorPV As String, ls_Num As String)
        Try

            Dim lsTmpForm As String = ""
            Dim lsFormula As String = ""

            'For Unpaid Invoice
            If ls_Num <> "" Then
                lsTmpForm = "({TransactionTable.TransactionInvNum} = '" & ls_Num & "' AND  " &
                    "ISNULL({TransactionTable.payID})) OR"
            End If

            Session("CurBatchSelectionFormula") += lsTmpForm

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds IsBatchInvoiceTemplates. There is one key per template used by a checked row, and its
    ''' value says whether any other grid row uses the same template. Those other rows are compared
    ''' whether they are checked or not. fp_BatchInvoiceTemplates later loops over these keys.
    ''' </summary>
    Protected Sub fp_PreProcessingBatchInvTemplate()
        Dim lsRptFile As String
        Dim lblnIsFound As Boolean = False
        Dim lblnIsCIOP As Boolean = False

        For liIdx As Integer = 0 To gridIR.Items.Count - 1
            'If this row is selected then
            If CType(gridIR.Items(liIdx).Cells(1).FindControl("chkSelected"), CheckBox).Checked Then

                'get selected invoice template
                lsRptFile = CType(gridIR.Items(liIdx).FindControl("txtInvoiceTemplate"), TextBox).Text
                ' Templates without the [[CIOP]] marker are reduced to the text after the last
                ' backslash: "C:\Inv\Std.rpt" becomes "Std.rpt". With no backslash, LastIndexOf
                ' gives -1 and the whole text is kept. Marked templates keep their full text.
                If Not lsRptFile.Contains("[[CIOP]]") Then
                    lsRptFile = lsRptFile.Substring(lsRptFile.LastIndexOf("\") + 1)
                Else
                    lblnIsCIOP = True
                End If

                'Check whether the invoice template is processed already
                If IsBatchInvoiceTemplates.AllKeys.Contains(lsRptFile) Then Continue For

                'else, the invoice template is not processed yet
                lblnIsFound = False
                ' The inner loop stops at the first other row with the same template, so one match
                ' is enough to record True.
                For liIdx2 As Integer = 0 To gridIR.Items.Count - 1
                    'Dont process itself
                    If liIdx = liIdx2 Then Continue For
                    'compare every row in gridIR with the currnet processing row.
                    Dim lsTempRptFile As String = CType(gridIR.Items(liIdx2).FindControl("txtInvoiceTemplate"), TextBox).Text
                    If Not lsTempRptFile.Contains("[[CIOP]]") Then
                        ' Other rows are reduced with the same rule as the outer row, so the two
                        ' names can be compared directly.
                        lsTempRptFile = lsTempRptFile.Substring(lsTempRptFile.LastIndexOf("\") + 1)
                    End If
                    If lsRptFile = lsTempRptFile Then
                        lblnIsFound = True
                        'there is record has the same invoice template
                        IsBatchInvoiceTemplates.Add(lsRptFile, True)
                        Exit For
                    End If
                Next liIdx2

                'if we cant find any record who has the same selected template
                If Not lblnIsFound Then IsBatchInvoiceTemplates.Add(lsRptFile, False)
            End If
        Next liIdx
        ' If any checked row used a [[CIOP]] template, the session's gs_CustomInvoicesPath is
        ' written to the CUSTOM_INV_PATH setting.
        If lblnIsCIOP Then gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "CUSTOM_INV_PATH", Session("gs_CustomInvoicesPath"), True, HttpContext.Current.Session("gs_UserID").ToString, False)

    End Sub

    ''' <summary>
    ''' For each template key, collects the selection clauses of the checked rows using that
    ''' template and trims the final " OR". It writes the result to the BATCH_INVTEMPLATE_ setting
    ''' for that key. It then clears and rewrites INV_TEMPLATE_BATCHES with all keys, and only after
    ''' all settings are written does it call the batch report printer.
    ''' </summary>
    Protected Sub fp_BatchInvoiceTemplates()
        Dim lsSelecFormula As String
        Dim lsINVNumber As String
        Dim lsRptFile As String

        For Each lsKey In IsBatchInvoiceTemplates.Keys
            ' The formula is reset per key, so each template's setting holds only its own
            ' invoices.
            Session("CurBatchSelectionFormula") = ""

            For liIdx As Integer = 0 To gridIR.Items.Count - 1
                lsRptFile = CType(gridIR.Items(liIdx).FindControl("txtInvoiceTemplate"), TextBox).Text
                ' The same name reduction as in fp_PreProcessingBatchInvTemplate, so each row
                ' matches the stored keys.
                If Not lsRptFile.Contains("[[CIOP]]") Then
                    lsRptFile = lsRptFile.Substring(lsRptFile.LastIndexOf("\") + 1)
                End If
                'If this row is selected and uses this template then
                If CType(gridIR.Items(liIdx).Cells(1).FindControl("chkSelected"), CheckBox).Checked AndAlso
                   (lsRptFile = lsKey) Then
                    lsINVNumber = CType(gridIR.Items(liIdx).FindControl("txtInvoiceNo"), TextBox).Text

                    fp_BatchAccumulateSelectionFormula("PV", lsINVNumber)
                End If
            Next liIdx
            'Add the key to Session("BatchInvTemplates").
            'we need to seperate each key by Chr(254)
            If Session("BatchInvTemplates") Is Nothing Then
                Session("BatchInvTemplates") = lsKey
            Else
                Session("BatchInvTemplates") += Chr(254) + lsKey
            End If

            ' Rows whose invoice box is empty add no clause, so the formula may be empty here.
            lsSelecFormula = Session("CurBatchSelectionFormula")
            ' Removes from the last " OR" onward: "(A) OR(B) OR" becomes "(A) OR(B)". A formula
            ' without " OR" is left unchanged.
            If lsSelecFormula.LastIndexOf(" OR") >= 0 Then lsSelecFormula = lsSelecFormula.Remove(lsSelecFormula.LastIndexOf(" OR"))
            gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ("BATCH_INVTEMPLATE_") & lsKey, lsSelecFormula, True, HttpContext.Current.Session("gs_UserID").ToString, False)
        Next lsKey

        'This key is used to record each invoice template paths
        'Clean early values
        gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "INV_TEMPLATE_BATCHES", "", True, HttpContext.Current.Session("gs_UserID").ToString, False)
        ' The setting is first written empty and then given the full key list.
        gf_WriteSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "INV_TEMPLATE_BATCHES", Session("BatchInvTemplates"), True, HttpContext.Current.Session("gs_UserID").ToString, False)

        mdlReports.gp_PrintInBatchReportNET()
    End Sub

    Private Sub lnkPDF_Click(sender As Object, e As EventArgs) Handles lnkPDF.Click
        ViewState("ViewAs") = "PDF"
        fp_Print("PDF") 'PDF Preview
    End Sub
    ''' <summary>
    ''' One handler serves three links, and the sender's ID picks the export type. An unmatched ID
    ''' keeps the default "PDFEXPORT".
    ''' </summary>
    Private Sub lnkExportPDF_Click(sender As Object, e As EventArgs) Handles lnkExportPDF.Click, lnkExportExcel.Click, lnkExportWord.Click
        Dim Type As String = "PDFEXPORT"
        Dim Name As String = CType(sender, LinkButton).ID
        Select Case Name.ToUpper
            Case Is = "LNKEXPORTPDF"
                Type = "PDFEXPORT"
            Case Is = "LNKEXPORTEXCEL"
                Type = "EXCEL"
            Case Is = "LNKEXPORTWORD"
                Type = "DOC"
        End Select
        ViewState("ViewAs") = Type
        fp_Print(Type) 'PDF Export
    End Sub
    ''' <summary>
    ''' Creates late fees for the checked rows. Each row is found in the cached table through the
    ''' Row value in cell 27. The first unpaid transaction for its project and invoice number is
    ''' located and passed with the date and rate fields to gf_CalculateLateFee. Results that are
    ''' numeric and positive are counted for the closing message. Errors are shown per row, and the
    ''' loop goes on.
    ''' </summary>
    Private Sub lnkCalLateFee_Click(sender As Object, e As EventArgs) Handles lnkCalLateFee.Click
        Dim dtInvReview As DataTable = Session("dtIR")
        Dim drIR() As DataRow
        Dim lblnChecked As Boolean
        Dim lsDate As String = ""
        Dim liFeeCount As Integer = 0

        lblnChecked = False
        For liIndex As Integer = 0 To gridIR.Items.Count - 1
            If CType(gridIR.Items(liIndex).FindControl("chkSelected"), CheckBox).Checked = True Then
                Dim lsLateFee As String = ""
                Dim lsFeeAmt As String
                Dim lsTable As String

                lblnChecked = True
                drIR = dtInvReview.Select("Row=" & gridIR.Items(liIndex).Cells(27).Text)
                Try
                    'Do not allow to update if new record
                    If Session("AllowEditingofApprovedInvoice_IR") = False And _
                       Session("gb_SecurityOn") = True And _
                       Session("gs_UserID").ToUpper <> "SUPERVISOR" And _
                       drIR(0)("TransactionInvSendBill") <> "Y" Then
                        Continue For
                    End If
                    drIR(0).BeginEdit()
                    lsDate = txtLateFeeDate.Text

                    ' Balances of 0.009 or less count as paid: 0.005 is skipped and 0.01 is
                    ' processed. Both rate fields must be non-empty.
                    If CDbl(drIR(0)("Balance")) > 0.009 AndAlso (drIR(0)("ProjectIRateDays") <> "" And drIR(0)("ProjectIRate") <> "") Then
                        lsFeeAmt = ""
                        lsTable = ""
                        If drIR(0)("Project ID") <> "JOINT INV" Then
                            lsLateFee = "SELECT TOP 1 TransactionID FROM TransactionTable WHERE "
                            lsLateFee &= "ProjectID = '" & gf_CleanString(drIR(0)("Project ID")) & "' "
                            lsLateFee += " " &
                                    "AND TransactionInvNum = '" & drIR(0)("Inv#").ToString.Replace("'", "''") & "' "
                            lsLateFee &= "AND PayID IS NULL;"
                        Else 'Get the first inv from JOINT INV
                            ' For a joint invoice, the first pipe-separated project is used:
                            ' "P1|P2" gives "P1".
                            Dim strProjIDJoint As String() = Split(drIR(0)("ProjIDJoint"), "|")
                            lsLateFee = "SELECT TOP 1 TransactionID FROM TransactionTable WHERE "
                            lsLateFee &= "ProjectID = '" & gf_CleanString(strProjIDJoint(0)) & "' "
                            lsLateFee += " " &
                                    "AND TransactionInvNum = '" & drIR(0)("Inv#").ToString.Replace("'", "''") & "' "
                            lsLateFee &= "AND PayID IS NULL;"
                        End If

                        lsTable = gf_ExecuteQueryScalar(lsLateFee, HttpContext.Current.Session("cnGlobal"))

                        ' An empty result means no unpaid transaction matched, so no fee is
                        ' calculated for that row.
                        If lsTable <> "" Then
                            lsFeeAmt = gf_CalculateLateFee(lsTable,
                                                      lsDate,
                                                      drIR(0)("ProjectIRateDays"),
                                                      drIR(0)("ProjectIRate"),
                                                      CType(drIR(0)("Balance"), Decimal))


                            ' Only numeric results above zero count as generated fees.
                            If IsNumeric(lsFeeAmt) AndAlso lsFeeAmt > 0 Then liFeeCount += 1
                        End If
                    End If
                    drIR(0).EndEdit()
                    ' The possibly edited table is stored back in the session after each row.
                    Session("dtIR") = dtInvReview
                Catch ex As Exception
                    Alert.Show(ex.Message.ToString, "", False, "", Me.Page.Title)
                End Try
            End If
        Next liIndex

        ' This test runs only after the loop, and when nothing was checked the loop did no work.
        If lblnChecked = False Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(InvReview), _
                        "Alert Message", "<script language = Javascript> " & _
                        "BRINOMEXShowModalAlert('Invoice Review','Please select at least one row'); </script>")
            Exit Sub
        End If

        Dim lsMsgBox As String = ""

        ' The message switches between singular and plural forms. In VB strings, "\n" stays a
        ' literal backslash and n that the displayed script can read as a line break.
        If liFeeCount > 0 Then
            If liFeeCount = 1 Then
                lsMsgBox = "A total of " & liFeeCount & " late fee invoice was generated with\n"
                lsMsgBox &= "the invoice date of " & lsDate & ". To review this\n"
                lsMsgBox &= "invoice, check the 'Late Fee' check box\n"
                lsMsgBox &= "and click on the 'Refresh' button.\n"
            Else
                lsMsgBox = "A total of " & liFeeCount & " late fee invoices were generated with\n"
                lsMsgBox &= "the invoice date of " & lsDate & ". To review these\n"
                lsMsgBox &= "invoices, check the 'Late Fee' check box\n"
                lsMsgBox &= "and click on the 'Refresh' button.\n"
            End If
        Else        'No fees generated
            ' Reached when rows were checked but none produced a positive fee, including rows
            ' skipped by the permission test.
            lsMsgBox = "Late fee invoices were not created because none of the selected invoice has"
            lsMsgBox &= " earned a late fee as of " & lsDate & ".\n"
        End If

        Call Alert.Show(lsMsgBox, "Invoice Review", False, "", Me.Page.Title)

    End Sub

#End Region

End Class
