Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web


Partial Public Class APWriteChecks
    Inherits BasePage

    ' creating objects for data adapter,dataset
    Dim da_TransactionDetails As OleDbDataAdapter

    ''' <summary>
    ''' The page markup must contain controls with these IDs so that these handler-enabled fields
    ''' are bound to them at run time.
    ''' </summary>
    Protected WithEvents lnkHelp As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkDelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents imgListBankAccount As Global.System.Web.UI.WebControls.Image
    Protected WithEvents imgPayee As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblCurrency As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkAddress As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtAccountID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAcctAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgItemItemID As Global.System.Web.UI.WebControls.Image
    Protected WithEvents imgItemProjectID As Global.System.Web.UI.WebControls.Image
    Protected WithEvents txtItemQuantity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemCost As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkHelpDisCredit As Global.System.Web.UI.WebControls.LinkButton

#Region "pageLoad"
    ''' <summary>
    ''' Handles the PreRender event of the Page control.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Function modified to update currency symbol on page reload for JIRA issue TWIN-401 on 12/07/2010.</remarks>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        'call functions to set Security
        fp_SetSecurity()

        'Added code to update currency symbol on Prender event to pick up changes to currency added after the page is loaded for JIRA issue TWIN-401 on 12/07/2010.
        'set currency symbol
        lblCurrency.Text = Session("CurrencySymbol") + ":"

        'Jquery help actions
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Write_Checks_Overview.htm','false');return false;")
        ' Both help links cancel their own navigation by returning false, so the help script is
        ' the only thing that runs on click.
        lnkHelpDisCredit.Attributes.Add("onclick", "javascript:DisplayHelp('/discounts_and_credits.htm',false);return false;")

        ' The print link opens PrintChecks in a popup for the current check and paying account
        ' whenever the page is in Edit mode or hdnIsSystem is "-1" or "0". In any other state the
        ' link returns false and does nothing.
        If hdnMode.Value = "Edit" Then
            ' Both IDs are URI-escaped before being placed in the query string, so characters such
            ' as braces or ampersands cannot break the URL.
            lnkPrint.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../AccountsPayable/PrintChecks.aspx?checkId=" + Uri.EscapeDataString(hdnCheckId.Value) + "&accountID=" + Uri.EscapeDataString(hdnPayAcctID.Value) + "','PrintChecks','status=0,top=300,left=250,toolbar=0,height=750,scrollbars=0,resizable=0, width=980'); Nwnd.focus();return false;")
        ElseIf hdnIsSystem.Value = "-1" Or hdnIsSystem.Value = "0" Then
            lnkPrint.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../AccountsPayable/PrintChecks.aspx?checkId=" + Uri.EscapeDataString(hdnCheckId.Value) + "&accountID=" + Uri.EscapeDataString(hdnPayAcctID.Value) + "','PrintChecks','status=0,top=300,left=250,toolbar=0,height=750,scrollbars=0,resizable=0, width=980'); Nwnd.focus();return false;")
        Else
            ' With no window.open call, clicking the link only cancels the click.
            lnkPrint.Attributes.Add("onclick", "javascript: return false;")
        End If

        'Jquery autocomplete
        txtBankAccount.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WriteCheckBankAccounts','false','','txtBankAccount','undefined','0',false,'',true);")
        ' Browser autocomplete is turned off so the browser's own suggestions do not cover the
        ' script-driven match list.
        txtBankAccount.Attributes.Add("autocomplete", "off")
        ' On blur the shared lstMatch list is hidden for this textbox, so a suggestion list cannot
        ' stay open after focus moves.
        txtBankAccount.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtBankAccount');")
        ' The full-list request asks for bank accounts and passes getBalance=true, so the list
        ' shows balances.
        imgListBankAccount.Attributes.Add("onclick", "javascript:GetFullList('txtBx=BankAccountAP&FromPayVB=true&PaymentMethod=2&getBalance=true', 'divFullList', 'txtBankAccount', false); return false; ")
        ' As with the bank account box, any '[' typed or pasted clears the whole field before the
        ' lookup runs.
        txtPayee.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WriteCheckPayee',false,'','txtPayee');")
        txtPayee.Attributes.Add("autocomplete", "off")
        txtPayee.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtPayee');")
        ' When the page was reached with hdnFromPayVb set to "True", the payee picker image gets
        ' no click handler, so the payee cannot be changed from the full list.
        If hdnFromPayVb.Value = "True" Then
            imgPayee.Attributes.Remove("onclick")
        Else
            imgPayee.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('frm=tc1&txtBx=PayeeOrderAP&ReqObj=0&reqtextbxName=txtPayee&flts=false','divFullList','txtPayee','true');")
        End If

        ' Focusing the previous-checks box triggers the client script that loads the check list;
        ' fp_FillPreviousChecks places that list in Session.
        txtPreviousChecks.Attributes.Add("onfocus", "javascript:getPreviousCheckDetails();")

        txtItemID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCActivityExpense',false,'','txtItemID')")
        txtItemID.Attributes.Add("autocomplete", "off")
        txtItemID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch',' txtItemID')")
        ' The session's SkipEmployeeControl value is inserted as-is into the query string, so the
        ' full item list follows the same employee filtering as the session.
        imgItemItemID.Attributes.Add("onclick", "javascript:GetFullList('txtBx=APTEItems&ReqObj=0&reqtextbxName=txtItemID&flts=true&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=true','divFullList','txtItemID',false);")

        txtItemExpAcct.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccounts','false','','txtItemExpAcct');")
        txtItemExpAcct.Attributes.Add("autocomplete", "off")
        txtItemExpAcct.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtItemExpAcct');")
        ' The project lookup sends its results to txtItemProject, but the onblur line below hides
        ' the list for the 'txtProj' key.
        txtItemProject.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','WCProjectTableAJAX',false,'','txtItemProject')")
        txtItemProject.Attributes.Add("autocomplete", "off")
        txtItemProject.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProj')")
        ' ReqObj=1, EmpMNGR=True and status=1 narrow the project full list. The session
        ' SkipEmployeeControl flag is forwarded as it is for items.
        imgItemProjectID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=txtItemProject&EmpMNGR=True&status=1&CRul=False&flts=true&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmWriteChecks=true','divFullList','txtItemProject');")

        txtAccountID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccounts','false','','txtAccountID');")
        txtAccountID.Attributes.Add("autocomplete", "off")
        txtAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtAccountID');")

        'Items Section Attributes
        txtItemQuantity.Attributes.Add("onfocus", "javascript:Focused(this,true)")
        ' The decimal-place count for rates is embedded in the script call, so client-side
        ' rounding on blur uses the same precision as the server.
        txtItemQuantity.Attributes.Add("onblur", "javascript:RatesEdited('txtItemQuantity','" & gs_DecimalPlacesForRates & "');")
        ' NumericOnly runs on keypress, so non-numeric keystrokes are rejected before they reach
        ' the box. Blur then reformats the value.
        txtItemQuantity.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtItemCost.Attributes.Add("onfocus", "javascript:Focused(this,true)")
        txtItemCost.Attributes.Add("onblur", "javascript:RatesEdited('txtItemCost','" & gs_DecimalPlacesForRates & "');")
        txtItemCost.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtAcctAmount.Attributes.Add("onfocus", "javascript:Focused(this,true)")
        txtAcctAmount.Attributes.Add("onblur", "javascript:RatesEdited('txtAcctAmount','" & gs_DecimalPlacesForRates & "');")
        txtAcctAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")

        ' This help link uses an href instead of onclick, so it needs no return false to stop
        ' navigation.
        lnkHelpTE.Attributes.Add("href", "javascript:DisplayHelp('/unbilled_time_and_expense_details.htm',false);")
    End Sub

    Private Sub fp_ControlAttributes()
        ' Opens the address update page in a fixed-size popup and returns false, so no postback
        ' follows.
        lnkAddress.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../AccountsPayable/UpdateAddress.aspx','EmployeeClone','status=0,top=300,left=250,toolbar=0,height=380,scrollbars=0,resizable=0, width=442');Nwnd.focus();return false;")
    End Sub

    ''' <summary>
    ''' Loads the checks written from the paying account in hdnPayAcctID into
    ''' Session("PreviousChecks"). Any failure is logged and the session entry is left as it was.
    ''' </summary>
    Private Sub fp_FillPreviousChecks()
        Dim dt_PreviousChecks As DataTable
        Dim ls_Query As String
        Try
            ls_Query = PreviousChecksSQL(hdnPayAcctID.Value)

            dt_PreviousChecks = New DataTable

            ' The result table is stored in session rather than bound here. Client script reads it
            ' when the previous-checks box gets focus.
            Context.Session("PreviousChecks") = gf_GetDataTable2(Session("cnGlobal"), ls_Query, True)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>The checks written from paying account pPayAccountID, each as "number |. date |. amount |. payee".</summary>
    Friend Shared Function PreviousChecksSQL(ByVal pPayAccountID As String) As String
        ' Each row's ID column joins check number, check date in style 120 (yyyy-mm-dd hh:mi:ss),
        ' amount and payee with " |. ". A check written on 2 March would show as "1001 |.
        ' 20xx-03-02 00:00:00 |. 50.00 |. Payee". A check can appear once for each matching detail
        ' line.
        Dim ls_Query As String
        ls_Query = "SELECT CheckDetails.APTransactionID " _
            & ",CheckDetails.CheckID,CheckNumber + ' |. ' + CONVERT(VARCHAR, CheckDate, 120) + ' |. ' + CAST(CheckDetails.Amount AS varchar) + ' |. ' + CheckDetails.PayeeFullName AS ID" _
            & ",APTransactionTable.TransactionType" _
            & ",CheckDate,CheckDetails.PayeeFullName,"
        ' The Displaytext literal has "Check" replaced by the session's CMainCheck term, so the
        ' heading follows the configured wording.
        ls_Query = ls_Query + "CheckDetails.Amount,PrintStatus,APTransactionTable.PayeeID," + "'Previous Checks'".Replace("Check", HttpContext.Current.Session("CMainCheck")) + " AS Displaytext,IsVoid" + " FROM CheckDetails "
        ls_Query += "INNER JOIN (APTransactionTable INNER JOIN APTransactionDetails "
        ls_Query += "ON APTransactionTable.APTransactionID=APTransactionDetails.APTransactionID) "
        ' Single quotes in the account ID are doubled, so a value like O'Neil stays inside the SQL
        ' string literal.
        ls_Query = ls_Query + "ON CheckDetails.APTransactionID= APTransactionTable.APTransactionID" + " WHERE APTransactionDetails.CreditAccountID='" + pPayAccountID.Replace("'", "''") + "' "
        ' Only detail lines with TransactionType 20 that credit the paying account are returned.
        ls_Query = ls_Query + "AND APTransactionDetails.TransactionType=" & CStr(20) & ";"
        Return ls_Query
    End Function
    ''' <summary>
    ''' Builds the five Allow*_Checks session flags. When security is off or the user is SUPERVISOR,
    ''' all five stay True. When security is on, they are read from the user's flag string. Any
    ''' exception denies everything.
    ''' </summary>
    Private Sub fp_GetSecurity()
        Dim ls_Security As String
        'bind default security
        Dim li_Pos As Int16
        ' Six flag slots, indexes 0 to 5. Each is preset to 1 (the string "1" converts to Byte),
        ' so a missing flag means allowed.
        Dim lbteArr(5) As Byte
        Dim lbtsk As Int16
        Dim lbtsz As Int16
        lbtsz = lbteArr.Length - 1
        For lbtsk = 0 To lbtsz
            lbteArr(lbtsk) = "1"
        Next
        ' These defaults stay in force when the security check below is skipped.
        Session("AllowRead_Checks") = True
        Session("AllowAddNew_Checks") = True
        Session("AllowUpdate_Checks") = True
        Session("AllowDelete_Checks") = True
        Session("AllowDiscount_Checks") = True
        Try
            ' The user ID comparison is case-insensitive, so "supervisor" also bypasses the
            ' settings.
            If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                ls_Security = gf_GetSecuritySettings(59, Session("gs_UserID"), Session("cnGlobal"), True, False)

                ' Empty slots between bars become "1". The replace runs three times because
                ' adjacent empty slots overlap in one pass. For example, "|0||||" gives "|0|1||1|"
                ' after one pass and "|0|1|1|1|" after two.
                ls_Security = ls_Security.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

                ' A leading bar is taken to mean the string is wrapped in bars on both ends, so
                ' the first and last characters are removed. For example, "|0|1|1|" becomes
                ' "0|1|1".
                If Left(ls_Security, 1) = "|" Then
                    ls_Security = Mid(ls_Security, 2, ls_Security.Length - 2)
                End If
                ' As per CR TWIN-889 old security scenario will be followed
                For lbtsk = 0 To Len(Trim(ls_Security)) - 1 Step 2
                    ' The slot is first reset to 1 so that, if the next conversion fails, the flag
                    ' counts as allowed. Both Try blocks also swallow the index error raised when
                    ' the string has more than six flags.
                    Try
                        lbteArr(li_Pos) = "1"
                    Catch
                    End Try
                    Try
                        ' Every other character is a flag because flags are single characters
                        ' separated by bars. A character that is not a digit fails to convert to
                        ' Byte and leaves the slot at 1.
                        lbteArr(li_Pos) = ls_Security.Substring(lbtsk, 1)
                    Catch
                    End Try
                    li_Pos += 1
                Next
                ' Flag 0 controls read, flag 1 add, flag 2 update, flag 3 delete and flag 4
                ' discount. Slot 5 is filled but never checked.
                If lbteArr(0) = 0 Then
                    Session("AllowRead_Checks") = False
                End If
                If Session("AllowRead_Checks") = False Then
                    ' Without read rights, the permission message is written and the response ends
                    ' at once, so nothing below runs for this request.
                    Me.MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If
                If lbteArr(1) = 0 Then
                    Session("AllowAddNew_Checks") = False
                End If
                If lbteArr(2) = 0 Then
                    Session("AllowUpdate_Checks") = False
                End If
                If lbteArr(3) = 0 Then
                    Session("AllowDelete_Checks") = False
                End If
                If lbteArr(4) = 0 Then
                    Session("AllowDiscount_Checks") = False
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' Any error while reading or parsing the settings denies all five rights.
            Session("AllowRead_Checks") = False
            Session("AllowAddNew_Checks") = False
            Session("AllowUpdate_Checks") = False
            Session("AllowDelete_Checks") = False
            Session("AllowDiscount_Checks") = False
        End Try
    End Sub
    ''' <summary>
    ''' This function is used to set the security for the user base
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_SetSecurity()
        ' Called on every PreRender, so the permission state is applied on postbacks as well as on
        ' the first load.
        If Session("AllowAddNew_Checks") = False Then
            ' The click script is disabled as well as the control. Setting Visible False also
            ' removes the links from the rendered page.
            lnkNew.Attributes.Add("onclick", "javascript: return false;")
            lnkNew.Enabled = False
            lnkSave.Attributes.Add("onclick", "javascript: return false;")
            lnkSave.Enabled = False
            lnkSave.Visible = False
            lnkNew.Visible = False
        End If
        If Session("AllowDelete_Checks") = False Then
            lnkDelete.Visible = False
            ' These indexes count from the right-hand end of each grid. They assume the last item
            ' column and the third- and fourth-from-last account columns hold the delete controls,
            ' so adding or reordering columns changes what gets hidden.
            gridItems.Columns(gridItems.Columns.Count - 1).Visible = False
            gridAccountss.Columns(gridAccountss.Columns.Count - 3).Visible = False
            gridAccountss.Columns(gridAccountss.Columns.Count - 4).Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Function modified to add DebitAmount to datatable as missing to fix issue TWIN-570 on 04/08/2010 and make sure IDs are unique.
    ''' Function modified to add checking of credit records when updating datatable to fix issue TWIN-647 on 11/10/2010.
    ''' </summary>
    Private Sub fp_APTransactionDetails(Optional ByVal lb_SchemaOnly As Boolean = False _
                                        , Optional ByVal APTransactionID As String = "")
        ' Loads the expense-account detail lines for one transaction into ds_TransactionDetails
        ' and ViewState, then binds gridAccountss. It always leaves at least one editable row.
        Dim ls_SelectCommand As String
        Dim lstr_Filter As String

        Try
            lstr_Filter = ""
            If APTransactionID <> "" Then
                If Context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ' For JET, the ID goes through Guid.Parse, which normalises it to hyphenated
                    ' form and throws on a malformed value. The outer Catch logs that error, and
                    ' the grid is not rebound.
                    lstr_Filter = "AND AD.APTransactionID = {guid {" + Guid.Parse(APTransactionID).ToString("D") + "}}"
                Else
                    ' For other providers, the ID is quoted with braces and single quotes are
                    ' doubled.
                    lstr_Filter = "AND AD.APTransactionID = '{" + APTransactionID.Replace("'", "''") + "}'"
                End If
            End If

            ls_SelectCommand = "SELECT *,'Edit' AS Mode   "
            ls_SelectCommand += " FROM APTransactionDetails"
            If lb_SchemaOnly Then
                ' The always-false condition returns no rows but does return the table's columns,
                ' so the DataTable gets its full schema.
                ls_SelectCommand += " WHERE 1=2; "
            Else
                ' The filter is written with an "AD." alias. The alias is removed here because
                ' this query uses the bare table name.
                ls_SelectCommand += " WHERE 1=1 " & lstr_Filter.Replace("AD.", "")
                ' Only debit lines are kept: rows with no credit account that are not flagged as
                ' time-and-expense lines.
                ls_SelectCommand += "  AND CreditAccountID IS NULL AND (HasTE IS NULL OR HasTE =0) "
            End If



            da_TransactionDetails = New OleDb.OleDbDataAdapter(ls_SelectCommand, CType(Session("cnGlobal"), OleDbConnection))
            Dim acCB_APTransactionDetails As OleDb.OleDbCommandBuilder
            ' The command builder generates update, insert and delete commands for the adapter.
            ' OverwriteChanges makes those commands match on the primary key only, not on original
            ' column values.
            acCB_APTransactionDetails = New OleDb.OleDbCommandBuilder(da_TransactionDetails)
            acCB_APTransactionDetails.ConflictOption = ConflictOption.OverwriteChanges

            If ds_TransactionDetails.Tables("TransactionDetails") IsNot Nothing Then
                ' Rows are cleared first so Fill does not merge with rows left from an earlier
                ' call on the same dataset.
                ds_TransactionDetails.Tables("TransactionDetails").Rows.Clear()
            End If
            da_TransactionDetails.Fill(ds_TransactionDetails, "TransactionDetails")
            'TWIN-6631-DebitAmount is cleared for time and expense lines
            For Each dr_TransactionDetails As DataRow In ds_TransactionDetails.Tables("TransactionDetails").Rows
                ' A null HasTE is set to 0, so the numeric comparison on the next line does not
                ' meet DBNull.
                If dr_TransactionDetails("HasTE") Is DBNull.Value Then
                    dr_TransactionDetails("HasTE") = 0
                End If
                If dr_TransactionDetails("HasTE") = -1 Then
                    dr_TransactionDetails("DebitAmount") = 0
                End If
            Next
            If ds_TransactionDetails.Tables("TransactionDetails").Rows.Count > 0 Then
                ' When saved account lines exist, the page is flagged as holding account lines
                ' only.
                hdnAccountsOnly.Value = True
            End If


            ' An empty result, or a schema-only call, gets one blank row in "Add" mode with a
            ' fresh GUID key. This gives the grid a row to edit. The loop from 0 To 0 runs exactly
            ' once.
            If lb_SchemaOnly Or ds_TransactionDetails.Tables("TransactionDetails").Rows.Count = 0 Then
                Dim dr_APTransactionDetailsRow As DataRow
                For li_RowCount As Integer = 0 To 0
                    dr_APTransactionDetailsRow = ds_TransactionDetails.Tables("TransactionDetails").NewRow()
                    dr_APTransactionDetailsRow("APTransDetailID") = Guid.NewGuid()
                    dr_APTransactionDetailsRow("Mode") = "Add"
                    ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(dr_APTransactionDetailsRow)
                Next
            End If

            ' All rows, including the blank one, are marked Unchanged, so later change tracking
            ' starts from this state.
            ds_TransactionDetails.AcceptChanges()
            'assigning datatable to viewstate variable
            ViewState("fdt_AccountsSource") = ds_TransactionDetails.Tables("TransactionDetails")

            'calling binadGrid function 
            fp_BindGrid(ds_TransactionDetails.Tables("TransactionDetails"), gridAccountss, "")

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Funtion modified to filter out the account that has been selected to fix issue TWIN-500 on 03/28/2010.
    ''' </summary>
    ''' <param name="pAccountID">Passes the Id of bank amounts</param>
    ''' <param name="pGetBalance">hide Balance</param>
    ''' <remarks>To populate Bank Amounts</remarks>
    Public Sub fp_fillBankAccount(Optional ByVal pAccountID As String = "", Optional ByVal pAccountTypeID As Int32 = -1, Optional ByVal pGetBalance As Boolean = False, Optional ByVal filteroption As Integer = 0)
        ' Fills Session("BankAccounts"), or Session("ExpenseBankAccounts") when filteroption is 1,
        ' with active accounts labelled "ID . Name | Type", in the order set by
        ' gf_SetAccountOrderBy.
        Dim ls_Query As String
        ls_Query = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        ls_Query += "FROM AccountList "
        ls_Query += "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        ls_Query += " WHERE IsInActive=0"


        If filteroption = 0 Then
            ' Account type 10 is excluded in every case.
            ls_Query += " AND  AccountList.AccountTypeID<>10"

        Else
            ' Any filteroption other than 0 also excludes types 0 and 1 and the session's
            ' undeposited-funds account. Only filteroption 1 stores the result under the expense
            ' key.
            ls_Query = ls_Query + (" AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID" + "<>1 AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> " & Chr(39) & HttpContext.Current.Session("cUnDepositedFundAccount") & Chr(39))

        End If

        If pAccountID <> "" Then
            ' Passing an account ID removes that account from the list. Quotes are doubled to keep
            ' the literal intact.
            ls_Query = ls_Query + " AND AccountID <> '" + pAccountID.Replace("'", "''") + "'"
        End If

        If pAccountTypeID <> -1 Then
            ls_Query = ls_Query + " AND AccountList.AccountTypeID = " + CStr(pAccountTypeID)
            ' For type 12, the single account '12010' is also removed.
            If pAccountTypeID = 12 Then ' account Type 12 = fixed assets
                ls_Query += " AND AccountList.AccountID <> '12010'"
            End If
        End If

        ls_Query += " ORDER BY "
        ls_Query += gf_SetAccountOrderBy(False)
        ls_Query += ";"

        If filteroption = 1 Then
            Context.Session("ExpenseBankAccounts") = gf_GetDataTable2(Session("cnGlobal"), ls_Query, True)
        Else
            Context.Session("BankAccounts") = gf_GetDataTable2(Session("cnGlobal"), ls_Query, True)
        End If

    End Sub

    ''' <summary>
    ''' This function will execute the respective function of clicked button in gridAccounts gridview
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gridAccountss_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridAccountss.RowCommand
        ' The row index arrives as the command argument string and is passed straight to
        ' DeleteAccountRow.
        Dim objWCheck As New mdlAP.APWriteChecks
        ' Marks the page as working on account lines before any row change happens.
        hdnAccountsOnly.Value = "True"
        If e.CommandName = "DeleteRow" Then
            Dim lintRowIndex As String
            lintRowIndex = e.CommandArgument.ToString()
            DeleteAccountRow(lintRowIndex)
        ElseIf e.CommandName = "AddNewAccount" Then
            ' A new account row is added with True. The item grid is then rebuilt with
            ' AddNewItemRow(False), so both grids stay in step after the postback.
            AddNewAccountRow(True)
            AddNewItemRow(False)
        End If
    End Sub

    Private Sub gridAccountss_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridAccountss.RowDataBound

        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim lc_ClassNameLabel As Label = CType(e.Row.FindControl("lblClassName"), Label)
            Dim lc_AccountTextBox As TextBox = CType(e.Row.FindControl("txtAccountID"), TextBox)
            Dim lc_AccountImage As Image = CType(e.Row.FindControl("imgListAccountID"), Image)
            Dim lc_ClassDropDown As DropDownList = CType(e.Row.FindControl("ddClassAcct"), DropDownList)
            Dim lc_AccountHiddenField As HiddenField = CType(e.Row.FindControl("hdnAccountID"), HiddenField)

            Dim ls_ClassName As String
            ' GridView renders an empty cell as "&nbsp;". Removing it gives an empty class value
            ' instead.
            ls_ClassName = e.Row.Cells(6).Text.Replace("&nbsp;", "")

            ' The row's own textbox and hidden-field client IDs are passed, so the lookup writes
            ' its result into this row and no other.
            lc_AccountTextBox.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccounts','false','','" & lc_AccountTextBox.ClientID & "','" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',true,'',true);") 'BankAccounts
            lc_AccountTextBox.Attributes.Add("autocomplete", "off")
            ' ValidateTransaction receives the row index, so validation knows which grid row was
            ' left.
            lc_AccountTextBox.Attributes.Add("onblur", "javascript:ValidateTransaction(this," & CStr(e.Row.RowIndex) & ",true);hideListboxs('lstMatch','txtAccountID');")
            ' The paying account ID is sent with the full-list request, escaped, so the list can
            ' take that account into account.
            lc_AccountImage.Attributes.Add("onclick", "javascript:SwapListMatch(this);GetFullList('WC=" + Uri.EscapeDataString(hdnPayAcctID.Value) + "&txtBx=WriteCheckBankAccountAP&ReqObj=0&reqtextbxName=txtAccountID&flts=false','divFullList','" & lc_AccountTextBox.ClientID & "',false,'" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',false,true);")
            If lc_AccountTextBox.Text <> "" Then
                ' The part before the first "." is taken as the account ID. Its type result "1"
                ' sets the column header to Project, "0" to Vendor, and anything else clears it.
                ' hdnHeaderText is shared by the whole page, so the last bound row with an account
                ' sets it.
                Dim lstr_Type As String = fp_PutAccountLineDetails(lc_AccountTextBox.Text.Split("."c)(0), String.Empty, False, "", True)
                If lstr_Type = "1" Then
                    hdnHeaderText.Value = "Project"
                ElseIf lstr_Type = "0" Then
                    hdnHeaderText.Value = "Vendor"
                Else
                    hdnHeaderText.Value = ""
                End If
                ' The raw account text is kept in the hidden field before the textbox is changed
                ' to a display name. This way the ID is still there on postback.
                lc_AccountHiddenField.Value = lc_AccountTextBox.Text
                lc_AccountTextBox.Text = mdlAP.GetAccountDisplayName(lc_AccountTextBox.Text.Trim, False)
            End If
            'Items DropDown Populate
            lc_ClassDropDown.DataTextField = "ClassName"
            lc_ClassDropDown.DataValueField = "ClassID"
            lc_ClassDropDown.DataSource = ViewState("ClassIDTable")
            lc_ClassDropDown.DataBind()
            ' SelectedValue must match a ClassID in ViewState("ClassIDTable"), because the list
            ' rejects values it does not contain.
            lc_ClassDropDown.SelectedValue = ls_ClassName


            ' The Name box in each row gets its own autocomplete wiring, keyed by that row's
            ' client ID.
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','Name','false','','" & CType(e.Row.FindControl("txtName"), TextBox).ClientID & "');")
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("autocomplete", "off")
            CType(e.Row.FindControl("txtName"), TextBox).Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & CType(e.Row.FindControl("txtName"), TextBox).ClientID & "');")


        End If
    End Sub

#End Region


    ''' <summary>
    ''' This mirrors the account grid handler. It marks item mode, deletes by the row index in the
    ''' command argument, and adds a new item row with True while rebuilding the account grid with
    ''' False.
    ''' </summary>
    Private Sub gridItems_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridItems.RowCommand
        Dim objWCheck As New mdlAP.APWriteChecks
        hdnAccountsOnly.Value = "False"
        If e.CommandName = "DeleteRow" Then
            Dim lintRowIndex As String
            lintRowIndex = e.CommandArgument.ToString()
            DeleteItemRow(lintRowIndex)
        ElseIf e.CommandName = "AddNewItem" Then
            AddNewItemRow(True)
            AddNewAccountRow(False)
        End If
    End Sub
End Class
