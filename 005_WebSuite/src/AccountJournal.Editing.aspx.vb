' The partial class prepares each row of the account journal grid and checks rows against payable
' and receivable rules. Binding a row does several things in turn. It wires client autocomplete
' and full-list pickers to the row's payee and account boxes. It then adds the row's amounts to a
' running balance kept in ViewState and turns the numeric Type code into a readable name. Last, it
' builds an edit link. That link reads the rewritten Type text and the lo_TransactionType field,
' which the validation function also sets.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Web.UI
Imports System.Drawing
Imports System.Web.HttpContext

Partial Public Class AccountJournal
    Inherits BasePage

    ''' <summary>
    ''' Runs once per grid item. Data rows get scripts, a balance, a type name and an edit link. The
    ''' header only gets credit card column styles.
    ''' </summary>
    Private Sub gridAcctJournal_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridAcctJournal.ItemDataBound

        Dim txtAccountb As TextBox
        Dim txtIncrease As Decimal
        Dim txtDecrease As Decimal
        Dim strTempColumn As String
        Dim imgAccount As System.Web.UI.WebControls.Image
        If e.Item.ItemType <> ListItemType.Header And e.Item.ItemType <> ListItemType.Footer Then
            Dim txtPayeeB As TextBox = e.Item.FindControl("txtPayeeID")
            Dim img As System.Web.UI.WebControls.Image = e.Item.FindControl("imgListPayeeID")

            ' Each row passes its own ClientID, so the shared client script fills the box in the
            ' row being typed in rather than in another row.
            txtPayeeB.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','AJPayeeIDAjax',false,'','" & txtPayeeB.ClientID & "')")
            txtPayeeB.Attributes.Add("autocomplete", "off")
            txtPayeeB.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtPayeeB.ClientID & "')")
            img.Attributes.Add("onclick", "javascript: GetFullList('frm=tc1&txtBx=PayeeOrderAP&ReqObj=0&reqtextbxName=" & txtPayeeB.ClientID & "&flts=false','divFullList','" & txtPayeeB.ClientID & "', false , 'noDisplayValue',0 , true);")

            txtAccountb = e.Item.FindControl("txtAccountID")
            imgAccount = e.Item.FindControl("imgListAccountID")
            ' The account lookup also gets the client IDs of the row's hidden account ID and
            ' account type fields, so a pick writes into them. fp_ValidateAccountAP_AR later reads
            ' hdnAccountType on the server.
            txtAccountb.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','AJAcccountIDAJAX',false,'','" & txtAccountb.ClientID & "','" & CType(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',true,'" & CType(e.Item.FindControl("hdnAccountType"), HiddenField).ClientID & "',true);")
            txtAccountb.Attributes.Add("autocomplete", "off")
            txtAccountb.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtAccountb.ClientID & "')")
            ' ViewState("AccountID_AJ") is the journal's own account and is sent in the picker
            ' query string.
            imgAccount.Attributes.Add("onclick", "javascript: GetFullList('WC=" + ViewState("AccountID_AJ") + "&txtBx=WriteCheckBankAccountAP&pfrmARRegister=true&ReqObj=0&reqtextbxName" + txtAccountb.ClientID + "=txtAccountID&flts=false','divFullList','" + txtAccountb.ClientID + "', false , '" + CType(e.Item.FindControl("hdnAccountID"), HiddenField).ClientID + "',0 , true,true,'" & CType(e.Item.FindControl("hdnAccountType"), HiddenField).ClientID & "');")

            ' An empty hidden ID, or the "-split-" marker, keeps the bound text. Any other ID is
            ' replaced with the account's display name.
            If CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "" AndAlso CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value <> "-split-" Then
                txtAccountb.Text = GetAccountDisplayName(CType(e.Item.FindControl("hdnAccountID"), HiddenField).Value, False)
            End If

            ' A blank amount box counts as zero. Any other text is converted with CDec.
            txtIncrease = CDec(IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("txtIncrease"), TextBox).Text), 0, CType(e.Item.FindControl("txtIncrease"), TextBox).Text))
            txtDecrease = CDec(IIf(String.IsNullOrEmpty(CType(e.Item.FindControl("txtDecrease"), TextBox).Text), 0, CType(e.Item.FindControl("txtDecrease"), TextBox).Text))

            ' The balance builds up in ViewState in bind order, so each row shows the total
            ' through that row. For example, a carried 100 with increase 50 and decrease 20 gives
            ' 130, and that 130 is stored for the next row.
            fdRunningBalance = (txtIncrease - txtDecrease) + ViewState("fdRunningBalance")
            ViewState("fdRunningBalance") = fdRunningBalance

            CType(e.Item.FindControl("lblBalance"), Label).Text = FormatCurrency(fdRunningBalance, Session("DecimalPlacesForAmounts"))
            ' A negative balance is shown in a red-orange colour, and a zero or positive one in
            ' black.
            If fdRunningBalance < 0 Then
                CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.FromArgb(235, 75, 48)
            Else
                CType(e.Item.FindControl("lblBalance"), Label).ForeColor = Color.Black
            End If

            If Not String.IsNullOrEmpty(e.Item.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text) Then
                ' "&nbsp;" is how an empty bound cell renders, so it is treated as no type.
                If e.Item.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text <> "&nbsp;" Then
                    ' The cell holds the enum's integer code. GetName turns it into the member
                    ' name, and underscores become spaces for display, so GENJRNL_Accrual shows as
                    ' "GENJRNL Accrual".
                    strTempColumn = [Enum].GetName(GetType(mdlAP.TransactionType), CInt(e.Item.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text))
                    strTempColumn = strTempColumn.Replace("_", " ")
                    e.Item.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text = strTempColumn
                End If
            End If

            ' This is called after the Type cell is rewritten, so fp_EditTransaction sees the
            ' display name, not the number.
            fp_EditTransaction(e.Item)

        ElseIf e.Item.ItemType = ListItemType.Header Then
            ' Header columns 8 and 10 get charge and payment classes only when the journal is
            ' flagged as a credit card account.
            If ViewState("fbIsCreditCard") IsNot Nothing AndAlso ViewState("fbIsCreditCard") = True Then
                e.Item.Cells(8).CssClass = "paddingLeftCol textAlignCenter clsCCharge"
                e.Item.Cells(10).CssClass = "paddingLeftCol textAlignCenter clsCPayment"
            ElseIf ViewState("fIsDebitAccount") IsNot Nothing Then
                If ViewState("fIsDebitAccount") = True Then
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Sets the row's edit link so it opens the entry page that fits the transaction type, passing
    ''' the transaction ID and type name. It also sets lo_TransactionType as a side effect.
    ''' </summary>
    Private Sub fp_EditTransaction(ByVal selectedRow As System.Web.UI.WebControls.DataGridItem)
        Try
            Dim strApId As String = selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
            Dim strAccountId As String = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "ParentAccountID")).Text)
            Dim blnIsPart As Boolean
            If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text)) Then
                blnIsPart = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text)
            Else
                blnIsPart = False
            End If
            Dim guidApId As Guid
            ' A part-transaction row belonging to the journal's own account holds a detail ID.
            ' That ID is swapped for its parent APTransactionID by looking it up in
            ' APTransactionDetails. The GUID literal is written in JET's {guid {...}} form for the
            ' JET provider and as a quoted braced string otherwise.
            If blnIsPart = True AndAlso strAccountId = ViewState("AccountID_AJ") AndAlso Guid.TryParse(strApId, guidApId) Then
                Dim strApIdJET As String = gf_ExecuteQueryScalar("SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & guidApId.ToString() & "}}", " '{" & guidApId.ToString() & "}'") & ";", Session("cnGlobal"))
                strApId = strApIdJET
            End If
            Dim strTypeName As String = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)
            If Not String.IsNullOrEmpty(strTypeName) Then
                ' These four multi-word names have their display spaces turned back into
                ' underscores so Enum.Parse can match them. Every other name is parsed exactly as
                ' it appears in the cell.
                If strTypeName = "GENJRNL Accrual" Then
                    strTypeName = "GENJRNL_Accrual"
                End If
                If strTypeName = "GENJRNL Cash" Then
                    strTypeName = "GENJRNL_Cash"
                End If
                If strTypeName = "Retainer Applied" Then
                    strTypeName = "Retainer_Applied"
                End If
                If strTypeName = "JRNL PARENT ENTRY" Then
                    strTypeName = "JRNL_PARENT_ENTRY"
                End If

                ' The parsed type is stored in the class field lo_TransactionType, which
                ' fp_ValidateAccountAP_AR also writes.
                lo_TransactionType = [Enum].Parse(GetType(mdlAP.TransactionType), strTypeName)
            End If

            Dim lnkEditTransButton As LinkButton = selectedRow.FindControl("imgEditTransButton")
            ' The script prefix makes the click do nothing on a new empty row. Otherwise it opens
            ' a window under the AccountsPayable folder.
            Dim pstrEditAttributeValue As String = "javascript: var selectedRow = $(this).closest('tr');    if (IsNewEmptyRow(selectedRow) == true) { return false; } var Nwnd= window.open('../../AccountsPayable/"
            ' With no transaction ID or no type the link is disabled and no URL is built.
            If strApId = "" OrElse String.IsNullOrEmpty(strTypeName) Then
                lnkEditTransButton.Attributes.Add("onclick", "javascript: return false;")

                pstrEditAttributeValue = ""
                Exit Sub
            End If
            ' Bill clears the value, so Bill rows end up with a disabled link. Each listed type
            ' appends its own page name.
            Select Case lo_TransactionType
                Case mdlAP.TransactionType.Bill
                    pstrEditAttributeValue = ""
                Case mdlAP.TransactionType.BillPay, mdlAP.TransactionType.Check, mdlAP.TransactionType.Discount
                    pstrEditAttributeValue += "WriteChecks.aspx?"
                Case mdlAP.TransactionType.BillCredit
                    pstrEditAttributeValue += "EnterCredits.aspx?"
                Case mdlAP.TransactionType.Transfer
                    pstrEditAttributeValue += "TransferFunds.aspx?"
                Case mdlAP.TransactionType.GENJRNL, mdlAP.TransactionType.GENJRNL_Accrual, mdlAP.TransactionType.GENJRNL_Cash
                    pstrEditAttributeValue += "GeneralJournal.aspx?"
                Case mdlAP.TransactionType.Deposit
                    pstrEditAttributeValue += "MakeDeposits.aspx?"
                Case mdlAP.TransactionType.CCCHARGE, mdlAP.TransactionType.CCCREDIT
                    pstrEditAttributeValue += "CreditCard.aspx?"
            End Select

            If pstrEditAttributeValue <> "" Then
                ' The page gets the register flag, the resolved transaction ID and the underscore
                ' form of the type name.
                pstrEditAttributeValue += "pRegister=true&apTransID=" & strApId & "&transType=" & strTypeName
                pstrEditAttributeValue += "','Edit Transaction','status=0,top=300,left=250,toolbar=0,height=850,scrollbars=1,resizable=0, width=980'); Nwnd.focus();return false;"

                lnkEditTransButton.Attributes.Add("onclick", pstrEditAttributeValue)
            Else
                lnkEditTransButton.Attributes.Add("onclick", "javascript: return false;")
            End If

        Catch ex As Exception
            ' Failures, such as Enum.Parse rejecting a type name, are logged, and the row keeps
            ' whatever onclick it already had.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' A blank From or To date is first set to today. The period's text and the current dates are
    ''' then handed to gp_selStaticDate, and the grid is reloaded through the refresh handler.
    ''' </summary>
    Private Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged

        If txtFromDate.Text = "" Then txtFromDate.Text = Now.ToShortDateString
        If txtToDate.Text = "" Then txtToDate.Text = Now.ToShortDateString

        gp_selStaticDate(ddPeriod.SelectedItem.Text, txtFromDate.Text, txtToDate.Text)
        lnkRefresh_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Returns False only in two cases: an Accounts Payable row with a non-vendor payee while
    ''' hdnAPRequiredField is "true", or an Accounts Receivable row while hdnARRequiredField is
    ''' "true". Every other row returns True.
    ''' </summary>
    Private Function fp_ValidateAccountAP_AR(ByRef pGridRow As System.Web.UI.WebControls.DataGridItem) As Boolean
        ' With an empty hidden payee type the payee counts as a vendor. "Client Contact" maps to
        ' CLIENT, and any other value is upper-cased and parsed as a PayeeType name.
        Dim pbytPayeeType As PayeeType = PayeeType.VENDOR
        If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value <> "" Then
            If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client Contact" Then
                pbytPayeeType = PayeeType.CLIENT
            Else
                pbytPayeeType = [Enum].Parse(GetType(mdlAP.PayeeType), CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value.ToUpper)
            End If
        End If
        Dim strAccountType As String = CType(pGridRow.FindControl("hdnAccountType"), HiddenField).Value

        ' This parses the Type cell text after turning spaces back into underscores.
        lo_TransactionType = [Enum].Parse(GetType(mdlAP.TransactionType), gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text).Replace(" ", "_"))
        Dim lstrAPTransactionID As String = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)

        ' The row's transaction ID is kept in ViewState for later postbacks.
        ViewState("pAPTransactionID") = Nothing
        ViewState("pAPTransactionID") = lstrAPTransactionID

        ' For payable accounts only non-vendor payees open the child grid. For receivable accounts
        ' every payee does.
        If strAccountType.ToUpper = "ACCOUNTS PAYABLE" Then
            If pbytPayeeType <> PayeeType.VENDOR Then
                ViewState("ShowCol") = True
                ' ShowCol is set, the child grid is filled from this row's type and account type,
                ' and the row's select box is ticked before the required-field flag is checked.
                fp_FillChildGrid(pGridRow, lo_TransactionType, strAccountType, "")
                CType(pGridRow.FindControl("chkSelect"), CheckBox).Checked = True
                If hdnAPRequiredField.Value = "true" Then
                    Return False
                End If
            End If
        ElseIf strAccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then
            ViewState("ShowCol") = True
            fp_FillChildGrid(pGridRow, lo_TransactionType, strAccountType, "")
            CType(pGridRow.FindControl("chkSelect"), CheckBox).Checked = True
            If hdnARRequiredField.Value = "true" Then
                Return False
            End If
        End If

        Return True
    End Function

End Class
