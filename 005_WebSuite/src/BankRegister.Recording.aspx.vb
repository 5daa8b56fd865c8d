' Manages the bank register grid: it appends blank entries to the register table held in Session,
' binds that table to the grid, and shows running and total balances. It also classifies and saves
' an edited row. A user's "AddNew" command reaches AddNewRow, which first records any pending
' blank entry, then adds a row, rebinds and recalculates totals. For other commands, ItemCommand
' only sets ViewState("Operation"), and SelectedIndexChanged acts on it later. ItemDataBound
' computes each row's running balance, starting from ViewState("fdRunningBalance"). AddNewRow must
' set that value before binding. The hidden field hdnBlankEntryPresent tracks whether an unsaved
' blank row exists.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.OleDb
Imports System.Drawing


Partial Public Class BankRegister
    Inherits BasePage

    ''' <summary>
    ''' Copies each adapter field into Session under a key that matches the field's name.
    ''' </summary>
    Private Sub SaveAdapterStateInSessions()
        Session("daAPTransaction") = daAPTransaction
        Session("daAPTransaction_Update") = daAPTransaction_Update
        Session("daAPTransactionDetails") = daAPTransactionDetails
        Session("daAPTransactionDetails_Update") = daAPTransactionDetails_Update
        Session("daAPCheckDetails") = daAPCheckDetails
        Session("daAPDeposit") = daAPDeposit
        Session("daAPDepositDetails") = daAPDepositDetails
    End Sub

    ''' <summary>
    ''' Items.Count covers only the rows on the current grid page. An empty page therefore gets a
    ''' fresh blank entry.
    ''' </summary>
    Private Sub fp_AddDummyRowInBRGrid()
        If gridBankRegister.Items.Count = 0 Then
            AddNewRow(True)
        End If
    End Sub

    ''' <summary>
    ''' When an unsaved blank entry is flagged, it is recorded before anything else. That way a
    ''' second blank row is not stacked on top of an unrecorded one. A new row is added when a new
    ''' record is asked for, or when the register table is empty.
    ''' </summary>
    Private Sub AddNewRow(Optional ByVal AddNewRecord As Boolean = False, Optional ByVal isUpdate As Boolean = False)
        Try
            If hdnBlankEntryPresent.Value = "true" Then
                Call fp_RecordTransaction(Me.ff_GetSelectedRow())
            End If
            If Session("fdt_BankAcctDataSource") IsNot Nothing Then
                Dim dt As DataTable = CType(Session("fdt_BankAcctDataSource"), DataTable)
                Dim iTotalColumns As Int16 = 0
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To gridBankRegister.Items.Count - 1
                    Next
                End If
                Dim drNew As DataRow
                If AddNewRecord Or dt.Rows.Count = 0 Then
                    hdnBlankEntryPresent.Value = "true"
                    hdnSelectNewAddRow.Value = "true"
                    drNew = dt.NewRow
                    ' New entries default to today's date, the next journal entry number and a
                    ' zero balance.
                    drNew("Transaction Date") = Now.ToShortDateString
                    Call fp_SetNewJrnlEntryNumber()
                    drNew("Num") = fNewJrnlEntryNumber
                    drNew("Balance") = 0
                    dt.Rows.Add(drNew)
                    ' Jumps to the page that holds the new last row. For example, 25 rows with
                    ' PageSize 10 give (25-1)\10 = 2, the third page, which holds row index 24.
                    gridBankRegister.CurrentPageIndex = (dt.Rows.Count - 1) \ gridBankRegister.PageSize
                End If

                Session("fdt_BankAcctDataSource") = dt
                ' The opening balance is the bank account's balance as of the From date. It must
                ' be stored in ViewState before fp_BindGrid, because ItemDataBound seeds each
                ' row's running balance from ViewState("fdRunningBalance").
                fdRunningBalance = mdlAP.gf_AccountBalance(ViewState("BankAccountID"), CDate(txtFromDate.Text))
                fdOpenningBalance = fdRunningBalance
                ViewState("fdRunningBalance") = fdRunningBalance

                Call fp_BindGrid(dt, gridBankRegister)

                ' Runs after binding, because the footer totals are read from the text boxes of
                ' the newly bound items.
                Call fp_CalculateBalance()
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds through the table's DefaultView, so any sort set here stays on the table's default
    ''' view. fp_toggle decides the direction, and an empty sort expression leaves the current sort
    ''' unchanged.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As DataGrid, Optional ByVal pSortExpression As String = "")
        Try
            ' Create data view.
            Dim dv As DataView = Nothing
            dv = pDt.DefaultView

            If pSortExpression <> "" Then
                If fp_toggle = True Then
                    dv.Sort = pSortExpression & " ASC"
                Else
                    dv.Sort = pSortExpression & " DESC"
                End If
            End If
            ' Bind the grid.
            pGrid.DataSource = Nothing
            pGrid.DataSource = dv
            pGrid.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The footer totals come from the text boxes on the visible page only. The balance label,
    ''' however, uses Compute over every row of the session table, so it covers all pages.
    ''' </summary>
    Private Sub fp_CalculateBalance()
        Try
            Dim fCalculatedBalance As Double
            Dim fPaymentAmt As Decimal = fp_TotalAmountGrid("txtPayment", True)
            Dim fDepositAmt As Decimal = fp_TotalAmountGrid("txtDeposit", True)
            fCalculatedBalance = fDepositAmt - fPaymentAmt + fdOpenningBalance

            Dim fTotalDep As Object = CType(Session("fdt_BankAcctDataSource"), DataTable).Compute("Sum(Deposit)", "Deposit IS NOT NULL OR Deposit=''")
            Dim fTotalPayment As Object = CType(Session("fdt_BankAcctDataSource"), DataTable).Compute("Sum(Payment)", "Payment IS NOT NULL OR Payment=''")
            Dim fdTotalBalance As Decimal
            ' Compute returns DBNull when no row matches, and that is treated as zero. For
            ' example, deposits of 500, payments of 200 and an opening balance of 1000 give 1300.
            fdTotalBalance = ((If(fTotalDep Is DBNull.Value, 0, CDec(fTotalDep))) - (If(fTotalPayment Is DBNull.Value, 0, CDec(fTotalPayment))))
            fdTotalBalance = fdTotalBalance + fdOpenningBalance
            lblNumBalance.Text = fdTotalBalance.ToString("c")
            ' A negative balance is shown in a red tone, and zero or positive in black.
            If fdTotalBalance < 0 Then
                lblNumBalance.ForeColor = Color.FromArgb(235, 75, 48)
            Else
                lblNumBalance.ForeColor = Color.Black
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sums the text of the named text box across the grid items on the current page, with empty
    ''' text counted as 0. CDec parses the text using the current culture.
    ''' </summary>
    Private Function fp_TotalAmountGrid(ByVal cntrlID As String, Optional ByVal assignFooter As Boolean = False) As Decimal
        fp_TotalAmountGrid = 0
        Dim i As Integer
        For i = 0 To Me.gridBankRegister.Items.Count - 1
            fp_TotalAmountGrid += CDec(IIf(String.IsNullOrEmpty(CType(gridBankRegister.Items(i).FindControl(cntrlID), TextBox).Text), 0, CType(gridBankRegister.Items(i).FindControl(cntrlID), TextBox).Text))
        Next
        If assignFooter Then
            Dim footername As String = ""
            Select Case cntrlID
                Case "txtPayment"
                    footername = "lblTotalPaymentAmount"
                Case "txtDeposit"
                    footername = "lblTotalDepositAmount"
            End Select
            ' Controls(0) is the grid's inner table. Its second-to-last child is taken as the
            ' footer row whose total label gets the formatted sum.
            Dim intNumberOfFooter As Integer = gridBankRegister.Controls.Item(0).Controls.Count
            Dim oGridItem As DataGridItem = gridBankRegister.Controls.Item(0).Controls.Item(intNumberOfFooter - 2)
            CType(oGridItem.FindControl(footername), Label).Text = FormatCurrency(fp_TotalAmountGrid, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If
    End Function

    ''' <summary>
    ''' Clears the remembered transaction ID, saves the display settings and returns to the first
    ''' page before reloading, so the reload starts from a clean state.
    ''' </summary>
    Private Sub lnkRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRefresh.Click
        Try
            Session("pAPTransactionID") = Nothing
            Call fp_SaveDisplaySettings()
            gridBankRegister.CurrentPageIndex = 0
            fp_FillTransactions()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only "AddNew" acts right away, after checking the add permission in Session. The other
    ''' commands just record the operation, which SelectedIndexChanged reads when it is raised after
    ''' ItemCommand. DeleteRow is matched on CommandName, while the other two are matched on
    ''' CommandArgument.
    ''' </summary>
    Private Sub gridBankRegister_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridBankRegister.ItemCommand
        If e.CommandArgument = "AddNew" Then
            If Session("AllowAddNew_BAR") = False Then
                Alert.Show("You do not have permission to add record.", "alert", False, "MID", "Information")
                Exit Sub
            End If
            AddNewRow(True)
        ElseIf e.CommandArgument = "AddUpdateRow" Then
            ViewState("Operation") = "AddUpdate"
        ElseIf e.CommandName = "DeleteRow" Then
            ViewState("Operation") = "DeleteRow"
        End If
    End Sub

    Private Sub gridBankRegister_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridBankRegister.SelectedIndexChanged
        If ViewState("Operation") = "AddUpdate" Then
            Call fp_RecordTransaction(gridBankRegister.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' The blank-entry flag is cleared before any check. Because of this, a row rejected by the
    ''' closing-date check is no longer treated as a pending blank entry.
    ''' </summary>
    Private Sub fp_RecordTransaction(ByVal selectedRow As DataGridItem)
        Dim strValue As String
        Dim dtTransDate As String

        If selectedRow Is Nothing Then Exit Sub
        hdnBlankEntryPresent.Value = "false"
        dtTransDate = CType(selectedRow.FindControl("txtTransDate"), TextBox).Text
        strValue = CType(selectedRow.FindControl("txtPayment"), TextBox).Text
        ' Normalises entered amounts through gf_ConvertUSNumToGlobalDecimal before the type is
        ' assigned or the row is saved.
        If strValue <> "" Then CType(selectedRow.FindControl("txtPayment"), TextBox).Text = gf_ConvertUSNumToGlobalDecimal(strValue)
        strValue = CType(selectedRow.FindControl("txtDeposit"), TextBox).Text
        If strValue <> "" Then CType(selectedRow.FindControl("txtDeposit"), TextBox).Text = gf_ConvertUSNumToGlobalDecimal(strValue)

        '--Check for Closing date
        If dtTransDate <> "" AndAlso Session("gs_ClosingDate").ToString <> "" AndAlso _
           CDate(dtTransDate) <= CDate(Session("gs_ClosingDate")) Then
            ' Dates on or before the closing date are rejected. When either the date or the
            ' closing date is empty, the check is skipped.
            Alert.Show("Transaction with date prior to the closing date cannot be Saved.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        ' A non-empty APTransactionID cell marks an existing transaction, which takes the update
        ' path and needs update permission. An empty cell means a new transaction, which is saved
        ' as an insert with no permission check here. The register is refilled only after a
        ' successful save.
        If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text + "")) Then
            ' The row's ID is stored only when no transaction ID is already held in Session.
            If Session("pAPTransactionID") Is Nothing AndAlso Not selectedRow Is Nothing Then
                Session("pAPTransactionID") = gf_CleanedHTMLDecode(selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text)
            End If

            If Session("AllowUpdate_BAR") = False Then
                Alert.Show("You do not have permission to update record", "alert", False, "MID", "Information")
                Exit Sub
            End If
            Call fp_AssignTransactionType(selectedRow)
            If fp_SaveTransaction(selectedRow, False) Then
                Call fp_FillTransactions()
            End If
        Else
            Call fp_AssignTransactionType(selectedRow)
            If fp_SaveTransaction(selectedRow, True) Then
                Call fp_FillTransactions()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the hidden original values with the current ones and returns True at the first
    ''' difference. Only the new values are trimmed, and the comparison is by string. So an old
    ''' payment of "100.00" against a new "100" counts as changed.
    ''' </summary>
    Private Function IsTransTypeParamsChanged(ByRef selectedRow As DataGridItem) As Boolean
        Dim sOldAccountID, sOldDeposit, sOldPayment As String
        Dim sAccountID, sNewDeposit, sNewPayment As String

        sOldPayment = CType(selectedRow.FindControl("hdnOldPayment"), HiddenField).Value
        sOldDeposit = CType(selectedRow.FindControl("hdnOldDeposit"), HiddenField).Value
        sOldAccountID = CType(selectedRow.FindControl("hdnOldAccountID"), HiddenField).Value
        sAccountID = CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value.Trim
        sNewPayment = CType(selectedRow.FindControl("txtPayment"), TextBox).Text.Trim
        sNewDeposit = CType(selectedRow.FindControl("txtDeposit"), TextBox).Text.Trim

        If sOldAccountID <> sAccountID Then Return True
        If sOldDeposit <> sNewDeposit Then Return True
        If sOldPayment <> sNewPayment Then Return True


        Return False
    End Function

    ''' <summary>
    ''' Reconciles the row amount with its split-account grid, but only when that grid has more than
    ''' one line.
    ''' </summary>
    Private Sub AdjustAmountForType(ByVal selectedRow As Object)
        Dim dg As DataGrid = Nothing
        dg = selectedRow.FindControl("gridSplitAccount")
        Dim fDgGridPrevialAmount As Decimal = GetPreviousGridAmount(dg)
        Dim psControlAmount As Decimal = 0

        ' For a payment-only row whose split total differs from the entered payment, the payment
        ' is reset to the split total. For example, a split total of 100 against an entered 90
        ' puts 100 back.
        If Not String.IsNullOrEmpty(CType(selectedRow.FindControl("txtPayment"), TextBox).Text) AndAlso
                                                    String.IsNullOrEmpty(CType(selectedRow.FindControl("txtDeposit"), TextBox).Text) Then
            psControlAmount = gf_ConvertUSNumToGlobalDecimal(CType(selectedRow.FindControl("txtPayment"), TextBox).Text.Trim)
            If dg.Items.Count > 1 AndAlso fDgGridPrevialAmount <> psControlAmount Then
                CType(selectedRow.FindControl("txtPayment"), TextBox).Text = fDgGridPrevialAmount
                CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value = "-split-"
            End If
        Else
            ' Rows that are not payment-only are handled as deposits. When the split total
            ' differs, only the account is marked "-split-", and the amount is left as entered.
            psControlAmount = gf_ConvertUSNumToGlobalDecimal(CType(selectedRow.FindControl("txtDeposit"), TextBox).Text.Trim)
            If dg.Items.Count > 1 AndAlso fDgGridPrevialAmount <> psControlAmount Then
                CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value = "-split-"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the inputs for gf_GetTransactionType from the row. The flags mean: the row was saved
    ''' before; the account is a split; a payee is entered; an old payment existed but the payment
    ''' is now empty.
    ''' </summary>
    Private Sub fp_AssignTransactionType(ByRef selectedRow As DataGridItem)
        Try
            Dim sAccountID, sOldType, sDeposit, sPayment As String
            Dim bHasJrnlID, bYouID, bPaymntID, bDepositID As Boolean
            Dim sBankAccountID As String
            Dim lValue As Integer
            Dim sPayeeID As String
            Dim psRefNum As String
            Dim bChanged As Boolean

            AdjustAmountForType(selectedRow)
            bChanged = False
            lValue = -1

            sBankAccountID = ViewState("BankAccountID")
            sAccountID = CType(selectedRow.FindControl("hdnAccountID"), HiddenField).Value
            sOldType = CType(selectedRow.FindControl("hdnOldType"), HiddenField).Value
            sPayment = CType(selectedRow.FindControl("txtPayment"), TextBox).Text.Trim                 'GL Account Case
            sDeposit = CType(selectedRow.FindControl("txtDeposit"), TextBox).Text.Trim
            sPayeeID = CType(selectedRow.FindControl("txtPayeeID"), TextBox).Text.Trim
            bHasJrnlID = CBool(IIf(String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "IsSavedTransaction")).Text)), False, True))
            bYouID = CBool(IIf(sAccountID + "" = "-split-", True, False))
            bPaymntID = CBool(IIf(String.IsNullOrEmpty(sPayeeID), False, True))
            bDepositID = CBool(IIf(CType(selectedRow.FindControl("hdnOldPayment"), HiddenField).Value + "" <> "" And sPayment = "", True, False))
            psRefNum = CType(selectedRow.FindControl("txtRefNumber"), TextBox).Text.Trim

            ' The type is recalculated only when the account or an amount changed. Otherwise
            ' lValue stays -1 and the Type cell keeps its value.
            If IsTransTypeParamsChanged(selectedRow) Then
                lValue = gf_GetTransactionType(sBankAccountID, sAccountID, _
                                               sOldType, sPayment, sDeposit, _
                                               bHasJrnlID, bYouID, bPaymntID, _
                                               bDepositID, psRefNum)
                bChanged = True
            End If

            ' Writes the raw enum name here, underscores included. ItemDataBound swaps underscores
            ' for spaces only when the cell holds a number.
            If lValue <> -1 Then selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "Type")).Text = System.Enum.GetName(GetType(TransactionType), lValue)
            If bChanged Then fIsInvalidTransferAccounts = lValue
            ' The transaction amount is the payment when one is entered, otherwise the deposit.
            If Not String.IsNullOrEmpty(sPayment) Then
                selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text = sPayment
            Else
                selectedRow.Cells()(gp_GetCellIndex(gridBankRegister, "TransactionAmount")).Text = sDeposit
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Wires autocomplete and full-list scripts for the payee and account boxes on every data row.
    ''' It then computes that row's running balance and displays its type.
    ''' </summary>
    Private Sub gridBankRegister_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridBankRegister.ItemDataBound
        If e.Item.ItemType <> ListItemType.Header AndAlso e.Item.ItemType <> ListItemType.Footer Then
            Dim txtPayeeId As TextBox = CType(e.Item.FindControl("txtPayeeID"), TextBox)
            Dim imgPayeeId As System.Web.UI.WebControls.Image = CType(e.Item.FindControl("imgListPayeeID"), System.Web.UI.WebControls.Image)
            ' Added blur code
            txtPayeeId.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','BAPayeeIDAjax',false,'','" & txtPayeeId.ClientID & "')")
            txtPayeeId.Attributes.Add("autocomplete", "off")
            txtPayeeId.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtPayeeId.ClientID & "')")
            imgPayeeId.Attributes.Add("onclick", "javascript: GetFullList('frm=tc1&txtBx=PayeeOrderAP&ReqObj=0&reqtextbxName=" + txtPayeeId.ClientID + _
                                          "&flts=false','divFullList','" + txtPayeeId.ClientID + "', false , 'noDisplayValue',0 , true);")
            Dim txtAccountID As TextBox = CType(e.Item.FindControl("txtAccountID"), TextBox)
            Dim imgAccountID As System.Web.UI.WebControls.Image = CType(e.Item.FindControl("imgListAccountID"), System.Web.UI.WebControls.Image)
            txtAccountID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','BAAcccountIDAJAX',false,'','" + txtAccountID.ClientID + "','" + CType(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID + "','0',true,'" + CType(e.Item.FindControl("hdnAccountType"), HiddenField).ClientID + "',true);")
            ' Added blur code
            txtAccountID.Attributes.Add("autocomplete", "off")
            txtAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtAccountID.ClientID & "')")
            imgAccountID.Attributes.Add("onclick", "javascript: GetFullList('WC=" + Me.ViewState("BankAccountID") + "&txtBx=WriteCheckBankAccountAP&pfrmOtherRegister=true&ReqObj=0&reqtextbxName=" + txtAccountID.ClientID + "&flts=false','divFullList','" + txtAccountID.ClientID + "', false , '" + CType(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID + "',0 , true,true,'" & CType(e.Item.FindControl("hdnAccountType"), HiddenField).ClientID & "');")
            ' Split and empty accounts keep their text. Every other account ID is shown as its
            ' display name.
            If CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "" AndAlso CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "-split-" Then
                txtAccountID.Text = GetAccountDisplayName(CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value, False)
            End If

            Dim dpayment As Decimal = CDec(IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("txtPayment"), TextBox).Text), 0, CType(e.Item.FindControl("txtPayment"), TextBox).Text))
            Dim ddeposit As Decimal = CDec(IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("txtDeposit"), TextBox).Text), 0, CType(e.Item.FindControl("txtDeposit"), TextBox).Text))
            ' The first item on a page adds the net of all rows on earlier pages to the seed, so
            ' the balance continues across pages. For example, an opening balance of 1000 and
            ' earlier rows netting +300 give 1300. A first row with a deposit of 50 then shows
            ' 1350.
            If e.Item.ItemIndex = 0 Then ViewState("fdRunningBalance") = CDec(ViewState("fdRunningBalance")) + fp_EarlierPagesNet()
            fdRunningBalance = ((ddeposit - dpayment) + ViewState("fdRunningBalance"))
            ViewState("fdRunningBalance") = fdRunningBalance
            CType(e.Item.FindControl("lblBalance"), Label).Text = FormatCurrency(fdRunningBalance, Session("DecimalPlacesForAmounts"))

            If fdRunningBalance < 0 Then
                CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.FromArgb(235, 75, 48)
            Else
                CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.Black
            End If

            If Not String.IsNullOrEmpty(e.Item.Cells()(gp_GetCellIndex(gridBankRegister, "Type")).Text) Then
                ' "&nbsp;" is how an empty bound cell comes back. Otherwise the cell holds the
                ' numeric type, which is shown as its enum name with underscores turned into
                ' spaces.
                If e.Item.Cells()(gp_GetCellIndex(gridBankRegister, "Type")).Text <> "&nbsp;" Then
                    Dim tt As String = [Enum].GetName(GetType(TransactionType), CInt(e.Item.Cells()(gp_GetCellIndex(gridBankRegister, "Type")).Text))
                    tt = tt.Replace("_", " ")
                    e.Item.Cells()(gp_GetCellIndex(gridBankRegister, "Type")).Text = tt
                End If
            End If

            Call fp_EditTransaction(e.Item)
        End If
    End Sub

    ''' <summary>
    ''' Returns deposits minus payments for the rows before the current page, in the bound view's
    ''' order. It returns 0 when the grid has no bound view or table.
    ''' </summary>
    Private Function fp_EarlierPagesNet() As Decimal
        Dim dv As DataView = TryCast(gridBankRegister.DataSource, DataView)
        If dv Is Nothing AndAlso TypeOf gridBankRegister.DataSource Is DataTable Then dv = CType(gridBankRegister.DataSource, DataTable).DefaultView
        If dv Is Nothing Then Return 0
        Dim dNet As Decimal = 0
        ' Capped at the view's row count. For example, page index 2 with PageSize 10 covers rows 0
        ' to 19.
        Dim iEnd As Integer = Math.Min(gridBankRegister.CurrentPageIndex * gridBankRegister.PageSize, dv.Count)
        For i As Integer = 0 To iEnd - 1
            Dim sDep As String = dv(i)("Deposit").ToString()
            Dim sPay As String = dv(i)("Payment").ToString()
            If sDep <> "" Then dNet += CDec(sDep)
            If sPay <> "" Then dNet -= CDec(sPay)
        Next
        Return dNet
    End Function
End Class
