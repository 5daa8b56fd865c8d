' Sets up the line-item grid of a check-writing page and saves the check. gridItems_RowDataBound
' gives each data row client-side numeric filtering and autocomplete lookups for the item, expense
' account and project, fills its class drop-down from a table held in ViewState, and turns a
' stored account ID into a display name while keeping the ID in a hidden field. fp_FillActExpItems
' puts active items in Session under "WCActivityExpense", the same key the item autocomplete
' sends. fp_BindGrid binds a table to a grid and sorts it in the direction fp_toggle gives. Saving
' resets the form and then clears the discount state kept in ViewState and hidden fields.
Partial Public Class APWriteChecks
    Inherits BasePage

    Protected WithEvents txtItemID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemProject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddItemClass As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' When this holds "True", RowDataBound gives every data row the disabled style.
    ''' </summary>
    Protected WithEvents hdnReImbursable As Global.System.Web.UI.WebControls.HiddenField

    Private Sub gridItems_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridItems.RowDataBound
        Try
            Dim lblItemClassName As Label
            Dim ddItemClass As DropDownList
            Dim hdnExpenseAccountID As HiddenField
            Dim imgListExpenseAccountID As Image
            Dim imgListItemID As Image
            Dim imgListProjectID As Image
            Dim txtExpenseAccountID As TextBox
            Dim txtItemID As TextBox
            Dim txtProjectID As TextBox
            ' Only data rows carry these controls, so the lookups run here and not for the header
            ' or footer.
            If e.Row.RowType = DataControlRowType.DataRow Then
                lblItemClassName = e.Row.FindControl("lblItemClassName")
                ddItemClass = e.Row.FindControl("ddItemClass")
                txtItemID = e.Row.FindControl("txtItemID")
                imgListItemID = e.Row.FindControl("imgListItemID")
                txtExpenseAccountID = e.Row.FindControl("txtExpenseAccountID")
                imgListExpenseAccountID = e.Row.FindControl("imgListExpenseAccountID")
                txtProjectID = e.Row.FindControl("txtProjectID")
                imgListProjectID = e.Row.FindControl("imgListProjectID")
                hdnExpenseAccountID = e.Row.FindControl("hdnExpenseAccountID")


                ' Empty grid cells render as "&nbsp;", which is stripped so an unclassed row
                ' yields "" rather than that entity.
                Dim sItemClassID As String = e.Row.Cells(11).Text.Replace("&nbsp;", "")
                Dim qty As TextBox = e.Row.FindControl("txtQuantity")
                Dim cost As TextBox = e.Row.FindControl("txtCost")

                ' NumericOnly runs in the browser and returns false for keys it rejects, which
                ' cancels the keypress.
                qty.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
                cost.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

                ddItemClass.DataTextField = "ClassName"
                ddItemClass.DataValueField = "ClassID"
                ' ViewState("ClassIDTable") must already be filled when the grid binds, or the
                ' drop-down has no choices.
                ddItemClass.DataSource = ViewState("ClassIDTable")
                ddItemClass.DataBind()

                ' This is set after DataBind so the items exist. A class ID that is not among them
                ' raises an exception, which the Catch below logs, and the rest of this row's
                ' setup is skipped.
                ddItemClass.SelectedValue = sItemClassID

                ' On each key, a '[' in the box empties it, and the text is sent to EmpVen_Engine
                ' under "WCActivityExpense".
                txtItemID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCActivityExpense',false,'','" & txtItemID.ClientID & "')")
                txtItemID.Attributes.Add("autocomplete", "off")
                txtItemID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtItemID.ClientID & "')")
                imgListItemID.Attributes.Add("onclick", "javascript:GetFullList('txtBx=APTEItems&ReqObj=0&reqtextbxName=txtItemID&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=true','divFullList','" & txtItemID.ClientID & "',false);")

                ' The hidden field's client ID is passed so the chosen account ID can be stored
                ' apart from the text the user sees.
                txtExpenseAccountID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','ExpenseBankAccounts','false','','" & txtExpenseAccountID.ClientID & "','" & CType(e.Row.FindControl("hdnExpenseAccountID"), HiddenField).ClientID & "','0',true,'',true);")
                txtExpenseAccountID.Attributes.Add("autocomplete", "off")
                txtExpenseAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtExpenseAccountID.ClientID & "');")
                ' The pay account ID is JavaScriptStringEncode'd because it goes inside a quoted
                ' string in the script.
                imgListExpenseAccountID.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('WC=" & System.Web.HttpUtility.JavaScriptStringEncode(hdnPayAcctID.Value) & "&txtBx=WriteCheckBankAccountAP&UnDepositedID=true&FromVB=true&ReqObj=0&reqtextbxName=txtExpenseAccountID&flts=false','divFullList','" & txtExpenseAccountID.ClientID & "',false,'" & CType(e.Row.FindControl("hdnExpenseAccountID"), HiddenField).ClientID & "','0',false,true);")
                ' At bind time the box holds the raw account ID. That ID moves to the hidden field
                ' and the box shows the display name instead. An empty box is left unchanged.
                If txtExpenseAccountID.Text <> "" Then
                    hdnExpenseAccountID.Value = txtExpenseAccountID.Text
                    txtExpenseAccountID.Text = GetAccountDisplayName(txtExpenseAccountID.Text.Trim, False)
                End If
                txtProjectID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCProjectTableAJAX',false,'','" & txtProjectID.ClientID & "')")
                txtProjectID.Attributes.Add("autocomplete", "off")
                txtProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtProjectID.ClientID & "')")
                imgListProjectID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtItemProject&EmpMNGR=True&status=1&CRul=False&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=true','divFullList','" & txtProjectID.ClientID & "');")

                ' A row in "Edit" mode, or any row on a reimbursable check, gets the "disablerow"
                ' class. VB's Or evaluates both tests.
                If CType(e.Row.FindControl("hdnItemOperationMode"), HiddenField).Value = "Edit" Or hdnReImbursable.Value = "True" Then
                    e.Row.CssClass = "disablerow"
                End If
            End If

            Select Case e.Row.RowType
                Case DataControlRowType.Header

                Case DataControlRowType.DataRow

                Case DataControlRowType.Footer
                    ' A system record ("-1") cannot add lines through the footer link.
                    If hdnIsSystem.Value = "-1" Then
                        CType(e.Row.FindControl("lnkNewItem"), System.Web.UI.WebControls.LinkButton).Enabled = False
                    End If
                Case Else
            End Select
        Catch ex As Exception
            ' The error is logged and not rethrown, so the grid keeps binding the remaining rows.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub fp_FillActExpItems()
        Dim ADO As AJAXEngine.GetDataTables
        ' The provider "JET" selects the Access dialect and any other value selects SQL. Both use
        ' the OleDb connection stored in Session.
        If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            ADO = New AJAXEngine.GetDataTables(CType(Context.Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            ADO = New AJAXEngine.GetDataTables(CType(Context.Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' Stores the active items that the item autocomplete and lookup read.
        Session("WCActivityExpense") = ADO.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999, False)
    End Sub

    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim dtv As DataView = Nothing
        ' The sort is set on the table's DefaultView, so it persists on that table for later
        ' binds.
        dtv = pDt.DefaultView
        ' With an empty expression the view keeps whatever sort it already has.
        If Not pSortExpression = "" Then
            If fp_toggle = True Then
                dtv.Sort = pSortExpression + " " + "ASC"
            Else
                dtv.Sort = pSortExpression + " " + "DESC"
            End If
        End If
        pGrid.DataSource = Nothing
        pGrid.DataSource = dtv
        pGrid.DataBind()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_Save()
        ' Resets the form by calling the New handler directly, so that handler must not rely on
        ' sender or e.
        lnkNew_Click(Nothing, Nothing)
        ' The discount settings are cleared after the reset so the next check starts with no
        ' discount applied.
        ViewState("ApplyDiscountInWC") = False
        ViewState("DiscountTableInWC") = Nothing
        hdnDiscountAmt.Value = ""
        hdnDiscountAcct.Value = ""
        hdnApplyDiscount.Value = "False"
    End Sub
End Class
