' Runs the line-item part of a purchase order page: it lists the order's detail rows in a grid,
' loads a selected row into the editing boxes, fills in rates when an item is chosen, and inserts
' new detail rows. Grid events feed each other through ViewState. ItemCommand stores the chosen
' action, and SelectedIndexChanged reads it to decide between opening the editor and asking for
' delete confirmation. Row binding adds the amounts into f_totalAmount, and the footer then
' displays that sum. Permissions and approval status come from Session and ViewState and decide
' which buttons stay enabled.
#Region " Imports "
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2017Netx64.PageMethods
#End Region

Partial Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

#Region " Page Property Declarations "
    ''' <summary>
    ''' Running total of the Amount column for the current binding pass, increased once per data row
    ''' in GridPODetail_ItemDataBound and shown in the footer. A new page instance is built for each
    ''' request, so the total restarts at zero every time.
    ''' </summary>
    Dim f_totalAmount As Double

    ''' <summary>
    ''' Controls that are shown, hidden or locked while a line item is edited or a delete is
    ''' confirmed.
    ''' </summary>
    Protected WithEvents CommandPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents LnlClose As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlSchedule As System.Web.UI.WebControls.Panel
    Protected WithEvents lblShipTo As System.Web.UI.WebControls.Label
    Protected WithEvents PanelEditPOdetail As System.Web.UI.WebControls.Panel
    Protected WithEvents txtUnits As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtrate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TxtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAmount As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkdServiceOrExp As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TxtLineItemMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents PanelAlert As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTextDesc As System.Web.UI.WebControls.Label
#End Region

#Region " Private Methods "
    'Validates the required fields
    Private Function ff_RequiredFieldsExists(Optional ByVal Fld1 As String = "",
                                             Optional ByVal Fld2 As String = "",
                                             Optional ByVal Fld3 As String = "",
                                             Optional ByVal Fld4 As String = "") As Boolean
        Dim STR As String = ""
        Dim STR1 As String = ""
        ' The check fails if any of the four values is empty or only whitespace. For example, Fld1
        ' "V100" and Fld2 "  " fail because Trim("  ") is "".
        If Trim(Fld1) = "" Or Trim(Fld2) = "" Or Trim(Fld3) = "" Or
                Trim(Fld4) = "" Then
            ' Uses the custom vendor and project labels from Session when they are set, so the
            ' alert shows the same wording as the page. The ship-to label text is also included,
            ' with its colon removed.
            If Session("VNDRCustonLabel") & "" <> "" Then
                STR = CType(Session("VNDRCustonLabel"), String)
            Else
                STR = "Vendor ID"
            End If

            If Session("gs_Project_CusLabels_0") & "" <> "" Then
                STR1 = CType(Session("gs_Project_CusLabels_0"), String)
            Else
                STR1 = "Project ID"
            End If

            Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder),
                                                       "Alert Message",
                                                       "<script language=Javascript> " &
                                                       "BRINOMEXShowModalAlert('" & Page.Title &
                                                       "','" & STR & ", " &
                                                       lblShipTo.Text.Trim.Replace(":", "") &
                                                       ", " & STR1 & " and ItemID are required fields " &
                                                       "and cannot be left blank.');" &
                                                       " </script>")

            ' Focus goes to the first blank field, checked in the same order as the parameters.
            If Trim(Fld1) = "" Then
                TxtAjxVendor.Focus()
            ElseIf Trim(Fld2) = "" Then
                txtShipToAjx.Focus()
            ElseIf Trim(Fld3) = "" Then
                txtProjectIDajxForPoDet.Focus()
            ElseIf Trim(Fld4) = "" Then
                txtItemIDajxForPoDet.Focus()
            End If
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts one new PurchaseOrderDetail row built from the editor boxes. A new GUID becomes the
    ''' detail ID, and the line number is one past the current highest. A non-numeric Units or Rate
    ''' box makes the CType conversion throw before the row is added, so nothing is written.
    ''' </summary>
    Sub SavePODeatils(ByVal POID)

        Dim iSQL As String
        Dim iRow As DataRow
        Dim iTable As New DataTable
        Dim iAdapter As OleDbDataAdapter
        Dim iBuilder As OleDbCommandBuilder
        Dim iMemo As String
        Dim iLineNo As Integer
        Dim gid As Guid

        ' The condition 1=2 returns no rows, so Fill gets only the table schema. The command
        ' builder then creates the INSERT statement that Update runs for the added row.
        iAdapter = New OleDbDataAdapter("select * from PurchaseOrderDetail where 1=2", CType(Session("cnGlobal"), OleDbConnection))
        iBuilder = New OleDbCommandBuilder(iAdapter)
        iAdapter.Fill(iTable)

        iRow = iTable.NewRow()

        gid = Guid.NewGuid

        ' The line-number query uses Session("POID"), while the row itself takes the POID
        ' argument, so both must refer to the same order for the numbering to be consistent.
        Dim iguidPOID As String = mdlGProc.gf_IsGuidMalformed(Session("POID"))

        iSQL = String.Empty

        ' The GUID literal is written differently for each provider. "SQL" gets a quoted '{...}'
        ' string, and every other provider gets the {guid {...}} escape.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            iSQL = "SELECT Max(LineNumber) FROM PurchaseOrderDetail " &
                   "WHERE POID='{" & iguidPOID & "}';"
        Else
            iSQL = "SELECT Max(LineNumber) FROM PurchaseOrderDetail " &
                   "WHERE POID={guid {" & iguidPOID & "}};"
        End If

        ' An empty scalar means the order has no lines yet, so numbering starts at 1. Otherwise,
        ' if the highest LineNumber is 3, the new line gets 4.
        iLineNo = If(gf_ExecuteQueryScalar(iSQL, Session("cnGlobal")) = "", 1,
                    CInt(gf_ExecuteQueryScalar(iSQL, Session("cnGlobal"))) + 1)

        With iRow
            .Item("POID") = POID
            .Item("PODetailID") = gid

            .Item("ItemID") = txtItemIDajxForPoDet.Text
            .Item("ItemType") = If(chkdServiceOrExp.Checked, 1, 0)
            .Item("Description") = TxtDescription.Text.Trim

            .Item("ProjectID") = txtProjectIDajxForPoDet.Text
            ' The client is looked up from the Project table using the project ID typed in the
            ' box. Single quotes are doubled so they stay inside the SQL string literal.
            .Item("ClientID") = gf_ExecuteQueryScalar("SELECT clientid FROM Project WHERE projectid='" _
                                                       & txtProjectIDajxForPoDet.Text.Replace("'", "''") & "'", Session("cnGlobal"))

            .Item("Units") = CType(txtUnits.Text, Double)
            .Item("Rate") = CType(txtrate.Text, Double)

            iMemo = gf_CleanString(TxtLineItemMemo.Text.Trim)

            .Item("PODMemo") = iMemo

            .Item("LineNumber") = iLineNo

            ' Both timestamps are stored as the server's current time converted to UTC.
            .Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
            .Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
        End With

        iTable.Rows.Add(iRow)
        iAdapter.Update(iTable)
    End Sub

    'Reinitializes the textboxes to null values

    Sub fp_PODetailsNewMode()
        ' The mode flag is stored in Session and tells later saves that this is a new line, not an
        ' edit of an existing one.
        Session("PODETAILMODE") = "NEW"

        'SEt the txtboxes to a null value and rates to 0 by default
        txtProjectIDajxForPoDet.Text = ""
        ' Default units of 1 and a rate of 0 give a starting amount of 0, which matches txtAmount.
        txtrate.Text = "0"
        txtUnits.Text = "1"
        txtItemIDajxForPoDet.Text = ""
        TxtDescription.Text = ""
        txtAmount.Text = "0"
        TxtLineItemMemo.Text = ""

        chkdServiceOrExp.Checked = False

        'Applying the focus to project id
        txtProjectIDajxForPoDet.Focus()

        TxtPONOAjx.Enabled = False

        ChkIsActive.Enabled = False
        ' Cloning follows the user's add-new permission stored in Session.
        LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")

    End Sub

    ''' <summary>
    ''' Rates are looked up only when both project and item are filled in. Either way, the final
    ''' txtUnits.Focus call is the one that takes effect, because it is the last focus request.
    ''' </summary>
    Protected Sub txtItemIDajxForPoDet_TextChanged(sender As Object, e As EventArgs) _
                                                  Handles txtItemIDajxForPoDet.TextChanged

        Dim mStrProjectID As String = ""
        Dim mStrItemID As String = ""

        mStrProjectID = txtProjectIDajxForPoDet.Text.Trim
        mStrItemID = txtItemIDajxForPoDet.Text.Trim

        If mStrProjectID <> "" And mStrItemID <> "" Then
            fp_HandleSFS_EFSRates()
            TxtDescription.Focus()
        End If
        txtUnits.Focus()
    End Sub

    ''' <summary>
    ''' Fills the rate box for the chosen item and recomputes the amount. A checked chkdServiceOrExp
    ''' uses the service rate lookup, and an unchecked one uses the expense rate lookup.
    ''' </summary>
    Private Sub fp_HandleSFS_EFSRates()
        Dim mTimeRate As Double
        Dim mTimePayRate As Double
        Dim mExpenseRate As Double
        Dim mExpMarkupInternal As Double
        Dim mExpMarkupExternal As Double
        Dim mExpMarkupPermanent As Double

        Dim mTimeBillCat As Integer

        Dim mLabCat As String = ""
        Dim mRC As String = ""

        Dim mAutoGenerate As Boolean = False
        Dim mErrorMessage As String = ""

        Dim strJTD_AutoGenerate As String = ""

        If chkdServiceOrExp.Checked = True Then

            'get time rates
            Dim mStrIsBillable As String = ""

            Dim strVendorID As String = TxtAjxVendor.Text.Trim
            Dim strItemID As String = gf_CleanString(txtItemIDajxForPoDet.Text.Trim)
            Dim strProjectID As String = txtProjectIDajxForPoDet.Text.Trim
            Dim blnCheckInOutRates As Boolean = False
            ' mTimeRate and mTimePayRate are still 0 here, so both rate values go in as zero.
            Dim decTimeRate As Decimal = mTimeRate
            Dim decTimePayRate As Decimal = mTimePayRate
            Dim strTimeBillCat As String = ""
            Dim strLabCat As String = ""
            Dim strRC As String = ""

            Dim decExpenseRate As Double = 0
            ' These starting values are what gets passed into gp_GetCorrectRates.
            Dim decExpMarkupInternal As Double = -9999
            Dim decExpMarkupExternal As Double = -9999
            Dim decExpMarkupPermanent As Double = -9999

            Call gp_GetCorrectRates(strVendorID, strItemID, strProjectID, blnCheckInOutRates,
                                        decTimeRate, decTimePayRate, mStrIsBillable, strTimeBillCat,
                                        strLabCat, strRC, decExpenseRate, decExpMarkupInternal,
                                        decExpMarkupExternal, decExpMarkupPermanent)

            ' After the call, the value in decTimePayRate goes into mTimeRate, and that is what
            ' the rate box shows.
            mTimeRate = CType(decTimePayRate, Double)
            mTimePayRate = CType(decTimeRate, Double)

            'changed mTimeRate and mTimePayrate 29-aug-2013
            txtrate.Text = mTimeRate
        Else

            ' Project and vendor are passed in the opposite order from gp_GetCorrectRates. For
            ' expenses, mTimeRate supplies the rate box.
            Call gp_GetCorrectExpenseRates(txtProjectIDajxForPoDet.Text.Trim, TxtAjxVendor.Text.Trim,
                                       gf_CleanString(txtItemIDajxForPoDet.Text.Trim), mExpenseRate, mTimeRate,
                                       mTimePayRate, mExpMarkupInternal, mExpMarkupExternal,
                                       mExpMarkupPermanent, mTimeBillCat, mLabCat, mRC)
            txtrate.Text = mTimeRate
        End If

        ' Amount is units times rate from the box text. For example, units 2 and rate 37.5 give
        ' 75.
        txtAmount.Text = CType(txtUnits.Text, Double) * CType(txtrate.Text, Double)

    End Sub


#End Region

    Private Sub GridPODetail_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridPODetail.Init

        ' Applies decimal formatting to grid columns 8, 9 and 10, which hold units, rate and
        ' amount.
        gf_ApplyDecimalFormatterToGridColumn(
                                              New Object() {GridPODetail.Columns(8), GridPODetail.Columns(9),
                                                            GridPODetail.Columns(10)},
                                                            New Object() {"Unit", "Rate", "Amount"}, False)
    End Sub

    ''' <summary>
    ''' Records which row button was clicked so GridPODetail_SelectedIndexChanged can tell an open
    ''' from a delete. The choice is keyed on CommandArgument, not CommandName.
    ''' </summary>
    Protected Sub GridPODetail_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles GridPODetail.ItemCommand

        Select Case e.CommandArgument.ToString()
            Case "SelectRow"
                ViewState("action") = "Select"
            Case "DeleteRow"
                ViewState("action") = "Delete"
        End Select

    End Sub

    Private Sub GridPODetail_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridPODetail.ItemCreated
        If e.Item.ItemType = ListItemType.Header Then

            ' Header tooltips are set by cell position, so they must change if grid columns are
            ' added or reordered.
            e.Item.Cells(4).ToolTip = "Project ID"
            e.Item.Cells(5).ToolTip = "Client ID"
            e.Item.Cells(6).ToolTip = "Item ID (Service or Expense) "
            e.Item.Cells(7).ToolTip = "Item Description"
            e.Item.Cells(8).ToolTip = "Units In Hand"
            e.Item.Cells(9).ToolTip = "Item Rate"
            e.Item.Cells(10).ToolTip = "Total Amount"
            e.Item.Cells(12).ToolTip = "Is item Service or Expense"
            e.Item.Cells(11).ToolTip = "Line Number"
            e.Item.Cells(13).ToolTip = "Click the red round icon to delete line item"

        End If

    End Sub

    ''' <summary>
    ''' For each data row, this formats the amount as currency, turns off the delete button where
    ''' the row or the user's rights do not allow it, and adds the amount into f_totalAmount. The
    ''' footer row, bound last, shows that total.
    ''' </summary>
    Protected Sub GridPODetail_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridPODetail.ItemDataBound

        Try

            If e.Item.ItemType = ListItemType.Item Or
                e.Item.ItemType = ListItemType.EditItem Or
                 e.Item.ItemType = ListItemType.AlternatingItem Then

                'amount
                If Not IsNothing(e.Item.Cells(10).Text.Trim) Then
                    e.Item.Cells(10).Text = FormatCurrency(e.Item.Cells(10).Text.Trim, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If

                'Security fixes for Delete button
                'Handling For Approved and Authorized Payment Cases
                If e.Item.Cells(1).Text.Replace("&nbsp;", "").Trim <> "" Then
                Else
                    Dim imgDeleteButton As ImageButton =
                        CType(e.Item.FindControl("imgDeleteButton"), ImageButton)
                    imgDeleteButton.Enabled = False

                End If

                ''if pogen is ganerated the user will not be able to delete the po detail
                ''without dlete permissions
                If Session("giPurchaseOrder_AllowEditApprovedPO") = False _
                   And ViewState("ApprovalStatus") = "2" Then

                    Dim imgDeleteButton1 As ImageButton = CType(e.Item.FindControl("imgDeleteButton"), ImageButton)
                    imgDeleteButton1.Enabled = False
                    imgDeleteButton1.ToolTip = "Delete disabled due to security reason"

                ElseIf Not Session("giPurchaseOrder_AllowUpdate") Then


                    Dim imgDeleteButton As ImageButton = CType(e.Item.FindControl("imgDeleteButton"), ImageButton)
                    imgDeleteButton.Enabled = False
                    imgDeleteButton.ToolTip = "Delete disabled due to security reason"


                End If

                ' The cell was already formatted as currency above, so it is converted back to a
                ' number before being added. Blank cells are skipped.
                If e.Item.Cells(10).Text.Replace("&nbsp;", "").Trim <> "" Then
                    f_totalAmount = CType(
                                          f_totalAmount +
                                           gf_ConvertUSNumToGlobalDecimal(e.Item.Cells(10).Text), Double)

                End If

            End If

            If e.Item.ItemType = ListItemType.Footer Then

                e.Item.Cells(10).Text =
                    FormatCurrency(f_totalAmount, System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
                e.Item.Cells(10).Style.Add("font-size", "8pt")
                e.Item.Cells(10).Style.Add("font-weight", "bold")
            End If

        Catch ex As Exception
            ' Any failure is logged, and the row keeps whatever formatting was applied before the
            ' failure.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    Protected Sub GridPODetail_PageIndexChanged(ByVal source As Object,
                                     ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles GridPODetail.PageIndexChanged
        GridPODetail.CurrentPageIndex = e.NewPageIndex
        ' The grid is bound again for the new page, so f_totalAmount only covers rows bound during
        ' this request.
        fp_BindGrid(GridPODetail.CurrentPageIndex)
    End Sub

    ''' <summary>
    ''' Runs after ItemCommand has stored the action. It loads the selected detail into the editors,
    ''' switches to EDIT mode and applies approval rights. It then prepares the delete confirmation
    ''' text and either hides the grid for editing or locks the page for the delete prompt.
    ''' </summary>
    Protected Sub GridPODetail_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridPODetail.SelectedIndexChanged

        lnkAddLineItem.Enabled = True
        ChkIsActive.Enabled = True

        fp_ProcessSessionVariables()

        Session("PODETAILMODE") = "EDIT"

        'Putting the check here for security fixes that if user has right for
        'PO approve.

        fp_SetDetailsPanel()

        If Session("giPurchaseOrder_AllowEditApprovedPO") = False _
           And ViewState("ApprovalStatus") = "2" Then
            'Setting it to False if Approved and Session given false 
            'privelege of converting approved PO to unapproved
            fp_AllowApprovedEdit(False)
        Else

            fp_AllowApprovedEdit(True)
        End If

        Dim iOrderCaption As String = ""
        ' Appending "" turns a missing Session value into an empty string. A plural custom label
        ' is changed to the singular form.
        iOrderCaption = Session("PurchaseOrder_CustomLabel") & ""

        If iOrderCaption = "" Then
            iOrderCaption = "Purchase Order"
        End If

        If iOrderCaption = "Purchase Orders" Then
            iOrderCaption = "Purchase Order"
        End If

        Try
            If GridPODetail.Items.Count > 0 And GridPODetail.Visible = True Then

                ' If items were received against the line, the warning about removing receipt
                ' history is shown. Exit Sub then skips the generic delete prompt and the later
                ' fp_GetLinkFilesCount call.
                If GridPODetail.SelectedIndex <> -1 AndAlso fp_chkIfItemsReceived(GridPODetail.SelectedItem.Cells(1).Text) > 0 Then

                    msg = "The " & iOrderCaption & " you are trying to delete "

                    msg += "has items received against it. Are you sure "

                    msg += "you want to delete this " & iOrderCaption & " and "

                    msg += "the history of items received against it?"

                    fp_AttachMsgOnDelete()

                    If ViewState("action") = "Select" Then
                        HideControls("Hide Grid")
                        LnlClose.Text = "Return"
                    End If

                    Exit Sub

                Else

                    If GridPODetail.SelectedIndex <> -1 Then


                        Dim iSQL As String = ""
                        Dim iRequisitionID As String = ""

                        ' The order is found by PO number. The number comes from the list box when
                        ' the view link reads "Create New PO" and from the PO number box
                        ' otherwise.
                        iRequisitionID = gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE " &
                                                                "PONumber='" & If(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text).Replace("'", "''") & "'", Session("cnGlobal"))

                        ' Here JET gets the {guid {...}} escape and every other provider gets a
                        ' quoted '{...}' string.
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            iSQL = "SELECT COUNT(*) FROM PurchaseorderDetail where " &
                               "POID={guid {" & iRequisitionID & "}};"

                        Else
                            iSQL = "SELECT COUNT(*) FROM PurchaseorderDetail " &
                            "where POID='{" & iRequisitionID & "}';"
                        End If

                        'Issue
                        'When you have only one record for PO and you delete it, it says " Are you sure want to delete this Item?".

                        Dim mintNoOfRecordsInPODets As Integer = CType(gf_ExecuteQueryScalar(iSQL, Session("cnGlobal"), "Double"), Integer)

                        ' When only one line remains, the prompt names the whole order rather than
                        ' just the item.
                        If mintNoOfRecordsInPODets = 1 Then
                            lblTextDesc.Text = "Are you sure you want to delete this " & iOrderCaption & "?"
                        Else
                            lblTextDesc.Text = "Are you sure you want to delete this Item?"
                        End If

                    End If
                End If
            End If

        Catch ex As Exception

            'now log the exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

        ' A delete leaves the alert panel as the only active area until the user answers it.
        If ViewState("action") = "Delete" Then
            lnkUpdate.Enabled = False
            PanelAlert.Visible = True
            PanelEditPOdetail.Enabled = False
            pnlSchedule.Enabled = False
            GridPODetail.Enabled = False
            CommandPanel.Enabled = False
        End If

        If ViewState("action") = "Select" Then
            HideControls("Hide Grid")
            LnlClose.Text = "Return"
        End If

        fp_GetLinkFilesCount()

    End Sub

    ''' <summary>
    ''' Copies the prepared msg into the alert label. When the action is Delete, or pDletePO is
    ''' True, it also locks editing, the grid and the command panel.
    ''' </summary>
    Private Sub fp_AttachMsgOnDelete(Optional ByVal pDletePO As Boolean = False)
        lblTextDesc.Text = msg
        If ViewState("action") = "Delete" Or pDletePO = True Then
            lnkUpdate.Enabled = False
            PanelAlert.Visible = True
            PanelEditPOdetail.Enabled = False
            pnlSchedule.Enabled = False
            GridPODetail.Enabled = False
            CommandPanel.Enabled = False
        End If

    End Sub

#Region " Control Event Handlers "
    ''' <summary>
    ''' Clears the editor boxes, sets buttons from Session rights, and then reads the
    ''' PurchaseOrderDetail row whose ID is in cell 1 of the selected grid item.
    ''' txtProjectIDajxForPoDet is not cleared first, so if no row is found it keeps its earlier
    ''' value while PODetailID is cleared.
    ''' </summary>
    Sub fp_ProcessSessionVariables()
        'SEt the txtboxes to a null value

        txtItemIDajxForPoDet.Text = ""

        chkdServiceOrExp.Checked = False


        TxtDescription.Text = ""
        txtItemIDajxForPoDet.Text = ""
        txtUnits.Text = ""
        txtrate.Text = ""
        TxtLineItemMemo.Text = ""

        LnkSave.Enabled = False

        lnkUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
        lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")


        TxtPONOAjx.Enabled = False

        'now get the corresponding record of the POid .
        Dim iDataReader As IDataReader = Nothing
        Dim iStrSQL As String = String.Empty

        Dim iRate As Double
        Dim iUnits As Double

        Dim iItemType As String = String.Empty
        Dim iProjectID As String = String.Empty
        Dim iItemID As String = String.Empty

        iUnits = 0
        iRate = 0

        Try

            iStrSQL = "SELECT * FROM PurchaseOrderDetail " &
                      "WHERE PODetailID = '" & GridPODetail.SelectedItem.Cells(1).Text.Trim.Replace("'", "''") & "';"

            iDataReader = gf_ExecuteReader(iStrSQL, Session("cnGlobal"))

            If iDataReader.Read Then
                Session("ClientMode22") = "Edit"
                ' The detail ID is saved in ViewState so later postbacks know which row is being
                ' edited.
                ViewState("PODetailID") = GridPODetail.SelectedItem.Cells(1).Text.Trim

                ' Appending "" turns a NULL text column into an empty string. Any other exception
                ' is caught below, and fields not yet filled stay cleared.
                txtItemIDajxForPoDet.Text = iDataReader("ItemID") & ""

                'Setting the check value for Service or Expense
                chkdServiceOrExp.Checked = iDataReader("ItemType")


                TxtDescription.Text = iDataReader("Description") & ""
                txtProjectIDajxForPoDet.Text = iDataReader("ProjectID") & ""
                txtUnits.Text = FormatNumber(iDataReader("Units"),
                                             gs_DecimalPlacesForUnits)
                txtrate.Text = FormatCurrency(iDataReader("Rate"),
                                              gs_DecimalPlacesForRates)

                ' Units and rate are read back from their formatted text before multiplying. For
                ' example, units "2.00" and rate "$10.00" give 20, which is then formatted as
                ' currency.
                If txtUnits.Text <> "" Then
                    iUnits =
                    CType(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(
                        txtUnits.Text)), Decimal)
                End If

                If txtrate.Text <> "" Then
                    iRate = CType(gf_ConvertUSNumToGlobalDecimal(
                            gf_ConvertNumToUSDecimal(txtrate.Text)), Decimal)
                End If

                txtAmount.Text = iUnits * iRate
                'Loading text data from database into CRTF control
                TxtLineItemMemo.Text =
                    mdlGProc.CRTF2Text(iDataReader("PODMemo")) & ""

                txtAmount.Text = FormatCurrency(txtAmount.Text,
                                                CType(
                                                    HttpContext.Current.Session("DecimalPlacesForAmounts"),
                                                    Integer))

            Else
                ViewState("PODetailID") = Nothing
            End If

            gp_CloseReader(iDataReader)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            'now closing the reader
            gp_CloseReader(iDataReader)

            iStrSQL = Nothing
            iItemType = Nothing
            iProjectID = Nothing
            iItemID = Nothing

        End Try


    End Sub


    Protected Sub LnkNewRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkNewRecord.Click

        fp_NewPO()
    End Sub

    ''' <summary>
    ''' Puts the page into new-order mode. It clears the stored order GUID, shows the editable PO
    ''' number box in place of the list, and disables cloning and adding line items.
    ''' </summary>
    Private Sub fp_NewPO()
        'Assign a default value to guidPOID.
        ViewState("guidPOID") = ""
        LnkClone.Enabled = False

        TxtPONOAjx.Enabled = True
        TxtPONOAjx.Visible = True
        TxtBxAjxListPON.Visible = False

        fp_NewMode()

        lnkAddLineItem.Enabled = False

        ' Records new-order mode in Session for later steps of the page.
        Session("OprsnMode") = "new"


    End Sub

    ''' <summary>
    ''' Saving edits is handled entirely by fp_Update.
    ''' </summary>
    Protected Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click

        fp_Update()

    End Sub

#End Region


End Class
