' Code-behind for a purchase order page's line items. It deletes detail lines along with their
' received-item rows and renumbers what remains, switches the detail panel into new-item mode, and
' reloads an order when its number is typed. It also locks or unlocks the editing controls and
' handles the filter, attachment, close and receive-items links. The handlers share state through
' Session (the provider name "gs_DataProvider", the shared connection "cnGlobal", "POID" and the
' permission flags), so these must already be set when events fire. SQL text is built by
' concatenation with single quotes doubled, and GUID literals are braced, with the JET provider
' using the {guid {...}} form.
#Region " Imports "

Imports System.Resources
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports BQTimeLock
Imports BQTimeLock.clsConstants
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web.Services
Imports System.Drawing


#End Region

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses further down, such as FilterEmpVen_Click and
    ''' FilterAct_Click, can bind to these controls.
    ''' </summary>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents FilterEmpVen As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAttachFiles As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ImgListprojectForPoDet As Global.System.Web.UI.WebControls.Image
    Protected WithEvents FilterAct As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents FilterProject As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents FilterExp As Global.System.Web.UI.WebControls.LinkButton

    ''' <summary>
    ''' Has two modes. A whole-PO delete runs only when pDeleteWholePO is set, the provider is SQL
    ''' and pPOID is non-empty; it removes every detail line of that order and exits without
    ''' renumbering or writing history. Every other call, including a whole-PO request under JET,
    ''' falls through and deletes the grid's selected line instead. Exceptions are logged and not
    ''' rethrown, so a failure part-way can leave some rows deleted.
    ''' </summary>
    Private Sub fp_DeletePODetail(Optional ByVal pPOID As String = "", Optional ByVal pDeleteWholePO As Boolean = False)

        Dim lsSQLstring As String = ""
        Dim lsPODetailID, lsPOID As String
        Try
            If pDeleteWholePO Then

                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' String.Concat with an empty string turns a Nothing argument into "", so the
                    ' emptiness test works for both.
                    If String.Concat(pPOID, "") <> "" Then
                        Dim ProjDT As DataTable
                        ProjDT = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT PurchaseOrderDetail.PODetailID FROM PurchaseOrderDetail WHERE POID='{" & Replace(pPOID, "'", "''") & "}';", True)
                        For Each drProjList As Object In ProjDT.Rows
                            ' For each detail line, its received rows are removed before the
                            ' detail row itself, so no received row is left pointing at a deleted
                            ' PODetailID.
                            lsSQLstring = "DELETE FROM PurchaseOrderReceived WHERE PODetailID='{" & Replace(drProjList(0).ToString, "'", "''") & "}';"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLstring)

                            lsSQLstring = "DELETE FROM PurchaseOrderDetail WHERE PODetailID='{" & Replace(drProjList(0).ToString, "'", "''") & "}';"

                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLstring)

                        Next
                        ProjDT.Dispose()
                        ProjDT = Nothing
                        Exit Sub
                    End If
                End If
            End If

            ' Reaching here needs a selected grid row; cell 1 holds the detail ID. With no
            ' selection, SelectedItem is Nothing and the resulting exception goes to the Catch
            ' below.
            lsPODetailID = Replace(GridPODetail.SelectedItem.Cells(1).Text, "'", "''")

            'No special jet-handling for date is required in this query as no date field is affected
            lsSQLstring = "Delete from PurchaseOrderReceived  "
            ' JET needs the {guid {...}} literal syntax, while other providers compare against a
            ' braced, quoted string.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQLstring = lsSQLstring & "WHERE PODetailID={guid {" & lsPODetailID & "}};"
            Else
                lsSQLstring = lsSQLstring & "WHERE PODetailID='{" & lsPODetailID & "}';"
            End If

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLstring)

            lsSQLstring = "Delete from PurchaseOrderDetail "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQLstring = lsSQLstring & "WHERE PODetailID={guid {" & lsPODetailID & "}};"
            Else
                lsSQLstring = lsSQLstring & "WHERE PODetailID='{" & lsPODetailID & "}';"
            End If

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLstring)
            'update lineNumber after delete
            lsPOID = Replace(gf_IsGuidMalformed(Session("POID")), "'", "''")
            lsSQLstring = "Update PurchaseOrderDetail set LineNumber=LineNumber-1 "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQLstring = lsSQLstring & "WHERE POID={guid {" & lsPOID & "}}"
            Else
                lsSQLstring = lsSQLstring & "WHERE POID='{" & lsPOID & "}'"
            End If
            ' CInt forces the cell text to a number before it is appended, so a non-numeric cell
            ' throws and is logged instead of producing altered SQL.
            lsSQLstring = lsSQLstring & " AND LineNumber>" & CInt(GridPODetail.SelectedItem.Cells(11).Text).ToString()

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLstring)

            'Now add entry into IDChangeHistory:
            gp_ChangeIDHistoryAddRecord(1, "PurchaseOrderDetail", GridPODetail.SelectedItem.Cells(1).Text, GridPODetail.SelectedItem.Cells(1).Text, Session.Item("gs_UserID").ToString())
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Protected Sub lnkAddLineItem_Click(sender As Object, e As EventArgs) Handles lnkAddLineItem.Click
        fp_AddNewPOItem()
    End Sub

    'For submitting added records.
    Protected Sub btnAdd2_Click(sender As Object, e As EventArgs)
        fp_AddNewPOItem()
    End Sub

    ''' <summary>
    ''' Shared by both add handlers. It clears the operation mode and stores the POID looked up from
    ''' the typed PO number. It then enables Save according to the update permission, disables
    ''' Update, switches the detail panel to new-item mode and hides the grid. There is no Try here,
    ''' so a failing lookup propagates to the page.
    ''' </summary>
    Private Sub fp_AddNewPOItem()
        Session("OprsnMode") = ""
        Session("POIDFromAjxList") = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber='" & Replace(TxtBxAjxListPON.Text, "'", "''") & "'", Session("cnGlobal")).ToString

        LnkSave.Enabled = Session("giPurchaseOrder_AllowUpdate")

        lnkUpdate.Enabled = False

        fp_PODetailsNewMode()
        HideControls("Hide Grid")
    End Sub
    ''' <summary>
    ''' A blank PO number only raises a client alert. Otherwise the order is reloaded, mode "D" is
    ''' set, and IsActive is locked. The project list is then refilled for the ship-to entry, and
    ''' the grid is rebound from page 0 with the edit panel hidden.
    ''' </summary>
    Protected Sub TxtBxAjxPON_TextChanged(sender As Object, e As EventArgs) Handles TxtBxAjxListPON.TextChanged
        Try
            'Check if PONumber is entered
            If Trim(TxtBxAjxListPON.Text) = "" Then
                Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','PONumber cannot be left blank.'); </script>")
                Exit Sub
            End If
            fp_FillPurchaseOrder("", False)
            fp_isAddNewMode("D")
            lnkUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
            ChkIsActive.Enabled = False
            ' With ship-to index 0, the ship-to text itself is the key for the project list. With
            ' index 1 it is a client contact, so its client ID is looked up first. Any other index
            ' leaves the list as it was.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim <> "" Then
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim)
            ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim <> "" Then

                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "'", Session("cnGlobal")))
            End If
            fp_BindGrid(0)

            'Calling this method to hide the editability of PODetail Panel
            HideControls("Hide Edit Panel")

            cmbShipTo.Focus()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


    ''' <summary>
    ''' Allows the user to edit some of the controls if details are pre-approved
    ''' </summary>
    ''' <param name="Allow">Allow</param>
    Private Sub fp_AllowApprovedEdit(ByVal Allow As Boolean)

        ' RetVal is always True, so the ElseIf branch below is simply the Allow = True case.
        Dim RetVal As Boolean
        RetVal = True
        If Allow = False Then
            TxtAjxVendor.Enabled = False
            imgListVendorID.Visible = False
            txtPODate.Enabled = False
            txtShipAddress.Enabled = False
            txtShipToAjx.Enabled = False
            cmbShipTo.Enabled = False
            TxtMemmo.Enabled = False
            cmbPaymentTerm.Enabled = False
            ChkIsActive.Enabled = False

            Image1.Visible = False
            ImgListShipToAddress.Visible = False
            FilterEmpVen.Enabled = False
            FilterProjAddrs.Enabled = False
            FilterClient.Enabled = False
            txtProjectIDajxForPoDet.Enabled = False
            txtItemIDajxForPoDet.Enabled = False
            TxtDescription.Enabled = False
            txtUnits.Enabled = False
            txtrate.Enabled = False
            txtAmount.Enabled = False
            chkdServiceOrExp.Enabled = False
            lnkAttachFiles.Enabled = False
            LnkBttnPOhistory.Visible = False
            ImgListprojectForPoDet.Visible = False
            ImgListItemForPoDet.Visible = False
            FilterProject.Visible = False

            'Filter links of the detail line item
            FilterAct.Enabled = False
            FilterExp.Enabled = False
            ' Locking disables Add, Update and Save. Unlocking never re-enables Update or Save, so
            ' their state then depends on the other handlers.
            lnkAddLineItem.Enabled = False
            lnkUpdate.Enabled = False
            LnkSave.Enabled = False

        ElseIf Allow = RetVal Then
            TxtAjxVendor.Enabled = True
            imgListVendorID.Visible = True
            txtPODate.Enabled = True
            txtShipAddress.Enabled = True
            txtShipToAjx.Enabled = True
            cmbShipTo.Enabled = True
            TxtMemmo.Enabled = True
            cmbPaymentTerm.Enabled = True
            ChkIsActive.Enabled = True
            Image1.Visible = True
            ImgListShipToAddress.Visible = True
            FilterEmpVen.Enabled = True
            FilterProjAddrs.Enabled = True
            FilterClient.Enabled = True
            txtProjectIDajxForPoDet.Enabled = True
            txtItemIDajxForPoDet.Enabled = True
            TxtDescription.Enabled = True
            txtUnits.Enabled = True
            txtrate.Enabled = True
            txtAmount.Enabled = True
            chkdServiceOrExp.Enabled = True
            lnkAttachFiles.Enabled = True
            LnkBttnPOhistory.Visible = True
            ImgListprojectForPoDet.Visible = True
            ImgListItemForPoDet.Visible = True
            FilterProject.Visible = True

            'Enable the filter links of the detail line item
            FilterAct.Enabled = True
            FilterExp.Enabled = True
            ' Adding a line is re-enabled only while LnkBtnViewPO shows "Create New PO".
            If LnkBtnViewPO.Text = "Create New PO" Then lnkAddLineItem.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Stores the sort field in Session and flips fp_toggle, so clicking the same column twice
    ''' reverses the order. It rebinds the current page only when the grid already has rows. Any
    ''' exception is swallowed without logging.
    ''' </summary>
    Protected Sub GridPODetail_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles GridPODetail.SortCommand
        Try
            sortfield = e.SortExpression
            Session("sortfield_PODetail") = sortfield
            fp_toggle = Not fp_toggle
            If GridPODetail.Items.Count > 0 Then fp_BindGrid(GridPODetail.CurrentPageIndex)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' If items are received for the particular PODetailID returns 1, otherwise 0. -1 on exception
    ''' </summary>
    ''' <param name="POID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fp_chkIfItemsReceived(ByVal POID As String) As Integer
        ' The argument is compared against PODetailID despite its name. Under JET the braced value
        ' is quoted; other providers get the raw value. For example, a count of 3 returns 1, a
        ' count of 0 returns 0, and any exception returns -1.
        Dim lsSQLstring, lsItemRec As String
        Dim lsPODetailID, lsTotalRec As Integer
        Try
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lsSQLstring = "SELECT Count(*) FROM PurchaseOrderReceived WHERE PODetailID='{" & Replace(POID, "'", "''") & "}'"
            Else
                lsSQLstring = "SELECT Count(*) FROM PurchaseOrderReceived WHERE PODetailID='" & Replace(POID, "'", "''") & "'"
            End If
            lsItemRec = ""
            ' The scalar count is converted implicitly to Integer, so a non-numeric result raises
            ' and yields -1.
            lsTotalRec = mdlGDataAccess.gf_ExecuteQueryScalar(lsSQLstring, Session("cnGlobal"))
            If lsTotalRec > 0 Then
                Return 1 'PO ITEM RECEIVED no need to check further
            Else
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Marks the ship-to lookup attributes for refresh, refills the lookup controls and
    ''' activity/expense items, then rebuilds the project list. When there is no usable ship-to, a
    ''' single space is passed as the key.
    ''' </summary>
    Protected Sub chkFilters_CheckedChanged(sender As Object,e As EventArgs) Handles chkFilters.CheckedChanged
        Session("SetShipToAddrs_AjxAttribs") = True
        fp_FillAjaxControls()
        fp_FillActExpItems()

        'To update project dropdown on shipTo textchanged event using filter structure.
        If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim <> "" Then
            fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim)

            'To update project dropdown on shipTo textchanged event using filter structure.
        ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim <> "" Then
            fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "'", Session("cnGlobal")))
        Else
            fp_FillProjectsForPoDetails(" ")
        End If
    End Sub

    Protected Sub txtProjectIDajxForPoDet_TextChanged(sender As Object, e As EventArgs) Handles txtProjectIDajxForPoDet.TextChanged

        ' Rates are recalculated only when both project and item are filled. Every path ends with
        ' focus on the item box, because of the unconditional call after the If.
        If txtItemIDajxForPoDet.Text.Trim <> "" And txtProjectIDajxForPoDet.Text.Trim <> "" Then
            'Call to handle SFS Rate change.

            fp_HandleSFS_EFSRates()

            'Focus on Activity text-box
            txtItemIDajxForPoDet.Focus()

        ElseIf txtProjectIDajxForPoDet.Text.Trim <> "" Then
            txtItemIDajxForPoDet.Focus()
        End If
        txtItemIDajxForPoDet.Focus()
    End Sub

#Region " Linkbutton Clicked Events "
    ''' <summary>
    ''' The link has two states. In "Return" it only hides the edit panel and relabels itself
    ''' "Close". In "Close" it asks the client to navigate away, passing a flag that says how the
    ''' window was opened.
    ''' </summary>
    Protected Sub LnlClose_Click(sender As Object, e As EventArgs) Handles LnlClose.Click
        If LnlClose.Text = "Return" Then
            'When LnlClose button is clicked at Return state, the edit panel should be made invisible
            HideControls("Hide Edit Panel")

            LnlClose.Text = "Close"
            Exit Sub
        End If

        MaintainScrollPositionOnPostBack = False

        Dim lbFromSubmit As Integer
        'Fetch the FromSubmit parameter from the query string.
        If Request.QueryString Is Nothing OrElse Request.QueryString.Count <= 0 OrElse Request.Params.Item("FromSubmit") Is Nothing OrElse Request.Params.Item("FromSubmit") = "true" Then
            lbFromSubmit = 0
        Else
            lbFromSubmit = 1
        End If

        'Bug#1349-Set a Flag to signal the Alert if came from the Reminders
        'If the window is opened from a reminder mail link, the parameter "FromReminders" is present in the query string
        Dim lbFromReminder As Integer
        If Not (Request.QueryString.Item("FromReminders") Is Nothing) AndAlso Request.QueryString.Item("FromReminders") = "true" Then
            lbFromReminder = 1
        Else
            lbFromReminder = 0
        End If

        ' The integer flags are combined with a bitwise Or, and any nonzero result counts as True.
        ' For example, submit 0 with reminder 1 gives LogoutNavigator(true).
        If (lbFromSubmit Or lbFromReminder) Then
            'Message to Dialog to opened Remind User Dialog
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> LogoutNavigator(true); </script>")
        Else
            'close the Window
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> LogoutNavigator(false); </script>")
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Refreshes the detail panel's availability and focuses whichever PO number box is visible. It
    ''' then applies the vendor's stored payment term.
    ''' </summary>
    Protected Sub TxtAjxVendor_TextChanged(sender As Object, e As EventArgs) Handles TxtAjxVendor.TextChanged
        fp_SetDetailsPanel()

        If TxtBxAjxListPON.Visible Then
            TxtBxAjxListPON.Focus()
        Else
            TxtPONOAjx.Focus()
        End If

        'Set the term ID as saved with the selected vendor.
        Dim vTermID As String = String.Empty
        vTermID = fp_GetTermAssociatedWithVendor()

        ' With a stored term, the due date is 30 days after the PO date whatever the term's own
        ' length. Without one, the first term is selected and the due date is 30 days from today.
        If vTermID <> String.Empty Then
            cmbPaymentTerm.SelectedValue = vTermID
            txtDueDate.Text = DateAdd(DateInterval.Day, 30, ff_PODate())
        Else
            cmbPaymentTerm.SelectedIndex = 0
            txtDueDate.Text = DateAdd(DateInterval.Day, 30, Today)
        End If
    End Sub

    Private Function fp_GetTermAssociatedWithVendor() As String
        Dim vStatement As String = String.Empty
        ' Only Employee rows with IsSub=-1 match. The vendor text is quoted with single quotes
        ' doubled.
        vStatement = "SELECT TermID FROM Employee WHERE EmployeeID='" & Replace(TxtAjxVendor.Text.Trim(), "'", "''") & "' AND IsSub=-1;"
        Return gf_ExecuteQueryScalar(vStatement, Session("cnGlobal"))
    End Function


    ''' <summary>
    ''' Sets the editing panel's visibility
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_SetDetailsPanel()
        ' The detail panel opens only when a vendor is entered and either ship-to text is present
        ' or cmbShipTo's value is 3. It also stays closed while the previous-POs panel is
        ' displayed as "block". Visible always mirrors Enabled, so a disabled panel is never
        ' shown.
        If TxtAjxVendor.Text.Trim <> "" And (txtShipToAjx.Text.Trim <> "" Or cmbShipTo.SelectedValue = 3) Then
            If pnlGridPreviousPOs.Style.Item("display") <> "block" Then

                PanelEditPOdetail.Enabled = True

                PanelEditPOdetail.Visible = PanelEditPOdetail.Enabled 'Synchronized Visibility with Enabled property of panel
                ImgListprojectForPoDet.Visible = True
                ImgListItemForPoDet.Visible = True
            Else
                ImgListprojectForPoDet.Visible = False
                ImgListItemForPoDet.Visible = False
                PanelEditPOdetail.Enabled = False
                PanelEditPOdetail.Visible = PanelEditPOdetail.Enabled 'Synchronized Visibility with Enabled property of panel

            End If

        Else
            ImgListprojectForPoDet.Visible = False
            ImgListItemForPoDet.Visible = False
            PanelEditPOdetail.Enabled = False
            PanelEditPOdetail.Visible = PanelEditPOdetail.Enabled 'Synchronized Visibility with Enabled property of panel
        End If
    End Sub

    ''' <summary>
    ''' Each filter link clears ReturnURL and opens a filter window that writes its choice into the
    ''' named textbox. Project filters feed either the detail project box or the ship-to box.
    ''' </summary>
    Protected Sub FilterAct_Click(sender As Object, e As EventArgs) Handles FilterAct.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Activity", Page, "txtItemIDajxForPoDet")
    End Sub

    Protected Sub FilterEmpVen_Click(sender As Object, e As EventArgs) Handles FilterEmpVen.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Employee", Page, "TxtAjxVendor")
    End Sub

    Protected Sub FilterExp_Click(sender As Object, e As EventArgs) Handles FilterExp.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Expense", Page, "txtItemIDajxForPoDet")
    End Sub

    Protected Sub FilterProject_Click(sender As Object, e As EventArgs) Handles FilterProject.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Project", Page, "txtProjectIDajxForPoDet")
    End Sub

    Protected Sub FilterClient_Click(sender As Object, e As EventArgs) Handles FilterClient.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Client", Page, "txtShipToAjx")
    End Sub

    Protected Sub FilterProjAddrs_Click(sender As Object, e As EventArgs) Handles FilterProjAddrs.Click
        Session("ReturnURL") = ""

        gp_OpenFilterWindow("Project", Page, "txtShipToAjx")
    End Sub

    Protected Sub lnkAttachFiles_Click(sender As Object, e As EventArgs) Handles lnkAttachFiles.Click
        fp_OpenLinkedfile()
    End Sub

    ''' <summary>
    ''' Uses the PO GUID kept in ViewState. The script is registered only when that ID is non-empty,
    ''' and the window options come from Session.
    ''' </summary>
    Private Sub fp_OpenLinkedfile()
        Dim lsID As String
        lsID = ViewState("guidPOID")

        Dim vMousedownText As String
        vMousedownText = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & lsID
        vMousedownText = vMousedownText & "&Type=" & 8 & "'"
        If lsID <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "MyWin", vMousedownText & ",'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>")
        End If
    End Sub

    Protected Sub LinkBtnRI_Click(sender As Object, e As EventArgs) Handles LinkBtnRI.Click

        'If the setting is checked, block receiving items when the PO is not approved.
        Dim lbAllowRecvUnapprovedPO As Boolean

        Dim PONumber As String

        ' In create mode the PO number comes from the list textbox; otherwise it comes from
        ' TxtPONOAjx.
        If LnkBtnViewPO.Text = "Create New PO" Then
            PONumber = TxtBxAjxListPON.Text
        Else
            PONumber = TxtPONOAjx.Text

        End If
        ' The setting defaults to "0" and is coerced with CBool. When it is on and ApprovalStatus
        ' is not "2", an alert is shown and receiving stops.
        lbAllowRecvUnapprovedPO = CBool(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMPURCHASEORDER_ALLOWRECEIVEUNAPPROVEDPO", "0", False, "", False))

        If lbAllowRecvUnapprovedPO = True And ViewState("ApprovalStatus") <> "2" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> BRINOMEXShowModalAlert('" & Page.Title & "','Your settings do not allow you to \n receive items against unapproved " & Session("PurchaseOrder_CustomLabel") & "!.'); </script>")
            Exit Sub
        End If

        ' An empty PO number does nothing. For an active PO, the number is remembered in Session,
        ' FROM_PO is set, and the browser is redirected to the receive page with the number, term
        ' and POID. For an inactive PO, only the link's tooltip changes.
        If PONumber <> "" Then
            ' The IsInActive scalar is coerced to Boolean by Not, so an unknown PO number raises
            ' here.
            If Not gf_ExecuteQueryScalar("SELECT IsInActive FROM PurchaseOrder WHERE PONumber='" & Replace(PONumber, "'", "''") & "'", Session("cnGlobal")) Then
                Session.Item("PrevPONO_AfterRecieveItems") = PONumber
                'The entire PO Number is passed to the Receive Items Page
                Session("FROM_PO") = True
                Response.Redirect("../PurchaseOrder/RecieveItemsCreateVendorBill.aspx?ParamPONumber=" & PONumber & " &ParamchkShowAll=True&TermID=" & cmbPaymentTerm.SelectedValue & "&POID=" & Session("POID").ToString)
            Else
                'Items cannot be received against an inactive PO
                LinkBtnRI.ToolTip = "Cannot receive items against inactive PurchaseOrders"
            End If
        End If

    End Sub
End Class
