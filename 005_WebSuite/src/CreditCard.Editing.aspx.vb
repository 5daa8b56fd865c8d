Imports System.Data.OleDb
Imports CurrenciesConversion
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class CreditCard
    Inherits BasePage

    ''' <summary>
    ''' Handles every row the grid binds. Data rows get their class dropdown, client-side lookup
    ''' scripts and account display set up first; the Select Case after that rounds amounts on data
    ''' rows and disables the footer's New link for system rows. Any exception is logged and binding
    ''' goes on with the next row.
    ''' </summary>
    Private Sub gridItems_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridItems.RowDataBound
        Try
            Dim lblItmClassName As Label
            Dim ddItmclass As DropDownList
            Dim txtItmID As TextBox
            Dim ItmImgList As Image
            Dim txtAcctID As TextBox
            Dim txtProjectID As TextBox
            Dim AcctImgList As Image
            Dim ProjImgList As Image
            Dim hfExpenseAccountID As HiddenField
            Dim lsClassId As String

            If e.Row.RowType = DataControlRowType.DataRow Then 'DATA ROW
                lblItmClassName = CType(e.Row.FindControl("lblItemClassName"), Label)
                ddItmclass = CType(e.Row.FindControl("ddItemClass"), DropDownList)
                txtItmID = CType(e.Row.FindControl("txtItemID"), TextBox)
                ItmImgList = CType(e.Row.FindControl("imgListItemID"), Image)
                txtAcctID = CType(e.Row.FindControl("txtExpenseAccountID"), TextBox)
                AcctImgList = CType(e.Row.FindControl("imgListExpenseAccountID"), Image)
                txtProjectID = CType(e.Row.FindControl("txtProjectID"), TextBox)
                ProjImgList = CType(e.Row.FindControl("imgListProjectID"), Image)
                hfExpenseAccountID = CType(e.Row.FindControl("hdnExpenseAccountID"), HiddenField)
                ' Column 11 holds the row's class id. A bound cell with no value renders as
                ' "&nbsp;", so that text is stripped and an empty cell gives an empty string.
                lsClassId = e.Row.Cells(11).Text.Replace("&nbsp;", "")

                CType(e.Row.FindControl("txtQuantity"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
                CType(e.Row.FindControl("txtCost"), TextBox).Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

                ddItmclass.DataTextField = "ClassName"
                ddItmclass.DataValueField = "ClassID"
                ' The class list comes from the ViewState table "ClassIDTable" and is bound again
                ' for each row, so every row's dropdown holds the same ClassName/ClassID pairs.
                ddItmclass.DataSource = ViewState("ClassIDTable")
                ddItmclass.DataBind()

                ' If lsClassId is not among the bound ClassID values, setting SelectedValue
                ' throws. The Catch below then logs it, and the scripts after this line are not
                ' attached for that row.
                ddItmclass.SelectedValue = lsClassId

                ' Typing '[' clears the box. Otherwise each keyup asks EmpVen_Engine for matches
                ' from the 'WCActivityExpense' list and shows them against this row's textbox.
                txtItmID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCActivityExpense',false,'','" & txtItmID.ClientID & "')")
                txtItmID.Attributes.Add("autocomplete", "off")
                txtItmID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtItmID.ClientID & "')")
                ItmImgList.Attributes.Add("onclick", "javascript:GetFullList('txtBx=APTEItems&ReqObj=0&reqtextbxName=txtItemID&flts=false" & "&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=" & "true" & "','divFullList','" & txtItmID.ClientID & "',false);")

                ' This lookup also passes the client id of the row's hdnExpenseAccountID. The
                ' chosen account id goes into that hidden field and the textbox shows the readable
                ' text.
                txtAcctID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','ExpenseBankAccounts','false','','" & txtAcctID.ClientID & "','" & DirectCast(CType(e.Row.FindControl("hdnExpenseAccountID"), HiddenField), HiddenField).ClientID & "','0',true,'',true);")
                txtAcctID.Attributes.Add("autocomplete", "off")
                txtAcctID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtAcctID.ClientID & "');")
                ' When the row is bound, the textbox holds the raw account id. The id is copied to
                ' the hidden field before the text is replaced with the display name, so the id is
                ' still there on postback.
                If txtAcctID.Text <> "" Then
                    hfExpenseAccountID.Value = txtAcctID.Text
                    txtAcctID.Text = GetAccountDisplayName(txtAcctID.Text.Trim, False)
                End If

                txtProjectID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCProjectTableAJAX',false,'','" & txtProjectID.ClientID & "')")
                txtProjectID.Attributes.Add("autocomplete", "off")
                txtProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtProjectID.ClientID & "')")
                ProjImgList.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtItemProject&EmpMNGR=True&status=1&CRul=False&flts=false" & "&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=" & "true" & "','divFullList','" & txtProjectID.ClientID & "');")

                ' A hdnIsSystem value of "-1" marks system rows. Each data row gets the
                ' "disablerow" class, and the footer's New link is disabled further down.
                If hdnIsSystem.Value = "-1" Then
                    e.Row.CssClass = "disablerow"
                End If
            End If


            ' The OnRowDataBound event is raised when a data row (DataControlRowType.DataRow) is 
            ' bound to data in the GridView control. This event is raised after the GridViewRow is created 
            ' for the specified row.
            Select Case e.Row.RowType
                Case DataControlRowType.Header   ' The Header row contains column headers.

                Case DataControlRowType.DataRow  ' DataRow is a data row that displays a record from a data source.
                    ' The amount is rounded to the session's DecimalPlacesForAmounts, away from
                    ' zero. With 2 places, "12.345" becomes 12.35 and "-12.345" becomes -12.35.
                    ' Text that is not numeric throws in the Decimal conversion and is logged.
                    If CType(e.Row.FindControl("txtItemAmount"), TextBox).Text.Trim <> "" Then
                        CType(e.Row.FindControl("txtItemAmount"), TextBox).Text = Decimal.Round(CType(CType(e.Row.FindControl("txtItemAmount"), TextBox).Text, Decimal), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), MidpointRounding.AwayFromZero)
                    End If

                Case DataControlRowType.Footer   ' The Footer row contains column footers.
                    If hdnIsSystem.Value = "-1" Then
                        CType(e.Row.FindControl("lnkNewItem"), LinkButton).Enabled = False
                    End If

                Case DataControlRowType.EmptyDataRow ' EmptyDataRow represents an empty data row.

                Case DataControlRowType.Pager    ' Pager represents a pager row that displays pager controls.

                Case DataControlRowType.Separator   ' The following member represents an empty separator row.

            End Select

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

  
    ''' <summary>
    ''' Builds the active-account list and caches it in Session, not on a control. filteroption 1
    ''' stores it as "ExpenseBankAccounts" and any other value as "BankAccounts". A nonzero
    ''' filteroption adds the stricter exclusions, so filteroption 2 filters like 1 but still fills
    ''' "BankAccounts".
    ''' </summary>
    Public Sub fp_fillBankAccount(Optional ByVal pAccountID As String = "", _
                        Optional ByVal pAccountTypeID As Integer = -1, _
                        Optional ByVal pGetBalance As Boolean = False, Optional ByVal filteroption As Integer = 0)

        Dim strSQLString As String
        ' Each row is one display string. Account "1000" named "Cash" of type "Bank" gives "1000 .
        ' Cash | Bank".
        strSQLString = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        strSQLString = strSQLString & "FROM AccountList "
        strSQLString = strSQLString & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        strSQLString = strSQLString & " WHERE IsInActive=0"
        If filteroption = 0 Then
            strSQLString = strSQLString & " AND  AccountList.AccountTypeID<>10"
        Else
            ' Besides type 10, this option also drops types 1 and 0 and the account held in
            ' Session "cUnDepositedFundAccount".
            strSQLString += " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID<>1 AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "'"
        End If
        If pAccountID <> "" Then
            ' Leaves out the caller's own account, so it can't be picked as its own counterpart.
            ' Single quotes are doubled for the SQL literal.
            strSQLString = strSQLString & " AND AccountID <> '" & pAccountID.Replace("'", "''") & "'"
        End If
        If pAccountTypeID <> -1 Then
            strSQLString = strSQLString & " AND AccountList.AccountTypeID = " & pAccountTypeID
            ' When credit-card accounts are asked for, account '12010' is left out as well.
            If pAccountTypeID = AccountType.Credit_Card Then
                strSQLString = strSQLString & " AND AccountList.AccountID <> '12010'"
            End If
        End If

        strSQLString = strSQLString & " ORDER BY "
        strSQLString = strSQLString & gf_SetAccountOrderBy(False)

        strSQLString = strSQLString & ";"
        If filteroption = 1 Then
            Context.Session("ExpenseBankAccounts") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLString, True)
        Else
            Context.Session("BankAccounts") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLString, True)
        End If


    End Sub
    ''' <summary>
    ''' Opens an existing credit card transaction for editing. It loads the header, details and
    ''' items for hdnAPTransID, resets the mode flags, shows the write-checks panel and hides the
    ''' items and paid-bills sections. Then it fills the form from the loaded header and shows
    ''' payments.
    ''' </summary>
    Public Sub fp_Edit()

        fp_APTransactionTable(False, hdnAPTransID.Value)


        fp_APTransactionDetails(False, hdnAPTransID.Value)
        gridItems.Columns(5).Visible = False
        fp_APItemTable(False, hdnAPTransID.Value)
        hdnMode.Value = "Edit"
        hdnIsSystem.Value = ""
        hdnVendorBillID.Value = ""
        hdnFromPayVb.Value = ""
        hdnFromTxtPayee.Value = "false"
        hdnPayeeCheck.Value = ""

        txtPreviousChecks.Enabled = True
        ' These keep the amount and date as the boxes stand now. fp_PreviousCCDetails, called
        ' further down, overwrites both boxes from the loaded transaction.
        hdnPrevTransactionAmount.Value = txtAmount.Text
        lnkVoid.Text = hdnVoidUnVoid.Value
        hdnPreviousCheckDate.Value = txtPaymentDate.Text
        WriteChecks.Visible = True
        lnkItemNew.Visible = False
        lnkAccountNew.Visible = False
        divAccountsGridContainer.Visible = True
        txtPayee.Enabled = True
        fp_SetVisibilityCssStyle(divItems, False)
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        gridItems.Columns(gridItems.Columns.Count - 1).Visible = True

        ' The pending-deletion lists are cleared, so deletions tracked for a record opened earlier
        ' are not applied to this one.
        ViewState("fdt_DeletedAccounts") = Nothing
        ViewState("fdt_DeletedItems") = Nothing
        ' hdnVendorBillID and hdnIsSystem were emptied above. The checks below therefore see only
        ' values set after that reset.
        GetPayeeID(hdnAPTransID.Value)
        If hdnVendorBillID.Value <> "" Then
            GetVendorBillDetails(hdnVendorBillID.Value)

        End If
        ' Only "0" picks the payment security check. Any other value, including empty, picks the
        ' general credit card security check.
        If hdnIsSystem.Value = "0" Then
            fp_GetCreditCardPaymentSecurity()
        Else
            fp_GetCreditCardSecurity()
        End If
        ' When updates are not allowed, the Save link's client click returns false, so the
        ' postback never starts.
        If Session("AllowUpdate_CreditCard") = False Then
            lnkSave.Attributes.Add("onclick", "javascript: return false;")
        Else
            lnkSave.Attributes.Add("onclick", "javascript: return true;")
        End If
        fp_PreviousCCDetails()
        hdnIsPreviousCheck.Value = "true"
        fp_ViewPayments()
    End Sub
    ''' <summary>
    ''' Copies the first row of the ViewState "TransactionTable_CC" table into the form fields. It
    ''' does nothing when the table is missing or has no rows.
    ''' </summary>
    Private Sub fp_PreviousCCDetails()
        Dim dt As New DataTable
        If Not ViewState("TransactionTable_CC") Is Nothing Then
            dt = CType(ViewState("TransactionTable_CC"), DataTable)
            If dt.Rows.Count > 0 Then
                txtPayee.Text = GetPayeeFullName(dt.Rows(0)("PayeeID").ToString)
                hdnPayeeId.Value = dt.Rows(0)("PayeeID").ToString
                txtPaymentDate.Text = dt.Rows(0)("TransactionDate")
                txtMainMemo.Text = dt.Rows(0)("TransactionMemo").ToString
                ' Rounded to DecimalPlacesForAmounts away from zero. With 2 places, 10.005 shows
                ' as 10.01.
                txtAmount.Text = Decimal.Round(CType(dt.Rows(0)("TransactionAmount"), Decimal), CType(HttpContext.Current.Session("DecimalPlacesForAmounts"), Integer), MidpointRounding.AwayFromZero)
                txtCheckNo.Text = dt.Rows(0)("Ref").ToString
                rdPurchase.SelectedValue = dt.Rows(0)("TransactionType").ToString
                txtBankAccount.Text = GetAccountDisplayName(dt.Rows(0)("ParentAccountID").ToString, False)
                hdnPayAcctID.Value = dt.Rows(0)("ParentAccountID").ToString
                ' Stored PayeeType codes map to names: "0" to Vendor, "1" to Employee, "2" to
                ' Client. Any other value, for example "5", is kept as it is, and a null becomes
                ' an empty string through the & "" concatenation.
                If dt.Rows(0)("PayeeType") & "" = "0" Then
                    hdnPayeeType.Value = "Vendor"
                ElseIf dt.Rows(0)("PayeeType") & "" = "1" Then
                    hdnPayeeType.Value = "Employee"
                ElseIf dt.Rows(0)("PayeeType") & "" = "2" Then
                    hdnPayeeType.Value = "Client"
                Else
                    hdnPayeeType.Value = dt.Rows(0)("PayeeType") & ""
                End If

            End If
        End If
    End Sub
    Private Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click

        fp_New()

    End Sub

    ''' <summary>
    ''' Before printing, system transactions rebuild the reimbursement table with
    ''' hdnReImbursableAmount, where an empty value counts as 0. Other transactions call
    ''' AddNewItemRow(False). The Journal report is then printed, filtered to this transaction's id
    ''' in braces.
    ''' </summary>
    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click

        ' Single-element name and value arrays are passed to the print routine, with no values
        ' set.
        Dim strParamName(0) As String
        Dim strParamValue(0) As String
        If hdnIsSystem.Value <> "" Then
            fp_APReimbTable(hdnAPTransID.Value, _
                            CDec(If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value)))
        Else
            AddNewItemRow(False)
        End If

        Dim strReportFile As String = Session("ReportsPath") & "\Accounts Payable\Journal.rpl"
        ' Form Formula
        Dim strSelectionFormula As String = "{TransactionDetail.AcTransactionID} = '{" & hdnAPTransID.Value & "}'"
        ' Call Sub Procedure
        Call gp_PrintReportNET("PV", strReportFile, strSelectionFormula, 0, strParamName, strParamValue, "", False, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub

#Region "Pay Vendor Bill"
    '******************************************************************
    'Purpose:  only modify the FormPayVb dbl click.
    '****************************************************************** 
    Private Sub fp_APPayVendorBillMode(Optional ByVal IsReimbusreVB As String = "0", Optional ByVal IsWriteChecks As Boolean = False)
        Dim strReImbItemTable As String
        Dim lsAPTransId As String
        strReImbItemTable = ""
        lsAPTransId = ""
        ' AndAlso stops the checks early, so the query value is compared only when it exists. The
        ' transaction id from the URL replaces the hidden one only when the page came from Pay
        ' Vendor Bill.
        If ViewState("FromPayVB") = True AndAlso Not Request.QueryString("apTransID") Is Nothing AndAlso Request.QueryString("apTransID") <> "" Then
            lsAPTransId = Request.QueryString("apTransID")
            hdnAPTransID.Value = lsAPTransId
        End If
        txtPayee.Enabled = False
        hdnAccountsOnly.Value = ""
        ' Any value other than "0" takes the reimbursable path. In that path txtAmount.Text is
        ' kept in hdnReImbursableAmount and is also the amount used to build the reimbursement
        ' table.
        If (IsReimbusreVB <> "0") Then
            fp_ShowHidePayVB_Rem()
            fp_GetPaidBillDetails(hdnAPTransID.Value, hdnCheckId.Value)
            hdnReImbursableAmount.Value = txtAmount.Text
            fp_APReimbTable(hdnAPTransID.Value, txtAmount.Text)
            fp_APReImbursableItems(IsWriteChecks)
        Else
            fp_ShowHidePayVB_NonRem()
            fp_APTransactionTable(False, hdnAPTransID.Value)
            fp_APTransactionDetails(False, hdnAPTransID.Value)
            fp_FillgridPaidBills(False, hdnAPTransID.Value)
        End If
    End Sub

    ''' <summary>
    ''' Fills gridPaidBills with the bills paid by one transaction. For each bill it works out
    ''' Amount Due from the bill total, all payments and discounts, this payment, and credits
    ''' applied. Any exception is dropped without logging, and the grid is then not bound again.
    ''' </summary>
    Private Sub fp_FillgridPaidBills(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")

        Dim ldtAPReimbAccts As DataTable
        Dim i As Int32
        Dim lsQuery As String
        Dim DiscountVoid As String
        Dim lsSQL As String
        Dim PaidAmount As String
        Dim CreditUsedForOhterVB As String
        Try
            If Not String.IsNullOrEmpty(APTransactionID) Then
                Dim lgTransactionID As Guid
                ' The id is checked as a GUID first because it is concatenated straight into the
                ' SQL below.
                If Not Guid.TryParse(APTransactionID, lgTransactionID) Then
                    Throw New ArgumentException("Invalid transaction ID.", "APTransactionID")
                End If
            End If

            ' Bill Amount sums the amounts of Bill transactions joined through their
            ' JRNL_PARENT_ENTRY detail rows. The grouping includes DebitAmount and
            ' TransactionType, so one bill can give several rows when its details differ in amount
            ' or type.
            lsSQL = "SELECT Max(VendorBill.BillNumber) AS [Bill Number], Max(VendorBill.BillDueDate) AS [Due Date], Max(VendorBill.VendorID) AS Vendor,"
            lsSQL = lsSQL & "Max(VendorBill.BillRef) AS [Ref No], '" & APTransactionID & "' AS ApTransactionID,"
            lsSQL = lsSQL & "sum(APD.Amount) AS [Bill Amount], "
            lsSQL = lsSQL & "MAX(APTransactionDetails.TransactionType) AS Type,"
            lsSQL = lsSQL & "APTransactionDetails.DebitAmount AS [Pay Amount],APTransactionDetails.VendorBillID AS VendorBillID "
            lsSQL = lsSQL & " FROM (VendorBill INNER JOIN "
            lsSQL = lsSQL & "(SELECT  AP.TransactionAmount As Amount, APTD.VendorBillID  FROM APTransactionTable AP INNER JOIN APTransactionDetails APTD ON AP.APTransactionID=APTD.ApTransactionID"
            lsSQL = lsSQL & " WHERE AP.TransactionType = " & TransactionType.Bill & " And APTD.TransactionType =" & TransactionType.JRNL_PARENT_ENTRY
            lsSQL = lsSQL & " ) APD " _
                        & " ON VendorBill.VendorBillID=APD.VendorBillID) "
            lsSQL = lsSQL & "  INNER JOIN APTransactionDetails ON VendorBill.VendorBillID = APTransactionDetails.VendorBillID"


            ' "1=2" matches nothing, so only the column layout comes back, with no rows.
            If lb_SchemaOnly = True Then
                lsSQL = lsSQL & " WHERE 1=2 "
            Else
                lsSQL = lsSQL & " WHERE 1=1"
                If APTransactionID <> "" Then
                    lsSQL = lsSQL & " AND APTransactionDetails.APTransactionID = "
                    ' Only "SQL" gets a plain quoted id here; every other provider gets the Jet
                    ' guid literal. The inner queries below test for "JET" instead.
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        lsSQL = lsSQL & "'" & APTransactionID & "'"
                    Else
                        lsSQL = lsSQL & "{guid {" & APTransactionID & "}}"
                    End If
                End If
                ' Discount detail rows are filtered out here, and the Type check in the loop skips
                ' any that still come through.
                lsSQL = lsSQL & " AND TransactionType <>" & TransactionType.Discount
            End If
            lsSQL = lsSQL & " GROUP BY VendorBill.VendorBillID, APTransactionDetails.VendorBillID, APTransactionDetails.DebitAmount,APTransactionDetails.TransactionType"
            ldtAPReimbAccts = New DataTable
            ldtAPReimbAccts = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lsSQL, True)
            ldtAPReimbAccts.Columns.Add("Amount Due")
            For i = 0 To ldtAPReimbAccts.Rows.Count - 1
                If ldtAPReimbAccts.Rows(i).Item("Type") = TransactionType.Discount Then
                    Continue For
                End If
                ' DiscountVoid is the total of payments and discounts on this bill from other
                ' transactions. The next query, PaidAmount, totals them over all transactions,
                ' this one included.
                lsQuery = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE (TransactionType=" & TransactionType.BillPay & " OR TransactionType=" & TransactionType.Discount & ") AND VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsQuery = lsQuery & "{guid {" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}} AND APTransactionID<>{guid {" & APTransactionID & "}};"
                Else
                    lsQuery = lsQuery & "'{" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}' AND APTransactionID<>'{" & APTransactionID & "}';"
                End If
                DiscountVoid = mdlGDataAccess.gf_ExecuteQueryScalar(lsQuery, CType(Session("cnGlobal"), OleDbConnection))

                lsQuery = "SELECT SUM(DebitAmount) FROM APTransactionDetails WHERE (TransactionType=" & TransactionType.BillPay & " OR TransactionType=" & TransactionType.Discount & ") AND VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsQuery = lsQuery & "{guid {" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}};"
                Else
                    lsQuery = lsQuery & "'{" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}'"
                End If
                PaidAmount = mdlGDataAccess.gf_ExecuteQueryScalar(lsQuery, CType(Session("cnGlobal"), OleDbConnection))
                ' An empty sum, meaning no payments yet, counts as zero.
                If PaidAmount = "" Then PaidAmount = "0"

                ' Credits applied to the bill from APCreditUsed. The & "" turns a null result into
                ' an empty string, which Val reads as 0.
                lsQuery = "SELECT SUM(Amount) FROM APCreditUsed WHERE VendorBillID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsQuery = lsQuery & " {guid {" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}}"
                Else
                    lsQuery = lsQuery & "'{" & ldtAPReimbAccts.Rows(i).Item("VendorBillID").ToString & "}'"
                End If
                CreditUsedForOhterVB = mdlGDataAccess.gf_ExecuteQueryScalar(lsQuery, CType(Session("cnGlobal"), OleDbConnection)) & ""


                ' Bill 100, others paid 30, this payment 80, total paid 110: 30 < 80 and 110 >
                ' 100, so due is 0 and Pay Amount is cut to 70. Bill 100, total paid 60: due is
                ' 40. Bill 100, total paid 130 with others 80: due is 0.
                If PaidAmount <> "" And Not (ldtAPReimbAccts.Rows(i).Item("Pay Amount") Is System.DBNull.Value) Then
                    If Val(DiscountVoid) < ldtAPReimbAccts.Rows(i).Item("Pay Amount") And DiscountVoid <> "" And PaidAmount > ldtAPReimbAccts.Rows(i).Item("Bill Amount") Then
                        ldtAPReimbAccts.Rows(i).Item("Amount Due") = 0
                        ldtAPReimbAccts.Rows(i).Item("Pay Amount") = ldtAPReimbAccts.Rows(i).Item("Bill Amount") - Val(DiscountVoid)
                    Else
                        If ldtAPReimbAccts.Rows(i).Item("Bill Amount") < Val(PaidAmount) Then
                            ldtAPReimbAccts.Rows(i).Item("Amount Due") = 0
                        Else
                            ldtAPReimbAccts.Rows(i).Item("Amount Due") = ldtAPReimbAccts.Rows(i).Item("Bill Amount") - Val(PaidAmount)
                        End If
                    End If

                    ' Credits applied are subtracted after either branch, so a due of 0 with a
                    ' credit of 15 becomes -15.
                    ldtAPReimbAccts.Rows(i).Item("Amount Due") = ldtAPReimbAccts.Rows(i).Item("Amount Due") - Val(CreditUsedForOhterVB)
                End If
                ' Math.Round on a Double rounds midpoints to even, unlike the away-from-zero
                ' Decimal rounding used elsewhere on this page.
                ldtAPReimbAccts.Rows(i).Item("Amount Due") = Math.Round(CDbl(ldtAPReimbAccts.Rows(i).Item("Amount Due")), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
            Next
            gridPaidBills.DataSource = ldtAPReimbAccts
            gridPaidBills.DataBind()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Switches the page to paid-bills view. The write-checks, accounts-grid and items sections are
    ''' hidden and only the paid-bills grid is shown.
    ''' </summary>
    Private Sub fp_ShowHidePayVB_NonRem()
        fp_SetVisibilityCssStyle(WriteChecks, False)
        fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
        fp_SetVisibilityCssStyle(divItems, False)
        fp_SetVisibilityCssStyle(divGridPaidBills, True)
    End Sub
#End Region


End Class
