' Drives the line-item grid of the vendor bill page. At init it formats the numeric columns, and
' on creation it puts tooltips on the header cells. On binding it wires each row's delete and
' attachment links, and on paging it reloads the grid. When a row is selected, it copies the row
' into the editor fields. ItemCommand stores "Select" or "Delete" in ViewState("action"), and
' SelectedIndexChanged reads that value to decide between hiding the grid and showing the delete
' prompt. Permissions come from Session flags such as giVB_AllowDelete, giVB_AllowUpdate and
' giVB_AllowPrint, and the bill being shown is identified by
' ViewState("VendorBillGuidID_AsString").
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data
Imports BQTimeLock2017Netx64

Partial Public Class frmVendorBills
    Inherits BasePage

    Private Sub gridVendorBillsItems_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridVendorBillsItems.Init

        ' VB array bounds are inclusive, so (2) makes three slots, one for each of the formatted
        ' columns.
        Dim lo_Cols(2) As Object

        lo_Cols(0) = gridVendorBillsItems.Columns(gp_GetCellIndex(gridVendorBillsItems, "Units"))
        lo_Cols(1) = gridVendorBillsItems.Columns(gp_GetCellIndex(gridVendorBillsItems, "Cost"))
        lo_Cols(2) = gridVendorBillsItems.Columns(gp_GetCellIndex(gridVendorBillsItems, "Amount"))

        ' The label array pairs with lo_Cols by position: Units takes "Unit", Cost takes "Rate"
        ' and Amount takes "Amount". Reordering one array without the other mismatches the
        ' formatting.
        gf_ApplyDecimalFormatterToGridColumn(lo_Cols, New Object() {"Unit", "Rate", "Amount"}, False)

    End Sub

    ''' <summary>
    ''' CommandArgument "SelectRow" marks the row for updating,
    ''' CommandArgument "DeleteRow" marks the row for deleting
    ''' </summary>
    Protected Sub gridVendorBillsItems_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridVendorBillsItems.ItemCommand
        ' The variable holds the CommandArgument, not a sort expression. Any argument other than
        ' the two tested leaves the previous ViewState("action") in place, so a stale "Delete" or
        ' "Select" can carry into the next selection.
        Dim lsSortExpression As String = e.CommandArgument.ToString
        If (lsSortExpression = "SelectRow") Then
            'When user clicks double imagebutton in row then that row will be selected for updating
            Me.ViewState("action") = "Select"

        ElseIf (lsSortExpression = "DeleteRow") Then ' when row's delete single imagebutton is clicked then mark it for deleting
            Me.ViewState("action") = "Delete"

        End If
    End Sub


    ''' <summary>
    ''' Only the header row gets tooltips. Most columns are found by name through gp_GetCellIndex,
    ''' but a few use fixed cell positions.
    ''' </summary>
    Private Sub gridVendorBillsItems_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridVendorBillsItems.ItemCreated
        If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Header Then
            ' Cell 0 is addressed by position rather than by name.
            e.Item.Cells(0).ToolTip = "Type"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).ToolTip = "Project ID"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectName")).ToolTip = "Project Name"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).ToolTip = "Item ID ( Service or Expense)"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "Description")).ToolTip = "Item Description"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "Units")).ToolTip = "Units / Hours "
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "Cost")).ToolTip = "Cost Rate"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "MarkUp")).ToolTip = "Mark Up"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "Amount")).ToolTip = "Amount"
            ' Cells 14 to 17 are fixed positions. If a column is inserted before them, these four
            ' tooltips land on the wrong headers, while the name-based lookups still follow their
            ' columns.
            e.Item.Cells(14).ToolTip = "Is Item Service or Expense"
            e.Item.Cells(15).ToolTip = "Xtra ( Time / Expense )"
            e.Item.Cells(16).ToolTip = "Is Item Billable"
            e.Item.Cells(17).ToolTip = "Units / Amount"
            e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).ToolTip = "Submit status"
        End If
    End Sub

    ''' <summary>
    ''' Both blocks run for each bound row. The first overrides the delete link for rows whose bill
    ''' status is "P" or "L". The second enables the paper-clip attachment link when the row has
    ''' linked files.
    ''' </summary>
    Private Sub gridVendorBillsItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridVendorBillsItems.ItemDataBound
        ' DataItem is Nothing for rows that are not bound to data, so header and footer rows skip
        ' the delete override.
        If e.Item.DataItem IsNot Nothing Then
            If Session("giVB_AllowDelete") = True Then
                If e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text <> "" Then
                    ' A bill status of "P" or "L" replaces the link's click script with a modal
                    ' alert that ends in "return false", which stops the postback. Any other
                    ' non-empty status keeps the link's existing behaviour.
                    If (e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text = "P") Or (e.Item.Cells(gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text = "L") Then
                        CType(e.Item.FindControl("btnDel2"), LinkButton).Attributes.Remove("onclick")
                        CType(e.Item.FindControl("btnDel2"), LinkButton).Attributes.Remove("onclick")
                        CType(e.Item.FindControl("btnDel2"), LinkButton).Attributes.Add("onclick", "Javascipt: BRINOMEXShowModalAlert('" & Page.Title & "','Some of the entries have already been billed and will not be deleted.');return false;")
                    End If
                End If
            End If
        End If

        If e.Item.ItemType <> ListItemType.Header AndAlso e.Item.ItemType <> ListItemType.Footer Then
            ' All three conditions must hold: HasLinkedFiles is present, its string form is not
            ' "0", and gID is present. For example, a HasLinkedFiles value of 0 leaves the
            ' attachment link untouched.
            If DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") Is Nothing = False AndAlso DataBinder.Eval(e.Item.DataItem, "HasLinkedFiles") & "".ToString <> "0" AndAlso DataBinder.Eval(e.Item.DataItem, "gID") Is Nothing = False Then
                Dim lastAttachType As FileAttachmentEntryType = FileAttachmentEntryType.None
                ' The row's chkService box picks the attachment category: service rows use
                ' TimeEntry and all other rows use ExpenseLog.
                If CType(e.Item.FindControl("chkService"), CheckBox).Checked Then
                    lastAttachType = FileAttachmentEntryType.TimeEntry
                Else
                    lastAttachType = FileAttachmentEntryType.ExpenseLog
                End If
                ' The tooltip shows whatever gf_GetLinkFilesCount returns for this row's gID and
                ' attachment type.
                CType(e.Item.FindControl("imgAttachments"), LinkButton).ToolTip = gf_GetLinkFilesCount(lastAttachType, DataBinder.Eval(e.Item.DataItem, "gID").ToString, 0)
                CType(e.Item.FindControl("imgAttachments"), LinkButton).CssClass = "icon-paper-clip"
                ' The popup receives the row's gID and attachment type in its query string. Its
                ' window options are read from Session("FileLinkingWindowsOpenParams"), so that
                ' key must be set before the grid binds.
                CType(e.Item.FindControl("imgAttachments"), LinkButton).Attributes.Add("onclick", "javascript:var Nwnd= window.open('../FileAttach/FileAttach.aspx?ID=" & DataBinder.Eval(e.Item.DataItem, "gID").ToString & "&Type=" & lastAttachType & "',''," & Session("FileLinkingWindowsOpenParams") & ");Nwnd.focus(); return false;")
            End If
        End If
    End Sub

    Protected Sub gridVendorBillsItems_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridVendorBillsItems.PageIndexChanged
        ' The page index must be set before the refill, because fp_fillGridVendorBillItems is
        ' passed CurrentPageIndex.
        gridVendorBillsItems.CurrentPageIndex = e.NewPageIndex

        Dim ls_GridGuid As String

        ' The bill GUID stored in ViewState chooses which bill's items are reloaded for the new
        ' page.
        ls_GridGuid = ViewState("VendorBillGuidID_AsString")
        fp_fillGridVendorBillItems(ls_GridGuid, gridVendorBillsItems.CurrentPageIndex)

    End Sub

    Protected Sub gridVendorBillsItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridVendorBillsItems.SelectedIndexChanged

        Dim ls_TransID As String = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "TransactionID")).Text
        ' Empty cells render as "&nbsp;". A row whose TransactionID is not blank is never loaded
        ' into the editor.
        ls_TransID = ls_TransID.Replace("&nbsp;", "")


        ' This block loads only rows with a blank TransactionID into the editor. It fills the text
        ' fields, sets read-only rules by item type and permissions, stores the row's keys in
        ' Session, and then either shows the delete prompt or hides the grid, depending on
        ' ViewState("action").
        If ls_TransID = "" Then

            hdnInnerTabSel.Value = "ItemsEdit"
            lnkAttachmentItems.Visible = True

            lnkUpdateVB.Visible = False

            lnkUpdateVB.Enabled = False

            txtBillNo.Enabled = True


            txtProj.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text
            txtActivity.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text

            ' Service rows always get a mark-up of 0 and a read-only purchase tax. Expense rows
            ' keep their stored mark-up and an editable tax.
            If CType(gridVendorBillsItems.SelectedItem.FindControl("chkService"), CheckBox).Checked = True Then

                txtMarkUp.Text = 0
                txtMarkUp.ReadOnly = True

                chkdServiceOrExp.Checked = True
                chkXtra.Enabled = True
                txtPurchaseTax.ReadOnly = True

            Else
                txtMarkUp.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "MarkUp")).Text.Replace("&nbsp;", "")
                'Mark up can't be modified on billed or approved entries without the matching security right
                If ((gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "BillStatus")).Text & "" = "P" AndAlso gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityAccessType.UNBILL) = False) OrElse (gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).Text & "" = "2" AndAlso gf_GetSingleSecuritySetting(SecurityModuleID.ExpenseLog, SecurityAccessType.RevertApprovedStatus) = False)) AndAlso Session("gb_SecurityOn") = True And Session("gs_UserID").Trim.ToUpper <> "SUPERVISOR" Then
                    txtMarkUp.ReadOnly = True
                Else
                    txtMarkUp.ReadOnly = False
                End If

                chkXtra.Enabled = True
                chkdServiceOrExp.Checked = False
                txtPurchaseTax.ReadOnly = False
            End If
            TxtDescription.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "Description")).Text.Replace("&nbsp;", "")
            txtUnits.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "Units")).Text
            txtrate.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "Cost")).Text

            txtAmount.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "Amount")).Text

            ' An empty memo cell holds "&nbsp;", which is mapped to an empty string so the literal
            ' entity never reaches the text box.
            txtNewMemo.Text = IIf(gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "bMemo")).Text = "&nbsp;", "", gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "bMemo")).Text)
            txtClassification.Text = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "Classification")).Text.Replace("&nbsp;", "")

            If CType(gridVendorBillsItems.SelectedItem.FindControl("chkXtrag"), CheckBox).Checked = "True" Then
                chkXtra.Checked = True
            ElseIf CType(gridVendorBillsItems.SelectedItem.FindControl("chkXtrag"), CheckBox).Checked = "False" Then
                chkXtra.Checked = False
            End If
            ' The action links take their enabled state straight from the session permission
            ' flags.
            lnkDelete.Enabled = Session("giVB_AllowDelete")
            lnkSubmit.Enabled = Session("giVB_AllowSubmit")
            ' The row's gID and VendorBillID are kept in Session so they remain available on later
            ' postbacks after the grid is hidden.
            Session("ls_GridGuid") = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "gID")).Text
            Session("ls_GridVBGuid") = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "VendorBillID")).Text

            lnkPrint.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBills.Enabled = Session("giVB_AllowPrint")
            lnkPrintUnPaidVendorBills.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBalDetail.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBalSummary.Enabled = Session("giVB_AllowPrint")
            lnklistProjJournal.Enabled = True
            ' Journal editing follows the update permission. It can be turned off again below for
            ' approved bills.
            If Session("giVB_AllowUpdate") = False Then
                lnklistProjJournal.Enabled = False
            Else
                lnklistProjJournal.Enabled = True
            End If

            If CType(gridVendorBillsItems.SelectedItem.FindControl("chkService"), CheckBox).Checked = "True" Then
                Session("fs_isService") = True
            ElseIf CType(gridVendorBillsItems.SelectedItem.FindControl("chkService"), CheckBox).Checked = "False" Then
                Session("fs_isService") = False
            End If
            CType(gridVendorBillsItems.SelectedItem.FindControl("btnDel"), ImageButton).Enabled = True
            ' The confirm text uses the custom vendor label when one is set and falls back to
            ' "Vendor" otherwise.
            If (Session("VNDRCustonLabel") & "") <> "" Then
                CType(gridVendorBillsItems.SelectedItem.FindControl("btnDel"), ImageButton).OnClientClick = "return confirm('Are you sure you want to delete the existing " & Session("VNDRCustonLabel") & " Bill Time or Expense data linked to this bill?');"
            Else
                CType(gridVendorBillsItems.SelectedItem.FindControl("btnDel"), ImageButton).OnClientClick = "return confirm('Are you sure you want to delete the existing Vendor Bill Time or Expense data linked to this bill?');"
            End If

            ' An approved bill (ApprovalStatusVB "2") locks the journal link and removes its
            ' client click handler unless the user holds the edit-approved permission.
            If Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
                lnklistProjJournal.Enabled = False
                lnklistProjJournal.Attributes.Remove("onClick")
            End If
            If CType(gridVendorBillsItems.SelectedItem.FindControl("chkBillable"), CheckBox).Checked = "True" Then
                chkBillable.Checked = True
            ElseIf CType(gridVendorBillsItems.SelectedItem.FindControl("chkBillable"), CheckBox).Checked = "False" Then
                chkBillable.Checked = False
            End If

            ' The delete prompt appears only when a bill number is loaded. While it is visible,
            ' the other panels and the grid are disabled so no other action can start.
            If Me.ViewState("action") = "Delete" Then
                If txtBillNo.Text <> "" Then
                    lblAlertTextDesc.Text = "Are you sure you want to delete "
                    lblAlertTextDesc.Text += "the existing " & Session("VNDRCustonLabel") & " Bill "
                    PanelAlert.Visible = True
                    ' Only a single row on the first page counts as deleting the whole bill, and
                    ' only then is the option to delete the linked time and expense entries shown.
                    ' For example, one row on page 2 is still treated as a line item.
                    If gridVendorBillsItems.Items.Count = 1 AndAlso gridVendorBillsItems.CurrentPageIndex = 0 Then
                        lblAlertTextDesc.Text += "?"
                        chk_DeleteTEndEXP_OnVendorBillDelelete.Visible = True
                    Else
                        lblAlertTextDesc.Text += "Line Item?"
                        chk_DeleteTEndEXP_OnVendorBillDelelete.Visible = False
                    End If
                    Panel1.Enabled = False
                    pnlBottom.Enabled = False
                    gridVendorBillsItems.Enabled = False
                End If
            End If

            ' The "&nbsp;" to empty mapping here works the same way as for the memo.
            txtPurchaseTax.Text = IIf(gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "PurchaseTaxRate")).Text = "&nbsp;", "", gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "PurchaseTaxRate")).Text)
            Dim ls_readClassID As String = gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ClassID")).Text
            ' A blank or "&nbsp;" ClassID, or one not found, resets the class list to its first
            ' entry.
            If ls_readClassID <> "&nbsp;" And ls_readClassID <> "" Then
                If gf_IsClassFound(gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ClassID")).Text) Then
                    ' An inactive class cannot be chosen from the list, so its name is shown in a
                    ' separate read-only text box instead.
                    If gf_IsClassInActive(ls_readClassID) = True Then
                        txtInactiveClass.Visible = True
                        txtInactiveClass.ReadOnly = False
                        txtInactiveClass.Text = gf_GetClassName(ls_readClassID)
                        txtInactiveClass.ReadOnly = True
                    Else
                        ' An active class is selected in ddClassList through
                        ' gf_HandleMissingComboItem, and the inactive-class box is hidden.
                        gf_HandleMissingComboItem(ddClassList, ls_readClassID, False, True)
                        txtInactiveClass.Visible = False
                        txtInactiveClass.ReadOnly = True
                    End If
                Else
                    ddClassList.SelectedIndex = 0
                End If
            Else
                ddClassList.SelectedIndex = 0
            End If
            ' A "Select" action switches the page to the editor view by hiding the grid, and
            ' relabels the close link as "Return".
            If Me.ViewState("action") = "Select" Then
                HideControls("Hide Grid")
                lnkClose.Text = "Return"
            End If
            ' The lists are refilled only after all field values have been copied from the row.
            fp_FillList()
            fp_FillActExpItems()
        End If
    End Sub
    ''' <summary>
    ''' When update permission is off, this disables the delete link on each row of the current
    ''' page. Rows on other pages are handled only when they are bound and this runs again.
    ''' </summary>
    Private Sub fp_DisableDeleteImages()
        Dim i As Integer
        Dim ls_gridGUID As String = ""
        For i = 0 To gridVendorBillsItems.Items.Count - 1
            If Session("giVB_AllowUpdate") = False Then
                CType(gridVendorBillsItems.Items(i).FindControl("btnDel2"), LinkButton).Enabled = False
            End If
        Next
    End Sub

    Private Sub fp_DeleteWholeBill()
        ' The bill number is saved before fp_ClearControls runs so the event log can still record
        ' which bill was deleted.
        Dim ls_DeletedBillNo As String = txtBillNo.Text
        fp_DeleteBill()
        fp_ClearControls()
        txtBillNo.Text = ""
        Dim lds_vendorBillID As DataTable

        Dim ls_sql As String
        ls_sql = ""

        Try
            ls_sql = "SELECT BillNumber as ID"
            ls_sql = ls_sql & " FROM VendorBill  "
            ls_sql = ls_sql & " ORDER BY BillNumber;"


            ' The bill-number list is re-read after the delete and cached in
            ' Session("VendorBillsID") to replace the list that still held the deleted bill.
            lds_vendorBillID = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_sql, 1, 10, 1000, True)
            Session("VendorBillsID") = lds_vendorBillID

            mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Vendor Bills", "Delete", ls_DeletedBillNo) 'EventLogAdd

        Catch Ex As Exception

            ' If the query or the logging fails, the exception is logged and execution continues.
            ' If the failure came before the assignment, lds_vendorBillID stays Nothing and the
            ' "Create New Bill" branch runs.
            gp_LogExceptionHandler(Ex, False, "")
        End Try
        ' The next screen depends on whether any bills remain. For example, three remaining bills
        ' lead to "View Previous Bills" and zero lead to "Create New Bill". Either way the click
        ' handler is called directly with Nothing arguments, so it must not depend on sender or e.
        If lds_vendorBillID IsNot Nothing AndAlso lds_vendorBillID.Rows.Count > 0 Then
            LnkBtnViewVB.Text = "View Previous Bills"
            LnkBtnViewVB_Click(Nothing, Nothing)
        Else
            LnkBtnViewVB.Text = "Create New Bill"
            LnkBtnViewVB_Click(Nothing, Nothing)
        End If

    End Sub

End Class
