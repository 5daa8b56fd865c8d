' Manages the split (child) grid of the bank register page, where one selected register
' transaction is broken into detail lines. ff_GetSelectedRow finds the checked parent row and
' records its APTransactionID in Session("pAPTransactionID"). lnkSplit_Click screens that row and
' then reaches fp_FillChildGrid through fp_SplitDetail; fp_FillChildGrid loads
' dt_SplitGridDetails, derives its Account and Amount columns, binds the nested grid and wires its
' client-side lookups. AddNewSplitRow appends a blank detail row to the session table, rebinds the
' parent grid, re-checks the stored row and re-enters lnkSplit_Click. The methods coordinate
' through Session keys and ViewState flags such as FromAddRow, SplitOperation, ShowCol and
' AP_AREntryInProcess, each of which is set in one method and read or cleared in another.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Imports WS2017.InformationArchitect.Shared.Utils.Data
Imports WS2017.InformationArchitect.Shared.Utils.StringFormatting
Imports WS2017.Modules.Finance.Banking
Imports WS2017.Modules.Finance.Banking.BankRegister

Partial Public Class BankRegister
    Inherits BasePage


    ''' <summary>
    ''' Adds a blank split line to the selected transaction. When skipUpdate is False, it first
    ''' copies the child grid's edits into the table. A non-empty sort expression takes a different
    ''' path: it only refills the child grid in that order and adds no row.
    ''' </summary>
    Private Sub AddNewSplitRow(Optional ByVal skipUpdate As Boolean = False,
                                Optional ByVal pSortExpression As String = "")
        Try
            Dim lo_SelectedRowItem As DataGridItem = ff_GetSelectedRow()
            lo_SelectedRowItem = ff_GetSelectedRow()
            ' Edits are written back before the row is added so that rebinding from the table does
            ' not drop values the user has typed.
            If (skipUpdate = False) Then
                fp_UpdateChildGridTable(lo_SelectedRowItem, True)
            End If
            ' Sorting reuses this entry point, so no row is added on this path.
            If (pSortExpression <> "") Then
                fp_FillChildGrid(lo_SelectedRowItem, lo_TransactionType, , pSortExpression)
            Else
                ' When the session detail table is absent, the method does nothing.
                If (Not (Session("APTransactionDetails") Is Nothing)) Then
                    Dim dt_SplitGridDetails As DataTable = DirectCast(Session("APTransactionDetails"), DataTable)
                    Dim objNewRow As DataRow
                    objNewRow = dt_SplitGridDetails.NewRow()
                    System.Threading.Thread.Sleep(1000)
                    objNewRow("LastUpdated") = DateTime.UtcNow
                    ' Apart from LastUpdated, the new row carries only the table's column
                    ' defaults, so its account, amounts and IDs start empty.
                    dt_SplitGridDetails.Rows.Add(objNewRow)
                    Session("APTransactionDetails") = dt_SplitGridDetails
                    'Following Lines execute after adding row to datatable
                    Me.dt_SplitGridDetails = dt_SplitGridDetails
                    ' FromAddRow makes the next fp_FillChildGrid call take the session table,
                    ' including this new row, instead of refiltering the details. fp_FillChildGrid
                    ' clears the flag, so it affects exactly one fill.
                    Me.ViewState("FromAddRow") = True
                    ' The grid is rebuilt only when a transaction ID has already been stored;
                    ' otherwise the row sits in the table until the next fill.
                    If (Not (Session("pAPTransactionID") Is Nothing)) Then
                        ' The balance is recomputed for the bank account as of the From date, and
                        ' the opening balance is set to the same value, so the rebind below starts
                        ' its running total there.
                        fdRunningBalance = mdlAP.gf_AccountBalance(
                            ViewState("BankAccountID"),
                            txtFromDate.Text
                        )
                        fdOpenningBalance = fdRunningBalance
                        ViewState("fdRunningBalance") = fdRunningBalance
                        ' Rebinding the parent grid recreates its rows and loses the checkbox
                        ' state. fp_MakeSelectionForce then re-checks the row whose ID is stored
                        ' in session, and lnkSplit_Click reopens the split grid through the normal
                        ' path, where FromAddRow takes effect.
                        fp_BindGrid(
                            DirectCast(Session("fdt_BankAcctDataSource"), DataTable),
                            gridBankRegister,
                            ""
                        )
                        fp_MakeSelectionForce()
                        lnkSplit_Click(Nothing, Nothing)
                    End If
                End If
            End If
        Catch lo_Ex As Exception
            ' Errors are logged and not rethrown, so the postback completes without the new row
            ' shown.
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the checked parent row, or Nothing when none is checked. If several are checked, the
    ''' last one in grid order wins. As a side effect, it stores that row's ID in session, but only
    ''' when no ID is stored yet.
    ''' </summary>
    Private Function ff_GetSelectedRow() As DataGridItem
        Dim SelectedGridRow As DataGridItem = Nothing
        For i = 0 To gridBankRegister.Items.Count - 1
            Dim lo_ChkSelect As CheckBox = DirectCast(gridBankRegister.Items(i).FindControl("chkSelect"), CheckBox)
            If lo_ChkSelect.Checked Then
                SelectedGridRow = gridBankRegister.Items(i)
            End If
        Next
        ' An ID already in session is kept, so the row fp_FillChildGrid last opened takes
        ' precedence over this fallback.
        If (Session("pAPTransactionID") Is Nothing) Then
            If (SelectedGridRow IsNot Nothing) Then
                Session("pAPTransactionID") = gf_CleanedHTMLDecode(
                    SelectedGridRow.Cells(
                        gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
                    )
            End If
        End If
        Return SelectedGridRow
    End Function
    ''' <summary>
    ''' Re-checks every row on the current page whose decoded APTransactionID equals the stored
    ''' session ID. Rows on other pages are not touched.
    ''' </summary>
    Private Sub fp_MakeSelectionForce()
        Dim lb_Check As CheckBox
        Dim ls_APTransactionID As String
        For i = 0 To gridBankRegister.Items.Count - 1
            ls_APTransactionID = gf_CleanedHTMLDecode(
                gridBankRegister.Items(i).Cells(
                    gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
                )
            ' This compares the session object with the string through late binding, so a missing
            ' session value matches no row.
            If (Session("pAPTransactionID") = ls_APTransactionID) Then
                lb_Check = DirectCast(gridBankRegister.Items(i).FindControl("chkSelect"), CheckBox)
                lb_Check.Checked = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' Looks for the stored transaction page by page from the first, refilling each page with
    ''' fp_FillTransactions. It stops at the first match and leaves the grid on that page; with no
    ''' match, the grid is left on the last page.
    ''' </summary>
    Private Sub fp_MakeSelectionForceAccrossPages()
        Dim lb_Check As CheckBox
        Dim ls_APTransactionID As String
        For i = 0 To gridBankRegister.PageCount - 1
            gridBankRegister.CurrentPageIndex = i
            fp_FillTransactions()
            For j = 0 To gridBankRegister.Items.Count - 1
                ls_APTransactionID = gf_CleanedHTMLDecode(
                    gridBankRegister.Items(j).Cells(
                        gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
                    )
                If (Session("pAPTransactionID") = ls_APTransactionID) Then
                    lb_Check = DirectCast(gridBankRegister.Items(j).FindControl("chkSelect"), CheckBox)
                    lb_Check.Checked = True
                    Exit Sub
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Opens the nested split grid inside the given parent row. It makes that row's transaction the
    ''' one stored in session, loads the detail table, binds the grid and then wires the controls of
    ''' each item.
    ''' </summary>
    Private Sub fp_FillChildGrid(ByVal pGridRow As DataGridItem, _
            ByVal ls_TransactionType As mdlAP.TransactionType, _
            Optional ByVal ls_AcctType As String = "", _
            Optional ByVal ls_SortExp As String = "")

        Dim lo_TGrid As DataGrid = DirectCast(pGridRow.FindControl("gridSplitAccount"), DataGrid)
        SetVisibilityCssStyle(lo_TGrid, True)

        Dim The_APTransactionID As String = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text)
        ' Overwriting the session ID here means later ff_GetSelectedRow calls keep this row as the
        ' current transaction.
        Session("pAPTransactionID") = Nothing
        Session("pAPTransactionID") = The_APTransactionID

        ' After AddNewSplitRow, the table comes straight from session so the blank row survives.
        ' On every other fill, the details are refiltered for this ID and the Amount column is
        ' rebuilt from the debit and credit fields.
        If ViewState("FromAddRow") = True Then
            dt_SplitGridDetails = Me.fp_ExcludeParentEntries(DirectCast(Session("APTransactionDetails"), DataTable))
            ViewState("FromAddRow") = False
        Else
            fp_APDetailsFilter(The_APTransactionID)
            fp_UpdateAmountColumn(ls_TransactionType, pGridRow)
        End If

        ' While an AR/AP entry is in process, the child grid is not rebound, so its rows stay as
        ' rendered. The lookup wiring below still runs.
        If Not IsNothing(ViewState("AP_AREntryInProcess")) andalso ViewState("AP_AREntryInProcess") = True Then

        Else
            fp_BindGrid(fp_ExcludeParentEntries(dt_SplitGridDetails), lo_TGrid, ls_SortExp)
        End If

        ' Wiring comes after binding because the grid's items and their client IDs exist only once
        ' the grid has been bound.
        fp_BindAJAXToChildGrid(lo_TGrid, ls_TransactionType, ls_AcctType)
    End Sub

    ''' <summary>
    ''' Fills the display columns Ref, Account and Amount of every detail row from its debit/credit
    ''' pair and from the parent row's text boxes. A row whose DebitAccountID is null is treated as
    ''' a credit line; any other row is treated as a debit line.
    ''' </summary>
    Private Sub fp_UpdateAmountColumn(ByVal parent_TransactionType As mdlAP.TransactionType, ByVal pGridRow As DataGridItem)
        Try
            Dim currentRow As Integer
            Dim ls_DepositAmount As String
            Dim ls_PaymentAmount As String

            ' The parent's payment and deposit boxes only decide the sign for general-journal
            ' parents; their amounts are not copied.
            ls_PaymentAmount = DirectCast(pGridRow.FindControl("txtPayment"), TextBox).Text.Trim()
            ls_DepositAmount = DirectCast(pGridRow.FindControl("txtDeposit"), TextBox).Text.Trim()
            ' The Ref column is created on first use, and then every detail row receives the
            ' parent's current reference number.
            If (Not dt_SplitGridDetails.Columns.Contains("Ref")) Then
                Dim dc As DataColumn = New DataColumn("Ref", Type.GetType("System.String"))
                dt_SplitGridDetails.Columns.Add(dc)
            End If
            For currentRow = 0 To dt_SplitGridDetails.Rows.Count - 1
                dt_SplitGridDetails.Rows(currentRow)("Ref") = DirectCast(pGridRow.FindControl("txtRefNumber"), TextBox).Text
                ' Example: with DebitAccountID null, CreditAccountID X and CreditAmount 125.5, a
                ' GENJRNL parent with a row TransactionType other than 20 and a non-empty payment
                ' gives Account X and Amount -125.5. A non-journal parent gives 125.5.
                If (dt_SplitGridDetails.Rows(currentRow)("DebitAccountID") Is DBNull.Value) Then
                    dt_SplitGridDetails.Rows(currentRow)("Account") = dt_SplitGridDetails.Rows(currentRow)("CreditAccountID")
                    If (parent_TransactionType = mdlAP.TransactionType.GENJRNL) AndAlso (dt_SplitGridDetails.Rows(currentRow)("TransactionType") <> 20) AndAlso (Not String.IsNullOrEmpty(ls_PaymentAmount)) Then
                        ' The unary minus applied to the string converts it to a number through
                        ' late binding, which is how the credit ends up negative.
                        dt_SplitGridDetails.Rows(currentRow)("Amount") = -dt_SplitGridDetails.Rows(currentRow)("CreditAmount").ToString()
                    ElseIf (Not String.IsNullOrEmpty(dt_SplitGridDetails.Rows(currentRow)("CreditAmount") & "")) Then
                        dt_SplitGridDetails.Rows(currentRow)("Amount") = CDbl(dt_SplitGridDetails.Rows(currentRow)("CreditAmount").ToString())
                    End If
                Else
                    ' The debit side mirrors the credit logic, using DebitAccountID, DebitAmount
                    ' and the parent's deposit box.
                    dt_SplitGridDetails.Rows(currentRow)("Account") = dt_SplitGridDetails.Rows(currentRow)("DebitAccountID")
                    If (parent_TransactionType = mdlAP.TransactionType.GENJRNL) AndAlso (dt_SplitGridDetails.Rows(currentRow)("TransactionType") <> 20) AndAlso (Not String.IsNullOrEmpty(ls_DepositAmount)) Then
                        dt_SplitGridDetails.Rows(currentRow)("Amount") = -dt_SplitGridDetails.Rows(currentRow)("DebitAmount").ToString()
                    ElseIf (Not String.IsNullOrEmpty(dt_SplitGridDetails.Rows(currentRow)("DebitAmount") & "")) Then
                        dt_SplitGridDetails.Rows(currentRow)("Amount") = CDbl(dt_SplitGridDetails.Rows(currentRow)("DebitAmount").ToString())
                    End If
                End If
            Next currentRow
        Catch lo_Ex As Exception
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' For each data item of the child grid, this shows the account name, attaches the client-side
    ''' lookups for account, project and vendor, resolves and caches the account type, applies the
    ''' AR/AP required-field checks and binds the class list.
    ''' </summary>
    Private Sub fp_BindAJAXToChildGrid(ByVal gridChild As DataGrid, ByVal ls_TransactionType As mdlAP.TransactionType, Optional ByVal ls_AcctType As String = "")

        Try
            For i = 0 To gridChild.Items.Count - 1
                If (gridChild.Items(i).ItemType <> ListItemType.Header AndAlso gridChild.Items(i).ItemType <> ListItemType.Footer) Then
                    Dim lo_SplitAccountIDTextBox As TextBox = DirectCast(gridChild.Items(i).FindControl("txtSplitAccountID"), TextBox)
                    Dim lo_SplitAccountIDImg As Image = DirectCast(gridChild.Items(i).FindControl("imgListSplitAccountID"), Image)
                    Dim lo_SplitAccountIDHidden As HiddenField = DirectCast(gridChild.Items(i).FindControl("hdnSplitAccountID"), HiddenField)
                    ' The hidden field holds the account ID, and the text box shows its display
                    ' name; an empty ID leaves the text box as it is.
                    If (lo_SplitAccountIDHidden.Value <> "") Then
                        lo_SplitAccountIDTextBox.Text = mdlAP.GetAccountDisplayName(lo_SplitAccountIDHidden.Value, False)
                    End If
                    ' Passing this row's text box and hidden field client IDs lets the lookup
                    ' script write the chosen name and ID back into this row only.
                    lo_SplitAccountIDTextBox.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','" _
                                                             & "BAAcccountIDAJAX',false,'','" _
                                                             & lo_SplitAccountIDTextBox.ClientID & "','" _
                                                             & lo_SplitAccountIDHidden.ClientID & "','" _
                                                             & "0',true,'',true);")
                    lo_SplitAccountIDTextBox.Attributes.Add("autocomplete", "off")
                    ' Leaving the box hides the shared lstMatch suggestion list for that box.
                    lo_SplitAccountIDTextBox.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & _
                                                            lo_SplitAccountIDTextBox.ClientID & "')")

                    ' The full-list picker receives the bank account ID from ViewState along with
                    ' this row's control IDs.
                    lo_SplitAccountIDImg.Attributes.Add("onclick", "javascript: GetFullList('" _
                                             + "WC=" + ViewState("BankAccountID") _
                                             + "&txtBx=WriteCheckBankAccountAP" _
                                             + "&pfrmBRegister=true" _
                                             + "&ReqObj=0" _
                                             + "&reqtextbxName=" + lo_SplitAccountIDTextBox.ClientID _
                                             + "&flts=false" _
                          + "','divFullList','" _
                          + lo_SplitAccountIDTextBox.ClientID + "', false , '" + lo_SplitAccountIDHidden.ClientID + "',0 , " + "true,true" + ");")

                    Dim lo_SplitAcctTypeHidden As HiddenField = DirectCast(gridChild.Items(i).FindControl("hdnAccountType"), HiddenField)
                    Dim ls_SplitAcctType As String = lo_SplitAcctTypeHidden.Value

                    'Hidden Control to store value further to process validation for ar and ap
                    If (ls_SplitAcctType = "") Then
                        ls_SplitAcctType = mdlAP.gf_GetAccountTypeNameofAccount(lo_SplitAccountIDHidden.Value)
                        DirectCast(gridChild.Items(i).FindControl("hdnAccountType"), HiddenField).Value = ls_SplitAcctType
                    End If

                    Dim ls_AcctVndType As String = DirectCast(gridChild.Items(i).FindControl("hdnPayeeType"), HiddenField).Value

                    ' project info
                    fp_BuildAJAXSessions("Project")
                    Dim txtSplitProjectID As TextBox = DirectCast(gridChild.Items(i).FindControl("txtSplitProjectID"), TextBox)
                    Dim imgListSplitProjectID As Image = DirectCast(gridChild.Items(i).FindControl("imgListSplitProjectID"), Image)
                    txtSplitProjectID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','" _
                                                             & "BankSplitProjectTableAJAX',false,'','" _
                                                             & txtSplitProjectID.ClientID & "')")
                    txtSplitProjectID.Attributes.Add("autocomplete", "off")
                    txtSplitProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & _
                                                            txtSplitProjectID.ClientID & "')")

                    imgListSplitProjectID.Attributes.Add("onclick", "JavaScript:GetFullList(" _
                                & "'txtBx=1" _
                                & "&ReqObj=1" _
                                & "&reqtextbxName=" & txtSplitProjectID.ClientID _
                                & "&EmpMNGR=True" _
                                & "&status=1" _
                                & "&CRul=False" _
                                & "&flts=false" _
                                & "&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") _
                                & "&pfrmARRegister=true" _
                                & "','divFullList','" _
                                & txtSplitProjectID.ClientID _
                                & "', false , " _
                                & "'noDisplayValue'" _
                                & ",0 , " & "true);")

                    ' vendor info
                    fp_BuildAJAXSessions("Vendor")
                    Dim txtVendorID As TextBox = DirectCast(gridChild.Items(i).FindControl("txtSplitPayeeID"), TextBox)
                    Dim lstSplitPayeeID As Image = DirectCast(gridChild.Items(i).FindControl("imgListSplitPayeeID"), Image)
                    txtVendorID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','" _
                                             & "BankSplitVendorTableAJAX',false,'','" _
                                             & txtVendorID.ClientID & "')")
                    txtVendorID.Attributes.Add("autocomplete", "off")
                    txtVendorID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & _
                                                            txtVendorID.ClientID & "')")

                    lstSplitPayeeID.Attributes.Add("onclick", "JavaScript:GetFullList(" _
                               & "'txtBx=2" _
                               & "&ReqObj=1" _
                               & "&reqtextbxName=" & txtVendorID.ClientID _
                               & "&EmpMNGR=True" _
                               & "&status=1" _
                               & "&CRul=False" _
                               & "&flts=false" _
                               & "&pfrmBankRegister=true" _
                               & "','divFullList','" _
                               & txtVendorID.ClientID _
                               & "', false , " _
                               & "'noDisplayValue'" _
                               & ",0 , " & "true);")

                    ' SplitOperation is set by fp_SplitDetail. The first AR or AP row met after a
                    ' split is opened only clears the flag and skips its checks; rows after it in
                    ' the same pass are checked.
                    If (ls_SplitAcctType.ToUpper() = "ACCOUNTS RECEIVABLE") Then
                        If (Not ViewState("SplitOperation") Is Nothing AndAlso ViewState("SplitOperation") = True) Then
                            ViewState("SplitOperation") = False
                        Else
                            ' When ShowCol is on and the row is not yet marked required, the
                            ' Project ID column is restyled, the project text is cleared and the
                            ' row is marked required. AP_AREntryInProcess is then set, which stops
                            ' fp_FillChildGrid from rebinding the grid.
                            If (ViewState("ShowCol") = True) Then
                                If (hdnARRequiredField.Value = "false") Then
                                    GetColumnByHeaderText(gridChild, "Project ID").ItemStyle.CssClass = "truncateString clsPaddingText clsVTop"
                                    GetColumnByHeaderText(gridChild, "Project ID").HeaderStyle.CssClass = "paddingLeftCol"
                                    ViewState("ShowCol") = False
                                    txtSplitProjectID.Text = ""
                                    hdnARRequiredField.Value = "true"
                                    ViewState("AP_AREntryInProcess") = True
                                End If
                            End If
                            ' An empty project ID raises an alert using the session's custom
                            ' project label and moves focus to the box. A filled one clears the
                            ' required marker.
                            If (String.IsNullOrEmpty(txtSplitProjectID.Text)) Then
                                Alert.Show("Accounts Receivable entries require an associated " & Session("gs_Project_CusLabels_0") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                                txtSplitProjectID.Text = ""
                                txtSplitProjectID.Focus()
                                ViewState("ShowCol") = False
                            Else
                                hdnARRequiredField.Value = "false"
                            End If
                        End If
                    ElseIf (ls_SplitAcctType.ToUpper() = "ACCOUNTS PAYABLE") Then
                        If (Not ViewState("SplitOperation") Is Nothing AndAlso ViewState("SplitOperation") = True) Then
                            ViewState("SplitOperation") = False
                        Else
                            If (ViewState("ShowCol") = True) Then
                                If (hdnAPRequiredField.Value = "false") Then
                                    GetColumnByHeaderText(gridChild, "Vendor ID").ItemStyle.CssClass = "truncateString clsPaddingText clsVTop"
                                    GetColumnByHeaderText(gridChild, "Vendor ID").HeaderStyle.CssClass = "paddingLeftCol"
                                    ViewState("ShowCol") = False
                                    txtVendorID.Text = ""
                                    hdnAPRequiredField.Value = "true"
                                    ViewState("AP_AREntryInProcess") = True
                                End If
                            End If
                            If (String.IsNullOrEmpty(txtVendorID.Text)) Then
                                Alert.Show("Accounts Payable entries require an associated " & Session("VNDRCustonLabel") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                                txtVendorID.Focus()
                                ViewState("ShowCol") = False
                                ViewState("RequiredField") = False
                            Else
                                hdnAPRequiredField.Value = "false"
                            End If
                        End If
                    End If

                    Dim ddClass As DropDownList = DirectCast(gridChild.Items(i).FindControl("ddSplitClassID"), DropDownList)
                    ' The class table is fetched once and cached in ViewState. Every row, and
                    ' later postbacks, bind from that copy.
                    If (ViewState("ClassIDTable") Is Nothing) Then
                        ViewState("ClassIDTable") = gf_GetClassTable(False)
                    End If
                    ddClass.DataTextField = "ClassName"
                    ddClass.DataValueField = "ClassID"
                    ddClass.DataSource = ViewState("ClassIDTable")
                    ddClass.DataBind()

                    Dim ls_SplitClassID As HiddenField = DirectCast(gridChild.Items(i).FindControl("hdnSplitClassID"), HiddenField)
                    ' The hidden class ID restores the row's selection after binding. A value
                    ' missing from the list makes SelectedValue throw, which the catch below logs.
                    If (Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(ls_SplitClassID.Value & ""))) Then
                        ddClass.SelectedValue = ls_SplitClassID.Value
                    End If
                End If

            Next
        Catch lo_Ex As Exception
            ' Because the loop is inside this Try, an exception on one row leaves the remaining
            ' rows unwired.
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try
    End Sub
    Private Sub fp_HandleConsolidatedEntries(ByVal pOperation As String)
        Try
            ' pOperation completes the sentence; for example, "split" yields "cannot be split."
            Alert.Show("This is a system consolidated entry and cannot be " & pOperation & ".", "alert", False, "MID", "Information")
        Catch lo_Ex As Exception
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' A part transaction is not split; the row is only flagged through the hidden field for the
    ''' client side.
    ''' </summary>
    Private Sub fp_HandlePartTransactions(ByVal pGridRow As DataGridItem)
        hdnPartTransaction.Value = "true"
    End Sub

    ''' <summary>
    ''' Opens the journal that owns the checked row. The type passed on is the account-type name of
    ''' the row's parent account. When that parent account is the bank account itself, the row ID is
    ''' read as a detail ID and is replaced by its header APTransactionID.
    ''' </summary>
    Private Sub lnkYesGoParent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkYesGoParent.Click
        Try
            Dim lo_GridRow As DataGridItem = ff_GetSelectedRow()
            If lo_GridRow Is Nothing Then
                Alert.Show("Please select the transaction.", "alert", False, "MID", "Information")
            Else
                Dim li_APTransactionID As String
                ' This cell text is used without HTML decoding and is only trimmed before the Guid
                ' conversion below; text that is not a GUID throws and is logged.
                li_APTransactionID = lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text

                Dim li_parentAccountID As String
                Dim ls_TransactionType As String
                Dim ls_detailsTransactionID As String
                li_parentAccountID = gf_CleanedHTMLDecode(lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "ParentAccountID")).Text)

                ls_TransactionType = ff_ExecuteScalarWithParameters("SELECT AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID = AccountTypeList.AccountTypeID WHERE AccountID=?;", _
                                                                    li_parentAccountID)
                fp_FillTransactions()
                If li_parentAccountID = ViewState("BankAccountID") Then
                    ls_detailsTransactionID = ff_ExecuteScalarWithParameters("SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=?;", _
                                                                             New Guid(li_APTransactionID.Trim()))
                    li_APTransactionID = ls_detailsTransactionID
                End If

                ' The account-type name is also used as the script key, so only one script block
                ' per type is registered per response.
                Me.ClientScript.RegisterClientScriptBlock(GetType(BankRegister), ls_TransactionType, mdlAP.gf_OpenJournal(ls_TransactionType, li_parentAccountID, li_APTransactionID))
            End If
        Catch lo_Ex As Exception
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs a scalar query on the shared session connection, binding pValues in order to the
    ''' positional "?" markers. The connection is opened only if it was closed, and closed again
    ''' only in that case. A null or DBNull result becomes "".
    ''' </summary>
    Private Function ff_ExecuteScalarWithParameters(ByVal ps_Sql As String, ByVal ParamArray pValues() As Object) As String
        Dim lo_Conn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Using lo_Cmd As New OleDbCommand(ps_Sql, lo_Conn)
            For Each lo_Value As Object In pValues
                lo_Cmd.Parameters.AddWithValue("?", lo_Value)
            Next
            Dim lb_WasClosed As Boolean = (lo_Conn.State = System.Data.ConnectionState.Closed)
            If lb_WasClosed Then
                lo_Conn.Open()
            End If
            Try
                Dim lo_Result As Object = lo_Cmd.ExecuteScalar()
                If lo_Result Is Nothing OrElse lo_Result Is DBNull.Value Then
                    Return ""
                End If
                Return lo_Result.ToString()
            Finally
                If lb_WasClosed Then
                    lo_Conn.Close()
                End If
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Opens the split grid for the checked row. Consolidated entries only get a message, and saved
    ''' part transactions only set the part flag; every other row, including any unsaved one, is
    ''' split.
    ''' </summary>
    Private Sub lnkSplit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSplit.Click
        Try
            Dim ls_TransactionType As String = ""
            Dim lo_GridRow As DataGridItem = Nothing
            lo_GridRow = ff_GetSelectedRow()

            If lo_GridRow Is Nothing Then
                Alert.Show("Please select record first.", "alert", False, "MID", "Information")
            Else
                ' CBool accepts cell text such as "True", "False" or numbers; any other text
                ' throws and ends in the logger.
                Dim lb_IsConsolidateRecord As Boolean = CBool(gf_CleanedHTMLDecode(lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "IS_CONSOLIDATED_ENTRY")).Text))
                If (lb_IsConsolidateRecord = True) Then
                    fp_HandleConsolidatedEntries("split")
                Else
                    ' The page field lo_TransactionType set here is the value fp_SplitDetail
                    ' passes on to fp_FillChildGrid.
                    lo_TransactionType = mdlAP.gf_CleanTransactionType(lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text)
                    Dim isSaveTransaction As Boolean = CBool(gf_CleanedHTMLDecode(lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "IsSavedTransaction")).Text))
                    Dim lb_PartTransaction As Boolean = CBool(gf_CleanedHTMLDecode(lo_GridRow.Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text))
                    ls_TransactionType = mdlAP.gf_GetAccountTypeNameofAccount(CType(lo_GridRow.FindControl("hdnAccountID"), HiddenField).Value)
                    If (isSaveTransaction) Then
                        If (lb_PartTransaction) Then
                            fp_HandlePartTransactions(lo_GridRow)
                        Else
                            fp_SplitDetail(lo_GridRow)
                        End If
                    Else
                        fp_SplitDetail(lo_GridRow)
                    End If

                End If
            End If
        Catch lo_Ex As Exception
            gp_LogExceptionHandler(lo_Ex, False, "")
        End Try

    End Sub
    ''' <summary>
    ''' Setting SplitOperation before the fill lets fp_BindAJAXToChildGrid skip the AR/AP checks for
    ''' the first such row when the grid opens.
    ''' </summary>
    Private Sub fp_SplitDetail(ByVal pGridRow As DataGridItem)
        ViewState("SplitOperation") = True
        fp_FillChildGrid(pGridRow, lo_TransactionType)
    End Sub

    Private Sub lnkRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRecord.Click
        ' Whatever ff_GetSelectedRow returns, including Nothing, is passed straight to
        ' fp_RecordTransaction.
        fp_RecordTransaction(ff_GetSelectedRow())
    End Sub


    Private Sub lnkDeleteYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDeleteYes.Click
        ' The permission flag is late-bound; a missing session value compares equal to False, so
        ' the delete is refused in that case too.
        If (Session("AllowDelete_BAR") = False) Then
            Alert.Show("You do not have permission to delete transaction.", "alert", False, "MID", "Information")
        Else
            fp_DeleteTransaction()
        End If
    End Sub

End Class
