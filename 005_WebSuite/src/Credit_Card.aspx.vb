' Code-behind for a credit card entry page. Page_Load ends the response with a message unless the
' session ID matches, an account of type 4 exists and the credit card permission is set. On first
' load it fills the lookup lists and then takes one of three paths from the query string: editing
' from the pay-vendor-bill flow, editing a register entry by apTransID, or starting a blank entry.
' fp_FillLists must run before fp_New, because fp_New reads the card account table that
' fp_FillLists stores in Session("AccountsPayable_EC"). Item rows live in
' ViewState("fdt_ItemsSource"), and AddNewItemRow and DeleteItemRow copy grid edits back into it
' before they change it.
#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports BQWS = WebSuite
Imports BQENUMS = WebSuite.BQENUMS
#End Region
Partial Public Class CreditCard
    Inherits BasePage
#Region "Form Events"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID gets the timeout text.
        ' Response.End stops the request, so none of the later checks run.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Passes 4, the same account type ID that fp_fillBankAccountCombo filters on for
        ' filteroption 2, the option used to fill the card account list.
        If gp_CheckBankAccountExists(4, "CreditCard") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_NotExistBankAccountMessage)
            Response.End()
        End If
        If Session("MainSecurity_CreditCard") = False Then
            Me.MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Page)
        ' Needs Session("gs_ClosingDate") to be set, since ToString on a missing value throws.
        hdnClosingDate.Value = Session("gs_ClosingDate").ToString
        ' These two settings are read again on every request, postbacks included.
        Session("AllowRead_CreditCardMain") = gf_GetSingleSecuritySetting(66, 0)
        Session("AllowRead_CreditCardPayment") = gf_GetSingleSecuritySetting(67, 0)


        If Not Page.IsPostBack() Then
            ' Gives client script a lowercase date mask with a two-digit year; for example the
            ' pattern "M/d/yyyy" becomes "m/d/yyyy" and then "m/d/yy".
            currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper(), False)
            ' The class table is built once and then reused from ViewState on later postbacks.
            If ViewState("ClassIDTable") Is Nothing Then ViewState("ClassIDTable") = gf_GetClassTable(False)
            ' Must come before fp_New, which takes its default account from the session table
            ' filled here.
            fp_FillLists()
            ' The pay-vendor-bill path opens in Edit mode, loads the previous card details and
            ' exits early, so the postback, void and reconcile handling further down does not run
            ' on this first load.
            If Not Request.QueryString("FromPayVB") Is Nothing AndAlso Request.QueryString("FromPayVB") = "true" Then
                ViewState("FromPayVB") = True
                hdnMode.Value = "Edit"
                hdnIsPreviousCheck.Value = "true"
                hdnFromPayVb.Value = "True"
                If Not Request.QueryString("hdnAllowDiscountsCredits_PayVB") Is Nothing AndAlso Request.QueryString("hdnAllowDiscountsCredits_PayVB") <> "" Then
                    hdnAllowDiscountsCredits_PayVB.Value = Request.QueryString("hdnAllowDiscountsCredits_PayVB")
                End If
                If Not Request.QueryString("isSytem") Is Nothing AndAlso Request.QueryString("isSytem") <> "" Then
                    hdnIsSystem.Value = Request.QueryString("isSytem")
                End If
                ' An isSytem value of "0" selects payment security; any other value, empty
                ' included, selects the general credit card security. PreRender uses the same test
                ' to choose the help page.
                If hdnIsSystem.Value = "0" Then
                    fp_GetCreditCardPaymentSecurity()
                Else
                    fp_GetCreditCardSecurity()
                End If
                ' The block is added in the browser: the save link's onclick returns false.
                If Session("AllowUpdate_CreditCard") = False Then lnkSave.Attributes.Add("onclick", "javascript: return false;")
                ' In case the user does not have update rights
                fp_APPayVendorBillMode(hdnIsSystem.Value, False)
                fp_PreviousCCDetails()
                GetAllCreditCardTransactions()
                Exit Sub
            Else
                ' From the register, the page loads an entry only when apTransID is given.
                ' Otherwise the form is left as rendered.
                If Not Request.QueryString("pRegister") Is Nothing AndAlso Request.QueryString("pRegister") = "true" Then
                    If Not Request.QueryString("apTransID") Is Nothing AndAlso Request.QueryString("apTransID") <> "" Then hdnAPTransID.Value = Request.QueryString("apTransID")
                    If hdnAPTransID.Value <> "" Then fp_Edit()
                    GetAllCreditCardTransactions()
                    Exit Sub
                Else
                    ' Default first load: set up security, reset the form to a blank entry and
                    ' load the account lists.
                    fp_GetCreditCardSecurity()
                    fp_New()
                    GetAPandARAccounts()
                    GetAllCreditCardTransactions()
                End If
            End If
        End If
        ' in the case reconcile screen im glGrid selection
        If Request.Form(postEventSourceID) = "txtPreviousChecks" Then
            ' A postback raised by txtPreviousChecks reloads the chosen transaction into the form.
            fp_Edit()
        End If
        ' Runs on every request, so the save link's enabled state always follows the current value
        ' of the hidden void toggle.
        If hdnVoidUnVoid.Value = "Un-Void" Then
            lnkSave.Enabled = False
        Else
            lnkSave.Enabled = True
        End If
        ''' Reconcile Register Entry Modal Dialog
        If Not Request("hdnReconciledEntry") Is Nothing AndAlso Request("hdnReconciledEntry") <> "" Then
            If Request("hdnReconciledEntry") = "1" Then
                bCancel = TriState.False
                HttpContext.Current.Session("bMsgShown") = True
                If hdnReconcileMode.Value = "Save" Then
                    fp_Save()
                End If
            Else
                bCancel = TriState.True
            End If
        End If
        ' The new-entry path calls this a second time here, because only the other two first-load
        ' paths exit early.
        GetAllCreditCardTransactions()
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' PreRender runs after the load and event handling, so security and client attributes
        ' follow the final state of the hidden fields.
        fp_SetSecurity()
        lblCurrency.Text = HttpContext.Current.Session("CurrencySymbol") + ":"
        ' A typed '[' clears the box before the lookup. The lookup passes the list name
        ' AccountsPayable_EC, the same session key that holds the card accounts, and hdnPayAcctID
        ' as the field for the chosen ID.
        txtBankAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','AccountsPayable_EC',false,'','txtBankAccount','hdnPayAcctID',0,true,'',true);")
        txtBankAccount.Attributes.Add("autocomplete", "off")
        txtBankAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtBankAccount');")
        imgListBankAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&FromPayVB=true&PaymentMethod=1&getBalance=true', 'divFullList', 'txtBankAccount', false); return false; ")
        txtPayee.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WriteCheckPayee',false,'','txtPayee');")
        txtPayee.Attributes.Add("autocomplete", "off")
        txtPayee.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtPayee');")
        ' In the pay-vendor-bill flow the payee picker's click is cancelled, so the payee cannot
        ' be chosen from the full list.
        If hdnFromPayVb.Value = "True" Then
            imgPayee.Attributes.Add("onclick", "javascript:return false;")
        Else
            imgPayee.Attributes.Add("onclick", "GetFullList('frm=tc1&txtBx=PayeeOrderAP&ReqObj=0&reqtextbxName=txtPayee&flts=false','divFullList','txtPayee','true');")
        End If
        If (hdnIsSystem.Value = "0") Then
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Credit_Card_Payment_Details.htm','false');return false;")
        Else
            lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Credit_Card_Purchase_Refund.htm','false');return false;")

        End If

    End Sub
#End Region
    ''' <summary>
    ''' Resets the form to a blank entry: default account, empty item, transaction and detail
    ''' tables, today's date, zero amount and New mode.
    ''' </summary>
    Private Sub fp_New()
        Dim saccountID As String
        If saccountID <> "" Then
            hdnPayAcctID.Value = saccountID
            txtBankAccount.Text = GetAccountDisplayName(saccountID, False)
        Else
            ' Only an empty account box is filled, and it gets the first row of the session
            ' account table. That table must have at least one row, or Rows(0) throws.
            If txtBankAccount.Text = String.Empty Then
                Dim _tbl As DataTable = CType(Session("AccountsPayable_EC"), DataTable)
                If hdnAcctDisplayType.Value = "-1" Then
                    ' Each ID reads "AccountID . AccountName | AccountTypeName". With "1010 . Visa
                    ' | Credit Card" the part before "|" is "1010 . Visa"; the text after the
                    ' period is the display name and the text before it is the account ID. When
                    ' the display type is not "-1", the whole "ID . Name" string is shown.
                    txtBankAccount.Text = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(1)
                    hdnPayAcctID.Value = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0)
                Else
                    txtBankAccount.Text = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim()
                    hdnPayAcctID.Value = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0)
                End If

            End If
        End If
        ' The item grid's sixth column (index 5) is hidden for a new entry.
        gridItems.Columns(5).Visible = False
        ' The three tables are rebuilt with True and an empty ID, so a new entry starts with no
        ' rows carried over.
        fp_APItemTable(True, "")
        fp_APTransactionTable(True, "")
        fp_APTransactionDetails(True, "")
        ' Assigning a Date to Text formats it with the current culture, which matches the short
        ' pattern sent to the client on first load.
        txtPaymentDate.Text = Date.Now.Date
        txtMainMemo.Text = ""
        txtAmount.Text = "0"
        hdnMode.Value = "New"
        hdnAPTransID.Value = ""
        hdnPayeeId.Value = ""
        hdnCheckId.Value = ""
        txtCheckNo.Attributes.Remove("disabled")
        txtCheckNo.Enabled = True
        hdnTabOrder.Value = "lnkItems"
        hdnAccountsOnly.Value = "False"
        txtPreviousChecks.Text = ""
        txtPayee.Text = ""
        hdnReconcileMode.Value = ""
        txtPayee.Enabled = True
        txtCheckNo.Text = ""
        fp_SetVisibilityCssStyle(WriteChecks, True)
        fp_SetVisibilityCssStyle(divAccountsGridContainer, True)
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        fp_SetVisibilityCssStyle(divItems, True)
        rdPurchase.SelectedValue = 9
    End Sub

#Region "Body Functions"
    ''' <summary>
    ''' Uses MSAccess when gs_DataProvider is "JET" and SQL otherwise. Stores the active items, the
    ''' active projects and the card accounts in the session for the AJAX lookups, and sets the
    ''' default account.
    ''' </summary>
    Private Sub fp_FillLists()
        gp_FillPayee()
        Dim saccountID As String
        Dim _objcls As AJAXEngine.GetDataTables
        If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            _objcls = New AJAXEngine.GetDataTables(HttpContext.Current.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            _objcls = New AJAXEngine.GetDataTables(HttpContext.Current.Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        Session("WCActivityExpense") = _objcls.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, False) ' Saved in session for loading items on demand
        ' These two settings are made after the items call, so they affect only the project table,
        ' whose rows get "ProjectID |. ProjectName" as their field.
        _objcls.FiltersONOFF = True
        _objcls.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        Session("WCProjectTableAJAX") = _objcls.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, True)
        ' filteroption 2 limits the list to accounts of type 4.
        Session("AccountsPayable_EC") = fp_fillBankAccountCombo("", -1, False, 2)
        If saccountID <> "" Then
            hdnPayAcctID.Value = saccountID
            txtBankAccount.Text = GetAccountDisplayName(saccountID, False)
        Else
            If txtBankAccount.Text = String.Empty Then
                Dim _tbl As DataTable = CType(Session("AccountsPayable_EC"), DataTable)
                If hdnAcctDisplayType.Value = "-1" Then
                    txtBankAccount.Text = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(1)
                    hdnPayAcctID.Value = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0)
                Else
                    txtBankAccount.Text = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim()
                    hdnPayAcctID.Value = _tbl.Rows(0)("ID").ToString().Split("|")(0).Trim().Split(".")(0)
                End If

            End If
        End If
        ' Runs after hdnPayAcctID is set, so both calls receive the selected account ID.
        fp_fillBankAccount(hdnPayAcctID.Value, -1, False, 0)
        fp_fillBankAccount(hdnPayAcctID.Value, -1, False, 1)
    End Sub
    ''' <summary>
    ''' Builds a one-column query whose ID column is "AccountID . AccountName | AccountTypeName".
    ''' filteroption 1 gives types 2 and 4, 0 gives type 2, 2 gives type 4 and 3 gives type 0. It
    ''' must be 0 to 3, because the inactive test is joined with AND and needs a WHERE clause. The
    ''' result is returned as Object; callers cast it to DataTable.
    ''' </summary>
    Function fp_fillBankAccountCombo(Optional pAccountID As String = "", Optional pAccountTypeID As Integer = -1, Optional pGetBalance As Boolean = False, Optional filteroption As Integer = 0) As Object
        Dim str As String
        str = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID " _
                    & "FROM AccountList " _
                    & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        If filteroption = 1 Then 'Credit Cards and Bank Registers
            str = str & "WHERE AccountList.AccountTypeID IN (2,4)"
        ElseIf filteroption = 0 Then
            str = str & "WHERE AccountList.AccountTypeID =2"
        ElseIf filteroption = 2 Then
            str = str & "WHERE AccountList.AccountTypeID =4"
        ElseIf filteroption = 3 Then
            str = str & "WHERE AccountList.AccountTypeID =0"
        End If
        str = str & " AND IsInActive=0"
        str = str & " ORDER BY "
        str = str & gf_SetAccountOrderBy(False)
        str = str & ";"
        Return gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), str, True)
    End Function
    ''' <summary>
    ''' Sets both display and visibility so a hidden element takes no layout space. pObjControl is
    ''' typed Object, so Style is bound at run time, and a Nothing control is skipped.
    ''' </summary>
    Public Sub fp_SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean)
        If (pObjControl IsNot Nothing) Then
            If (pDisplay) Then
                pObjControl.Style.Add("display", "block")
                pObjControl.Style.Add("visibility", "visible")
            Else
                pObjControl.Style.Add("display", "none")
                pObjControl.Style.Add("visibility", "hidden")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies each grid row's edits into the ViewState table at the same index; the grid and the
    ''' table must have the same number of rows, in the same order. It can then append one blank row
    ''' before rebinding.
    ''' </summary>
    Private Sub AddNewItemRow(Optional ByVal AddNewRecord As Boolean = False)
        If Not ViewState("fdt_ItemsSource") Is Nothing Then
            Dim _dt As DataTable = ViewState("fdt_ItemsSource")
            Dim _idx As Integer
            If _dt.Rows.Count > 0 Then
                For _idx = 0 To _dt.Rows.Count - 1
                    _dt.Rows(_idx)("ItemID") = DirectCast(gridItems.Rows(_idx).FindControl("txtItemID"), TextBox).Text
                    _dt.Rows(_idx)("ItemDescription") = DirectCast(gridItems.Rows(_idx).FindControl("txtDescription"), TextBox).Text
                    _dt.Rows(_idx)("ProjectID") = DirectCast(gridItems.Rows(_idx).FindControl("txtProjectID"), TextBox).Text
                    ' An empty box counts as "0"; any other text goes through
                    ' gf_ConvertUSNumToGlobalDecimal and is then converted to Double.
                    _dt.Rows(_idx)("ItemQuantity") = CType(If(DirectCast(gridItems.Rows(_idx).FindControl("txtQuantity"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(DirectCast(gridItems.Rows(_idx).FindControl("txtQuantity"), TextBox).Text)), Double)
                    _dt.Rows(_idx)("ItemCost") = CType(If(DirectCast(gridItems.Rows(_idx).FindControl("txtCost"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(DirectCast(gridItems.Rows(_idx).FindControl("txtCost"), TextBox).Text)), Double)
                    ' Amount is always recomputed from quantity times cost and rounded half away
                    ' from zero. With 2 decimal places, 3 × 0.125 = 0.375 becomes 0.38.
                    _dt.Rows(_idx)("ItemAmount") = Decimal.Round(_dt.Rows(_idx)("ItemQuantity") * _dt.Rows(_idx)("ItemCost"), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)
                    _dt.Rows(_idx)("ItemBillable") = DirectCast(gridItems.Rows(_idx).FindControl("chkBillable"), CheckBox).Checked
                    _dt.Rows(_idx)("Account") = DirectCast(gridItems.Rows(_idx).FindControl("hdnExpenseAccountID"), HiddenField).Value
                    ' An empty class selection is stored as DBNull rather than an empty string.
                    _dt.Rows(_idx)("CLassID") = If(DirectCast(gridItems.Rows(_idx).FindControl("ddItemClass"), DropDownList).SelectedValue <> "", DirectCast(gridItems.Rows(_idx).FindControl("ddItemClass"), DropDownList).SelectedValue, DBNull.Value)
                    _dt.Rows(_idx)("ItemType") = DirectCast(gridItems.Rows(_idx).FindControl("hdnItemType"), HiddenField).Value
                    _dt.Rows(_idx)("Mode") = DirectCast(gridItems.Rows(_idx).FindControl("hdnItemOperationMode"), HiddenField).Value
                    ' Writes the class into the twelfth cell (index 11); a DBNull class shows as
                    ' empty text.
                    gridItems.Rows(_idx).Cells(11).Text = _dt.Rows(_idx)("CLassID").ToString()
                Next
            End If
            If AddNewRecord Then
                ' The loop runs once. It adds one blank row with a new GUID, Mode "Add" and
                ' billable set to False.
                For _idx1 As Integer = 0 To 0
                    Dim _dr As DataRow = _dt.NewRow
                    _dr("ItemBillable") = False
                    _dr("ItemRecordID") = Guid.NewGuid()
                    _dr("Mode") = "Add"
                    _dt.Rows.Add(_dr)
                Next
            End If
            ' The table is stored back in ViewState before rebinding, so the next postback starts
            ' from the synced rows.
            ViewState("fdt_ItemsSource") = _dt
            fp_BindGrid(_dt, gridItems, "")

        End If
    End Sub
    ''' <summary>
    ''' Calls AddNewItemRow first so unsaved grid edits are kept before the rebind. Only rows in
    ''' Mode "Edit" go to the deleted list; "Add" rows are simply dropped.
    ''' </summary>
    Private Sub DeleteItemRow(ByVal ItemRecordID As String)
        AddNewItemRow(False)
        If Not ViewState("fdt_ItemsSource") Is Nothing Then
            Dim _dt As DataTable = ViewState("fdt_ItemsSource")
            If Not ViewState("fdt_DeletedItems") Is Nothing Then
                dt_DeleteItems = ViewState("fdt_DeletedItems")
            Else
                ' Clone copies only the schema, so a first delete starts an empty list with the
                ' same columns.
                dt_DeleteItems = _dt.Clone
            End If
            If _dt.Rows.Count > 1 Then
                For _idx As Integer = 0 To _dt.Rows.Count - 1
                    ' Guid.Parse throws if ItemRecordID is not a valid GUID.
                    If CType(_dt.Rows(_idx)("ItemRecordID"), Guid) = Guid.Parse(ItemRecordID) Then
                        If _dt.Rows(_idx)("Mode") = "Edit" Then dt_DeleteItems.ImportRow(_dt.Rows(_idx))
                        _dt.Rows(_idx).Delete()
                        ' AcceptChanges removes the deleted row at once. The loop exits right
                        ' after because its upper bound no longer matches the row count.
                        _dt.AcceptChanges()
                        Exit For
                    End If
                Next
            Else
                ' With a single row left, that row is removed without checking its ID and replaced
                ' by a blank "Add" row, so the grid never becomes empty.
                If _dt.Rows(0)("Mode") = "Edit" Then dt_DeleteItems.ImportRow(_dt.Rows(0))
                _dt.Rows(0).Delete()
                _dt.AcceptChanges()
                For _idx2 As Integer = 0 To 0
                    Dim _dr As DataRow = _dt.NewRow
                    _dr("ItemBillable") = False
                    _dr("ItemRecordID") = Guid.NewGuid()
                    _dr("Mode") = "Add"
                    _dt.Rows.Add(_dr)
                Next
            End If
            ' Both tables go back into ViewState so later postbacks see the same item and
            ' deleted-row state.
            ViewState("fdt_DeletedItems") = dt_DeleteItems
            ViewState("fdt_ItemsSource") = _dt
            fp_BindGrid(_dt, gridItems, "")

        End If
    End Sub
#End Region

End Class
