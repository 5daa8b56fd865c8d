Imports System.Data.OleDb
Imports BQTimeLock2017Netx64.DBDateFormat
Imports System.Data

''' <summary>
''' Runs the page where users enter and edit vendor bill credits: a header row in
''' APTransactionTable, split detail lines in APTransactionDetails, and a journal parent detail row
''' for the payable account. On the first request the form is reset to a blank credit, or, with
''' pRegister=true, loaded from an existing one through GetPrevCreditDetails. The detail grid's rows
''' travel between postbacks in ViewState("fdt_AccountsSource"), and AddNewAccountRow copies the
''' posted grid values back into that table before any save, delete, sort or row command uses it.
''' fp_Save and fp_Delete run a reconciliation check that may ask the user to confirm; the answer
''' comes back through hdnReconciledEntry, and Page_Load then calls the same method again. Vendor,
''' project and account lookup tables are stored in Session under the same keys the client
''' autocomplete scripts pass. The previous-credits tab lists every bill credit, and ViewState keeps
''' its paging and sorting.
''' </summary>
Public Class EnterCredits
    Inherits BasePage
    ''' <summary>
    ''' Holds the "ApTransaction" and "ApTransactionDetail" tables filled by GetPrevCreditDetails.
    ''' As an instance field it is rebuilt empty on every request, so it has rows only during a
    ''' request that calls that method; the grid data that outlives a postback is kept in ViewState
    ''' instead.
    ''' </summary>
    Dim dsAccountPayable As New DataSet()
    ''' <summary>
    ''' Both adapters are rebuilt on each GetPrevCreditDetails call for that call's header or detail
    ''' query, with a command builder attached.
    ''' </summary>
    Dim daApTransactionDetail As OleDbDataAdapter
    Dim daAPTransaction As OleDbDataAdapter
    ''' <summary>
    ''' Running sum written to a grid footer; each RowDataBound adds one row's amount to it. fp_New,
    ''' AddNewAccountRow and DeleteAccountRow set it to 0 before rebinding so the footer counts only
    ''' the rows of that bind.
    ''' </summary>
    Dim fdbl_total As Double = 0
    ''' <summary>
    ''' Key of the credit being built, kept in ViewState so it survives postbacks. fp_New gives it a
    ''' fresh GUID; fp_Save uses it as the new header's ID and as every detail row's
    ''' APTransactionID, and fp_Delete deletes by it.
    ''' </summary>
    Private Property APTransactionGuid As Guid
        Get
            ' Before the first assignment the ViewState slot is Nothing, so Guid.Empty is returned
            ' rather than casting Nothing to Guid.
            If ViewState("APTransactionGuid") Is Nothing Then Return Guid.Empty
            Return DirectCast(ViewState("APTransactionGuid"), Guid)
        End Get
        Set(ByVal value As Guid)
            ViewState("APTransactionGuid") = value
        End Set
    End Property

    ''' <summary>
    ''' The user's answer to the reconciliation confirmation. UseDefault means no answer was posted;
    ''' Page_Load sets False for a confirmed answer and True for any other non-empty answer. fp_Save
    ''' and fp_Delete pass it to gf_CheckAndUpdateSplitEntryRenconciliation and then compare it with
    ''' True and False.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A session ID that differs from the one stored at login is treated as a new login: the
        ' timeout message is written and Response.End stops the request, so no handler below runs.
        If Session("ID") <> Session.SessionID Then 'New Login
            MaintainScrollPositionOnPostBack = False
            Call gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Checked on every request, postbacks included, before any event handler runs.
        If Session("MainSecurity_EnterCredits") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        gp_AddGlobalClientVar(Me.Page)
        ' Copied to a hidden field on every request so client script can read the closing date.
        hdnClosingDate.Value = Session("gs_ClosingDate").ToString()
        ' Only the first request fills the row-count dropdown, computes the permission flags and
        ' resets the form. Later postbacks rely on the Session flags and ViewState state set here.
        If Not Page.IsPostBack Then
            gp_FillNumofGridRowsDropdown(ddRows)
            fp_SetVisibilityCssStyle(lnkOptions, False)
            fp_GetSecurity()
            fp_New()

            ' Starting at False makes the first sort click flip it to True, which sorts ascending.
            fp_toggle = False
            ' Gives client script a lower-case short date pattern with a two-digit year, e.g.
            ' "M/d/yyyy" becomes "m/d/yyyy" and then "m/d/yy".
            currentDateString.Value = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
            currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
            ' Per-user setting, "-1" when absent, telling client script how to show accounts.
            hdnAcctDisplayType.Value = gf_GetSettings(Context.Session("cnGlobal"), "DISPLAY_ACCOUNTBYNAME", "-1", True, Context.Session("gs_UserID").ToUpper, False)
            ' Opening from a register with pRegister=true loads the credit named by apTransID
            ' straight into edit mode. Without an ID the form stays a blank new credit. Either way
            ' the sub returns before the reconciliation handling below.
            If Request.QueryString("pRegister") IsNot Nothing AndAlso Request.QueryString("pRegister") = "true" Then
                If Request.QueryString("apTransID") IsNot Nothing AndAlso Request.QueryString("apTransID") <> "" Then
                    hdnAPTransactionID.Value = Request.QueryString("apTransID")
                End If
                If hdnAPTransactionID.Value = "" Then Exit Sub
                fp_Edit()
                ' Only explicit True or False changes the Save button; any other value leaves the
                ' style set by fp_Edit.
                If Session("AllowUpdate_EnterCredits") = True Then
                    fp_SetVisibilityCssStyle(lnkSave, True, True)
                ElseIf Session("AllowUpdate_EnterCredits") = False Then
                    fp_SetVisibilityCssStyle(lnkSave, False)
                End If
                Exit Sub
            End If
        End If
        ' Resumes a save or delete that paused for reconciliation confirmation. "1" means
        ' confirmed: bCancel becomes False, bMsgShown is raised, and hdnReconcileMode (set just
        ' before the prompt) picks fp_Save or fp_Delete to run again. Any other non-empty answer
        ' sets bCancel True, so a save or delete later in this request stops at its reconciliation
        ' step.
        If Request("hdnReconciledEntry") IsNot Nothing AndAlso Request("hdnReconciledEntry") <> "" Then
            If Request("hdnReconciledEntry") = "1" Then
                bCancel = TriState.False
                HttpContext.Current.Session("bMsgShown") = True
                If hdnReconcileMode.Value = "Save" Then
                    Call fp_Save()
                ElseIf hdnReconcileMode.Value = "Delete" Then
                    Call fp_Delete()
                End If
            Else
                bCancel = TriState.True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets the page to a blank new credit. GetPrevCreditDetails(True) binds one empty detail
    ''' line from the table schema. hdnMode must be "New" before lnkViewExpensesTab_Click runs,
    ''' because that handler picks the button set from it.
    ''' </summary>
    Private Sub fp_New()
        ' The schema-only load never touches hdnMode, so fp_New must set it itself.
        GetPrevCreditDetails(True)
        ' Refreshes the Session lookup tables that the client autocomplete reads.
        fp_FillList()
        hdnMode.Value = "New"
        txtAccountsPayable.Text = ""
        txtCreditAmount.Text = ""
        ' A Date assigned to Text is converted with the current culture's format.
        txtDate.Text = Date.Now.Date
        txtMemo.Text = ""
        txtReference.Text = ""
        txtVendorID.Text = ""
        hdnAPTransactionID.Value = ""
        hdnAccountsPayable.Value = ""
        fp_SetVisibilityCssStyle(lnkCancel, False)
        fp_SetVisibilityCssStyle(lnkSave, True, True)
        fp_SetVisibilityCssStyle(lnkDelete, False)
        fp_SetVisibilityCssStyle(lnkPrint, False)
        fp_SetVisibilityCssStyle(lnkJournal, False)
        fp_SetVisibilityCssStyle(lnkNewEC, False)
        lnkViewExpensesTab_Click(Nothing, Nothing)
        ' A fresh key per new credit, so a header saved earlier cannot be reused by the next
        ' credit entered on the same page.
        APTransactionGuid = Guid.NewGuid
        ' The credit amount cannot be typed. Because a read-only TextBox ignores its posted value,
        ' fp_Save reads the amount from Request.Form.
        txtCreditAmount.ReadOnly = True
        fdbl_total = 0
        ' Clears any "Save" or "Delete" mode left from a previous prompt so a stale answer cannot
        ' re-run it.
        hdnReconcileMode.Value = ""
        ' Without add permission the Save button shown above is hidden again; a later style call
        ' for the same control replaces the earlier values.
        If Session("AllowAddNew_EnterCredits") = False Then
            fp_SetVisibilityCssStyle(lnkSave, False)
        End If
    End Sub

    ''' <summary>Opens the credit in hdnAPTransactionID for editing, on the credit's tab.</summary>
    Private Sub fp_Edit()
        ' GetPrevCreditDetails sets hdnMode to "Edit" before the tab handler runs, so the
        ' edit-mode buttons (delete, print, journal, new) appear.
        GetPrevCreditDetails(False, hdnAPTransactionID.Value)
        lnkViewExpensesTab_Click(Nothing, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Shows the entry panel and chooses buttons from hdnMode. "New" shows only Save, and only with
    ''' add permission. Any other mode shows Delete, Print, Journal and New, plus Save when update
    ''' is allowed.
    ''' </summary>
    Private Sub lnkViewExpensesTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkViewExpensesTab.Click
        fp_SetVisibilityCssStyle(divPrevCredits, False)
        fp_SetVisibilityCssStyle(divEnterCredits, True)
        fp_SetVisibilityCssStyle(lnkOptions, False)
        fp_SetVisibilityCssStyle(lnkCancel, False)

        hdnCurrentTab.Value = "lnkViewExpensesTab"
        If hdnMode.Value = "New" Then
            fp_SetVisibilityCssStyle(lnkDelete, False)
            fp_SetVisibilityCssStyle(lnkPrint, False)
            fp_SetVisibilityCssStyle(lnkJournal, False)
            fp_SetVisibilityCssStyle(lnkNewEC, False)
            If Session("AllowAddNew_EnterCredits") = False Then
                fp_SetVisibilityCssStyle(lnkSave, False) 'no permission to add, no need to save
            Else
                fp_SetVisibilityCssStyle(lnkSave, True, True)
            End If
        Else
            fp_SetVisibilityCssStyle(lnkDelete, True, True)
            fp_SetVisibilityCssStyle(lnkPrint, True, True)
            fp_SetVisibilityCssStyle(lnkJournal, True, True)
            fp_SetVisibilityCssStyle(lnkNewEC, True, True)
            If Session("AllowUpdate_EnterCredits") = True Then
                fp_SetVisibilityCssStyle(lnkSave, True, True)
            ElseIf Session("AllowUpdate_EnterCredits") = False Then
                fp_SetVisibilityCssStyle(lnkSave, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets both the CSS display and visibility properties. pButton picks inline-block so links
    ''' stay in a row, or block for panels. pObjControl is late-bound, so any control with a Style
    ''' collection works; Nothing is ignored.
    ''' </summary>
    Sub fp_SetVisibilityCssStyle(ByVal pObjControl As Object, ByVal pDisplay As Boolean, Optional ByVal pButton As Boolean = False)
        If Not pObjControl Is Nothing Then
            If pDisplay = True Then
                If pButton = True Then
                    pObjControl.Style.Add("display", "inline-block")
                Else
                    pObjControl.Style.Add("display", "block")
                End If
                pObjControl.Style.Add("visibility", "visible")
            Else
                pObjControl.Style.Add("display", "none")
                pObjControl.Style.Add("visibility", "hidden")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Switches to the list of previous credits. It re-queries and rebinds that grid, shows the
    ''' options menu, New and Cancel, and hides the buttons that act on a single open credit, Save
    ''' included.
    ''' </summary>
    Private Sub lnkViewPreviousTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkViewPreviousTab.Click
        fp_SetVisibilityCssStyle(divPrevCredits, True)
        fp_SetVisibilityCssStyle(divEnterCredits, False)
        hdnCurrentTab.Value = "lnkViewPreviousTab"
        fp_SetVisibilityCssStyle(lnkOptions, True, True)
        fp_BindPreviosCRGrid()
        fp_SetVisibilityCssStyle(lnkNewEC, True, True)
        fp_SetVisibilityCssStyle(lnkCancel, True, True)
        fp_SetVisibilityCssStyle(lnkDelete, False)
        fp_SetVisibilityCssStyle(lnkPrint, False)
        fp_SetVisibilityCssStyle(lnkJournal, False)
        fp_SetVisibilityCssStyle(lnkSave, False)
    End Sub
    ''' <summary>
    ''' PreRender runs after the event handlers, so fp_SetSecurity's hiding of New and Delete
    ''' overrides whatever the handlers made visible. The client handlers are then attached to the
    ''' fixed controls.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        fp_SetSecurity()
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Enter_Credits.htm','false');return false;")
        lnkViewExpensesTab.Attributes.Add("onclick", "Javascript:__doPostBack('lnkViewExpensesTab','')")
        lnkViewPreviousTab.Attributes.Add("onclick", "Javascript:__doPostBack('lnkViewPreviousTab','')")
        lnkOptions.Attributes.Add("onclick", "Javascript:return false;")
        ' Typing a '[' clears the box. 'VendorBillsEC' is the Session key fp_FillList fills, and
        ' the lookup page reads it.
        txtVendorID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','VendorBillsEC',true,'','txtVendorID');")
        txtVendorID.Attributes.Add("autocomplete", "off")
        txtVendorID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtVendorID');")
        imgListVendorID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=2&reqtextbxName=txtVendorID&EmpMNGR=True&status=1&CRul=False&flts=false&pFromVB=1','divFullList','txtVendorID',true);")

        ' 'AccountsPayable_EC' matches the Session key from fp_FillList. The chosen account's ID
        ' goes into hdnAccountsPayable, which fp_Save uses as the payable account.
        txtAccountsPayable.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','AccountsPayable_EC',false,'','txtAccountsPayable','hdnAccountsPayable',0,true,'',true);")
        txtAccountsPayable.Attributes.Add("autocomplete", "off")
        txtAccountsPayable.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtAccountsPayable');")
        imgListAccountsPayable.Attributes.Add("onclick", "JavaScript:GetFullList('isAccountsPayable=true&isOtherAccounts=false&txtBx=BankAccountEnterCredits&ReqObj=2&reqtextbxName=txtAccountsPayable','divFullList','txtAccountsPayable',false,'hdnAccountsPayable',0,false,true);return false;")
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. A'B becomes
    ''' A''B. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function fp_SqlEscape(ByVal pValue As String) As String
        If pValue Is Nothing Then Return pValue
        Return pValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the lookup tables that autocomplete reads from Session: vendors, projects for the
    ''' current vendor, payable accounts, and other accounts.
    ''' </summary>
    Private Sub fp_FillList()
        Dim dt As DataTable = Nothing
        Dim Sql As String = ""

        ' Builds the vendor rows as one ID string joined with " |. ". With SQL Server, + gives
        ' NULL if any part is NULL, so each optional field is wrapped in coalesce. The other
        ' branch uses the Access & operator, which treats Null as empty text.
        Select Case UCase(Session("gs_DataProvider"))
            Case "SQL"
                Sql = "SELECT EmployeeID + ' |. ' + coalesce(EmpLName,'') + ' |. '  + coalesce(EmpFName,'') + ' |. ' + coalesce(EmpMI,'') + ' |. ' +  coalesce(EmpTitle,'') + ' |. ' + coalesce(EmpCompany,'')  as ID"
            Case Else
                Sql = "SELECT EmployeeID & "" |. "" & EmpLName & "" |. ""  & EmpFName & "" |. "" & EmpMI & "" |. "" &  EmpTitle  & "" |. "" &  EmpCompany as ID"
        End Select
        ' Vendors are Employee rows with IsSub = -1 whose Status is empty or 'Active'.
        Sql += " FROM Employee WHERE ( IsSub = -1 AND (Status IS NULL OR Status='Active')) "
        Sql += " ORDER BY EmployeeID;"

        dt = gf_GetDataTable(Context.Session("cnGlobal"), Sql, 1, 10, Context.Session("MaximumRecords"), True)
        Session("VendorBillsEC") = dt
        fp_fillProject()
        ' The payable list holds only accounts of type 'Accounts Payable'. The other list holds
        ' the rest, minus the undeposited funds account and cARAccount.
        Session("AccountsPayable_EC") = fp_fillAccountsCombo(True, "", "", , )
        Session("Accounts_EC") = fp_fillAccountsCombo(False, HttpContext.Current.Session("cUnDepositedFundAccount"), cARAccount, , )
    End Sub

    ''' <summary>
    ''' Reloads Session("ProjectsEC"), the project lookup for the grid's project boxes, for the
    ''' vendor now typed. On error the exception is logged and the previous list stays in Session.
    ''' </summary>
    Private Sub fp_fillProject()
        Try
            Dim sql As String = ""
            Dim dt As DataTable
            ' An empty vendor still runs the query; the vendor-specific part then matches only
            ' controls whose ControlID is empty text.
            sql = VendorProjectsSQL(txtVendorID.Text)
            dt = gf_GetDataTable2(Context.Session("cnGlobal"), sql, True)
            Session("ProjectsEC") = dt
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' The active projects open to vendor pVendorID: those whose control lists
    ''' the vendor or lists no vendor, and those with project control off.
    ''' </summary>
    Friend Shared Function VendorProjectsSQL(ByVal pVendorID As String) As String
        ' The result is built from three parts. First come projects with a type-1 control row for
        ' this vendor. Then UNION ALL projects with no type-1 control rows at all; these two are
        ' wrapped as derived table myProj. Last, UNION ALL projects with ProjectControlOff = -1,
        ' and the whole union is sorted by ID. Example: P1 controlled for this vendor, P2 with no
        ' controls and P3 with control off all appear. A project controlled only for another
        ' vendor does not appear.
        Dim sql As String = ""
        Dim projectCombo As String = ""
        Dim controlCombo As String = ""
        controlCombo = "Select ID FROM "
        controlCombo += "(SELECT Project.ProjectID + ' |. ' + Project.ProjectName AS ID FROM Project "
        ' The IS NOT NULL test on the joined key turns this LEFT JOIN into an inner join.
        controlCombo += " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID  WHERE (ProjectStatus = 'Active') AND ProjectControlOff = 0 "
        controlCombo += " AND (ProjectControl.ProjectID IS NOT NULL) AND (ProjectControl.ControlType=1) "
        controlCombo += " AND (ProjectControl.ControlID='" + fp_SqlEscape(pVendorID) + "') " '-1 for unchecked(off) control
        controlCombo += " UNION ALL "


        ' The second branch keeps projects whose left join to type-1 controls found no row.
        controlCombo += " SELECT Project.ProjectID + ' |. ' + Project.ProjectName AS ID "
        controlCombo += " FROM Project  LEFT JOIN (SELECT ProjectControl.ProjectID"
        controlCombo += " FROM ProjectControl  WHERE ControlType=1) dProjectControl ON Project.ProjectID = dProjectControl.ProjectID "
        controlCombo += " WHERE (ProjectStatus = 'Active') AND  (((dProjectControl.ProjectID) Is  Null)) AND ProjectControlOff = 0 "
        controlCombo += ")"
        projectCombo = " UNION ALL SELECT Project.ProjectID + ' |. ' + Project.ProjectName AS ID "
        projectCombo += " FROM Project WHERE (ProjectStatus = 'Active') AND ProjectControlOff = -1 "
        ' The alias is added after projectCombo is built but before concatenation, so the text
        ' reads "Select ID FROM (...) as myProj UNION ALL SELECT ... ORDER BY ID".
        controlCombo += " as myProj  "
        sql = controlCombo & projectCombo & " ORDER BY ID"
        Return sql
    End Function
    Function fp_fillAccountsCombo(Optional ByVal pAccountsPayable As Boolean = False, Optional ByVal pUnDepositedFundAccount As String = "", Optional ByVal pARAccount As String = "", Optional ByVal pAccountTypeID As Integer = -1, Optional ByRef pAccountID As String = "", Optional lb_ExpPriorty As Boolean = False, Optional lb_IncomePriority As Boolean = False)
        ' Runs the SQL from AccountsComboSQL on the session connection and returns the resulting
        ' table for storage in Session.
        Dim sql As String = AccountsComboSQL(pAccountsPayable, pUnDepositedFundAccount, pARAccount, pAccountTypeID, pAccountID, lb_ExpPriorty)
        Dim dt As DataTable = gf_GetDataTable2(Context.Session("cnGlobal"), sql, True)
        Return dt

    End Function

    ''' <summary>
    ''' The active accounts but type 10, without the accounts given: the
    ''' accounts payable accounts with pAccountsPayable, else the others.
    ''' </summary>
    Friend Shared Function AccountsComboSQL(ByVal pAccountsPayable As Boolean, ByVal pUnDepositedFundAccount As String, ByVal pARAccount As String, ByVal pAccountTypeID As Integer, ByVal pAccountID As String, ByVal lb_ExpPriorty As Boolean) As String
        ' Each row is one ID string "AccountID . AccountName | AccountTypeName", e.g. "2000 .
        ' Payables | Accounts Payable". fp_Save later takes the text before the first "." and
        ' trims it, giving "2000".
        Dim sql As String
        If pUnDepositedFundAccount <> "" And pARAccount <> "" Then
            sql = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        Else
            sql = "SELECT AccountID + ' . ' + AccountName + ' | ' + AccountTypeName AS ID "
        End If
        sql = sql & "FROM AccountList "
        sql = sql & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        sql = sql & " WHERE IsInActive=0"
        sql = sql & " AND  AccountList.AccountTypeID<>10"

        ' Each non-empty exclusion argument adds one "AccountID <> '...'" condition; an empty
        ' string adds none.
        If pAccountID <> "" Then
            sql = sql & " AND AccountID <> '" & fp_SqlEscape(pAccountID) & "'"
        End If
        ' -1 means any account type; another value limits the list to that type.
        If pAccountTypeID <> -1 Then
            sql = sql & " AND AccountList.AccountTypeID = " & pAccountTypeID
            If pAccountTypeID = 12 Then
                sql = sql & " AND AccountList.AccountID <> '12010'"
            End If
        End If
        If pUnDepositedFundAccount <> "" Then
            sql = sql & " AND AccountID <> '" & fp_SqlEscape(pUnDepositedFundAccount) & "'"
        End If
        If pARAccount <> "" Then
            sql = sql & " AND AccountID <> '" & fp_SqlEscape(pARAccount) & "'"
        End If
        ' Splits the chart into payable accounts and all others by the type name.
        If pAccountsPayable Then
            sql = sql & " AND AccountTypeList.AccountTypeName = 'Accounts Payable'"
        Else
            sql = sql & " AND AccountTypeList.AccountTypeName <> 'Accounts Payable'"
        End If

        sql += " ORDER BY "
        ' The sort order comes from gf_SetAccountOrderBy with lb_ExpPriorty.
        sql += gf_SetAccountOrderBy(lb_ExpPriorty) '(mdlGProc.vb)

        sql += ";"
        Return sql
    End Function
    ''' <summary>
    ''' Loads the header row and then the detail rows. With lb_SchemaOnly, "WHERE 1=2" returns no
    ''' rows but full column schemas, so a blank detail line can be built with every column present.
    ''' </summary>
    Public Sub GetPrevCreditDetails(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")
        Dim Sql As String = ""
        Dim OleDbAp As OleDbCommandBuilder
        Dim OleDbCrdR As OleDbCommandBuilder
        Dim AP_Trans_Det_Rows() As DataRow
        Dim l_datetime As DateTime

        Sql = ""
        Sql = "SELECT *  FROM APTransactionTable"

        If lb_SchemaOnly Then
            Sql = Sql & " WHERE 1=2; "
        Else
            Sql = Sql & " WHERE APTransactionTable.APTransactionID ="
            ' The GUID literal differs by provider. For ID X, SQL Server gets '{X}' and the other
            ' providers get {guid {X}}.
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    Sql = Sql & "'{" & fp_SqlEscape(APTransactionID) & "}'; "
                Case Else
                    Sql = Sql & "{guid {" & fp_SqlEscape(APTransactionID) & "}}; "
            End Select
        End If

        daAPTransaction = New OleDbDataAdapter(Sql, CType(Session("cnGlobal"), OleDbConnection))
        OleDbAp = New OleDbCommandBuilder(daAPTransaction)
        ' With OverwriteChanges the builder's update and delete commands match rows on the key
        ' alone.
        OleDbAp.ConflictOption = ConflictOption.OverwriteChanges
        ' Fill adds to an existing table, so the old rows are cleared first; otherwise rows from
        ' an earlier load in the same request would mix in.
        If Not dsAccountPayable.Tables("ApTransaction") Is Nothing Then
            dsAccountPayable.Tables("ApTransaction").Clear()
        End If

        daAPTransaction.Fill(dsAccountPayable, "ApTransaction")
        ' New header rows default to the current time.
        dsAccountPayable.Tables("ApTransaction").Columns("TransactionDate").DefaultValue = DateTime.Now

        If Not lb_SchemaOnly Then

            ' Any load by ID switches to edit mode, even when no header row is found; in that case
            ' the form fields keep their old values.
            hdnMode.Value = "Edit"

            If dsAccountPayable.Tables("ApTransaction").Rows.Count > 0 Then
                txtVendorID.Text = dsAccountPayable.Tables("ApTransaction").Rows(0)("PayeeID").ToString()
                txtReference.Text = dsAccountPayable.Tables("ApTransaction").Rows(0)("Ref").ToString()
                l_datetime = dsAccountPayable.Tables("ApTransaction").Rows(0)("TransactionDate")
                txtDate.Text = l_datetime.ToShortDateString()
                txtCreditAmount.Text = dsAccountPayable.Tables("ApTransaction").Rows(0)("TransactionAmount").ToString()
                ' When ParentAccountID holds "2000.x", the hidden field gets "2000" and the box
                ' shows that account's display name.
                txtAccountsPayable.Text = dsAccountPayable.Tables("ApTransaction").Rows(0)("ParentAccountID").ToString()
                If txtAccountsPayable.Text <> "" Then
                    hdnAccountsPayable.Value = txtAccountsPayable.Text.Split(".")(0)
                    txtAccountsPayable.Text = mdlAP.GetAccountDisplayName(txtAccountsPayable.Text.Split(".")(0), False)
                End If
                txtMemo.Text = dsAccountPayable.Tables("ApTransaction").Rows(0)("TransactionMemo").ToString()
            End If
        End If

        ' The constant Mode column marks every loaded detail row "Edit". fp_Save updates "Edit"
        ' rows and inserts "Add" rows.
        Sql = "SELECT *,'Edit' AS Mode  FROM APTransactionDetails"
        If lb_SchemaOnly Then
            Sql += " WHERE 1=2 ;"
        Else
            Sql = Sql & " WHERE APTransactionDetails.APTransactionID ="
            Select Case UCase(Session("gs_DataProvider"))
                Case "SQL"
                    Sql = Sql & "'{" & fp_SqlEscape(APTransactionID) & "}'; "
                Case Else
                    Sql = Sql & "{guid {" & fp_SqlEscape(APTransactionID) & "}}; "
            End Select
        End If


        daApTransactionDetail = New OleDbDataAdapter(Sql, CType(Session("cnGlobal"), OleDbConnection))
        OleDbCrdR = New OleDbCommandBuilder(daApTransactionDetail)
        OleDbCrdR.ConflictOption = ConflictOption.OverwriteChanges
        If Not dsAccountPayable.Tables("ApTransactionDetail") Is Nothing Then
            dsAccountPayable.Tables("ApTransactionDetail").Clear()
        End If

        daApTransactionDetail.Fill(dsAccountPayable, "ApTransactionDetail")
        ' A custom project label renames column 3, e.g. "Job" becomes "Job ID".
        If Session("gs_Project_CusLabels_0") & "" <> "" Then
            gridAccounts.Columns.Item(3).HeaderText = Session("gs_Project_CusLabels_0") + " ID"
        End If

        ' A new credit, or a credit with no detail rows, gets exactly one blank line (the loop
        ' runs once). It has a new APTransDetailID and Mode "Add", so it is inserted if saved with
        ' an amount.
        If lb_SchemaOnly Or dsAccountPayable.Tables("ApTransactionDetail").Rows.Count = 0 Then
            For liCtr As Integer = 0 To 0
                Dim newRow As DataRow
                newRow = dsAccountPayable.Tables("ApTransactionDetail").NewRow()
                newRow("APTransDetailID") = Guid.NewGuid()
                newRow("Mode") = "Add"
                dsAccountPayable.Tables("ApTransactionDetail").Rows.Add(newRow)
            Next

            ' AcceptChanges marks the rows unchanged before the table is stored in ViewState as
            ' the grid source.
            dsAccountPayable.AcceptChanges()
            ViewState("fdt_AccountsSource") = dsAccountPayable.Tables("ApTransactionDetail")
            gridAccounts.DataSource = dsAccountPayable.Tables("ApTransactionDetail")
            gridAccounts.DataBind()
        Else
            ' The journal parent rows that fp_Save writes for the payable side are filtered out,
            ' so only split lines show. CopyToDataTable gives a separate table with the same
            ' columns, Mode included.
            AP_Trans_Det_Rows = dsAccountPayable.Tables("ApTransactionDetail").Select("TransactionType<>" & TransactionType.JRNL_PARENT_ENTRY)
            If AP_Trans_Det_Rows.Count > 0 Then
                Dim dt As DataTable
                dt = AP_Trans_Det_Rows.CopyToDataTable
                ViewState("fdt_AccountsSource") = dt
                gridAccounts.DataSource = dt
                gridAccounts.DataBind()
            Else
                ViewState("fdt_AccountsSource") = Nothing
                AddNewAccountRow(True)
            End If

        End If
    End Sub
    ''' <summary>
    ''' "AddNewAccount" keeps the posted values and appends a blank line. "DeleteRow" first stores
    ''' the posted values so edits in other lines survive, then removes the line whose
    ''' APTransDetailID GUID text is the command argument.
    ''' </summary>
    Private Sub gridAccounts_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridAccounts.RowCommand
        If e.CommandName = "AddNewAccount" Then
            AddNewAccountRow(True)
        ElseIf e.CommandName = "DeleteRow" Then
            AddNewAccountRow(AddNewRecord:=False)
            Dim apTrnsactId As String = e.CommandArgument.ToString()
            DeleteAccountRow(apTrnsactId)
        End If
    End Sub
    ''' <summary>
    ''' For each data row, the account and project autocompletes are wired with that row's client
    ''' IDs, the account box shows the display name of its hidden ID, and the amount is added to the
    ''' total. The header hides the delete column when needed, and the footer shows the total after
    ''' all rows are bound.
    ''' </summary>
    Private Sub gridAccounts_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridAccounts.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim txtAccountID, txtProjectID As TextBox
            Dim imgListAccountID, imgListProjectID As Image
            txtAccountID = CType(e.Row.FindControl("txtAccountID"), TextBox)
            imgListAccountID = CType(e.Row.FindControl("imgListAccountID"), Image)
            txtProjectID = CType(e.Row.FindControl("txtProjectID"), TextBox)
            imgListProjectID = CType(e.Row.FindControl("imgListProjectID"), Image)
            txtAccountID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','Accounts_EC',false,'','" & _
            txtAccountID.ClientID & "','" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',true,'',true);")
            txtAccountID.Attributes.Add("autocomplete", "off")
            txtAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtAccountID');")
            ' The list opens with other accounts only and writes the chosen ID into that row's
            ' hidden field.
            imgListAccountID.Attributes.Add("onclick", "JavaScript:GetFullList('isAccountsPayable=false&isOtherAccounts=true&txtBx=BankAccountEnterCredits&ReqObj=2&reqtextbxName=txtAccountID','divFullList','" & txtAccountID.ClientID & "',false,'" & CType(e.Row.FindControl("hdnAccountID"), HiddenField).ClientID & "','0',false,true);return false;")

            ' The box shows the account's display name while the hidden field keeps the bare ID
            ' that AddNewAccountRow stores in CreditAccountID.
            If CType(e.Row.FindControl("hdnAccountID"), HiddenField).Value <> "" Then
                txtAccountID.Text = mdlAP.GetAccountDisplayName(CType(e.Row.FindControl("hdnAccountID"), HiddenField).Value, False)
            End If

            ' An empty amount counts as 0; other text is converted implicitly with the current
            ' culture. Example: amounts "10.50", "" and "4.50" give a footer of 15.00.
            fdbl_total = fdbl_total + If(DirectCast(e.Row.FindControl("txtAccountAmount"), TextBox).Text = "", 0, DirectCast(e.Row.FindControl("txtAccountAmount"), TextBox).Text)

            txtProjectID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','ProjectsEC',false,'','" & txtProjectID.ClientID & "');")
            txtProjectID.Attributes.Add("autocomplete", "off")
            txtProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProjectID');")
            ' The vendor text is JavaScript-string-encoded so quotes in it cannot end the script
            ' string early.
            imgListProjectID.Attributes.Add("onclick", "JavaScript:GetFullList('VendorID=" & HttpUtility.JavaScriptStringEncode(txtVendorID.Text.Trim()) & "&txtBx=ProjectsEnterCredits&ReqObj=2&reqtextbxName=txtProjectID','divFullList','" & txtProjectID.ClientID & "',false);return false;")
        ElseIf e.Row.RowType = DataControlRowType.Footer Then
            Dim lblgrdTActAmount As Label
            lblgrdTActAmount = CType(e.Row.FindControl("lblgrdTActAmount"), Label)
            lblgrdTActAmount.Text = FormatCurrency(fdbl_total, gs_DecimalPlaces)
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            If Session("AllowDelete_EnterCredits") = False Then
                ' Set while the header binds, so the delete column is hidden for every row of this
                ' bind.
                gridAccounts.Columns(4).Visible = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Loads every bill-credit header and caches it in ViewState("PreviousDetails") for paging and
    ''' sorting without a new query. When the current page would be past the end it moves back to 0.
    ''' Example: 25 rows at 10 per page gives Floor(24/10) = 2, so indexes 0 to 2 are valid and
    ''' index 3 resets to 0.
    ''' </summary>
    Private Sub fp_BindPreviosCRGrid()
        Dim dt As DataTable
        Dim sql As String = "SELECT * FROM APTransactionTable WHERE TransactionType=" & TransactionType.BillCredit & ";"
        dt = gf_GetDataTable2(Context.Session("cnGlobal"), sql, True)
        grdPrevCredits.VirtualItemCount = dt.Rows.Count
        ' The dropdown value is converted implicitly to the integer page size.
        grdPrevCredits.PageSize = ddRows.SelectedValue
        Dim TotalPages As Int16 = 0
        If dt.Rows.Count > 0 Then
            TotalPages = Math.Floor((dt.Rows.Count - 1) / grdPrevCredits.PageSize)
            If grdPrevCredits.PageIndex > TotalPages Then
                grdPrevCredits.PageIndex = 0
            End If
        End If

        ViewState("PreviousDetails") = dt
        ' A sort saved by grdPrevCredits_Sorting is applied again after each reload.
        If ViewState("SortExpression") IsNot Nothing Then
            Dim dvPreviousDetails As DataView = Nothing
            dvPreviousDetails = DirectCast(ViewState("PreviousDetails"), DataTable).DefaultView
            dvPreviousDetails.Sort = ViewState("SortExpression").ToString
            grdPrevCredits.DataSource = dvPreviousDetails
            grdPrevCredits.DataBind()
        Else
            ViewState("PreviousDetails") = dt
            grdPrevCredits.DataSource = dt
            grdPrevCredits.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Paging rebinds from the cached table with any saved sort; it does not query again.
    ''' </summary>
    Private Sub grdPrevCredits_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdPrevCredits.PageIndexChanging
        grdPrevCredits.PageIndex = e.NewPageIndex
        If ViewState("PreviousDetails") Is Nothing Then Exit Sub
        Dim dvPreviousDetails As DataView = Nothing
        dvPreviousDetails = DirectCast(ViewState("PreviousDetails"), DataTable).DefaultView
        If ViewState("SortExpression") IsNot Nothing Then
            dvPreviousDetails.Sort = ViewState("SortExpression").ToString
            grdPrevCredits.DataSource = dvPreviousDetails
            grdPrevCredits.DataBind()
        Else
            grdPrevCredits.DataSource = dvPreviousDetails
            grdPrevCredits.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' The command argument is the credit's APTransactionID. The credit is loaded into the entry
    ''' tab and Save follows the update permission.
    ''' </summary>
    Private Sub grdPrevCredits_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdPrevCredits.RowCommand
        If e.CommandName = "EditRow" Then
            hdnAPTransactionID.Value = e.CommandArgument.ToString
            fp_Edit()
            If Session("AllowUpdate_EnterCredits") = True Then
                fp_SetVisibilityCssStyle(lnkSave, True, True)
            ElseIf Session("AllowUpdate_EnterCredits") = False Then
                fp_SetVisibilityCssStyle(lnkSave, False)
            End If
        End If

    End Sub

    Private Sub grdPrevCredits_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdPrevCredits.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.Header
            Case DataControlRowType.DataRow
                ' The raw label text is added before it is reformatted, so the footer sums the
                ' unrounded amounts.
                fdbl_total = fdbl_total + CType(e.Row.FindControl("lblgrdAmount"), System.Web.UI.WebControls.Label).Text
                ' Rounds with DecimalPlacesForAmounts, away from zero, before currency formatting;
                ' e.g. with 2 places, 10.125 shows as 10.13.
                CType(e.Row.FindControl("lblgrdAmount"), System.Web.UI.WebControls.Label).Text = FormatCurrency(Decimal.Round(CDec(CType(e.Row.FindControl("lblgrdAmount"), System.Web.UI.WebControls.Label).Text), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero), gs_DecimalPlaces)

            Case DataControlRowType.Footer
                Dim Total As Label
                Total = CType(e.Row.FindControl("lblgrdTAmount"), Label)
                Total.Text = FormatCurrency(fdbl_total, gs_DecimalPlaces)
        End Select
    End Sub


    Private Sub lnkNewEC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNewEC.Click
        fp_New()
    End Sub

    Private Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        ' Returns to the entry tab without reloading, so unsaved edits are kept.
        lnkViewExpensesTab_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Prints the journal report for the open credit. The criteria selects TransactionDetail rows
    ''' whose AcTransactionID is the braced ID, e.g. '{X}' for ID X. Without a loaded ID nothing is
    ''' printed. Errors are logged.
    ''' </summary>
    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click
        Try
            Dim lsCriteria As String
            Dim arrParams(1) As String
            Dim arrValues(1) As String
            Dim lsErrMsg As String = ""
            Dim lsReportName As String

            lsReportName = "\Accounts Payable\Journal.rpl"
            lsReportName = Session("ReportsPath") + lsReportName
            lsCriteria = ""

            If hdnAPTransactionID.Value = "" Then Exit Sub
            lsCriteria = " {TransactionDetail.AcTransactionID}='{" & fp_SqlEscape(hdnAPTransactionID.Value) & "}'"
            gp_PrintReport("PV", lsReportName, lsCriteria, 2, arrParams, arrValues, "", False, "", False, Nothing, False, False, "", "", "")
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_Save()
    End Sub
    ''' <summary>
    ''' Saves the form. "New" mode inserts the header, the non-zero lines and a journal parent row,
    ''' then resets the form. "Edit" mode deletes removed lines, updates the header, inserts or
    ''' updates lines, updates the parent row and reloads. Both modes pause at the reconciliation
    ''' step when it needs confirmation.
    ''' </summary>
    Private Sub fp_Save()
        Dim APTransactionDetails As APTransactionDetails
        Dim APTransaction As APTransaction
        Dim acntDT As DataTable
        Dim accountId As String = ""
        Dim tempTransDate As String = ""
        ' The read-only amount box ignores posted values on its own, so the client-filled total is
        ' read from the raw form data.
        txtCreditAmount.Text = Request.Form(txtCreditAmount.UniqueID)
        acntDT = New DataTable

        Try
            ' The connection is closed if open and then reopened so the ReadCommitted transaction
            ' starts on a fresh open connection. Here trans goes only to
            ' gp_InsertIntoAPTransactionDetail.
            If hdnMode.Value = "New" Then
                Dim conn As OleDbConnection = Context.Session("cnGlobal")
                Dim trans As OleDbTransaction
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Open()
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                ' Jet takes a date literal in #...#; other providers take it quoted. The same
                ' literal is used for the header and all detail rows.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    tempTransDate = "#" & MakeUSDATE(txtDate.Text.Trim(), False) & "#"
                Else
                    tempTransDate = "'" & MakeUSDATE(txtDate.Text.Trim(), False) & "'"
                End If
                ' The header's key is APTransactionGuid from fp_New, and its amount is the form
                ' total converted to a US decimal string.
                APTransaction = New APTransaction(APTransactionGuid.ToString, TransactionType.BillCredit, txtReference.Text.Trim, txtVendorID.Text.Trim, "0", "", tempTransDate, txtMemo.Text.Trim, gf_ConvertNumToUSDecimal(txtCreditAmount.Text), hdnAccountsPayable.Value, 0)
                APTransaction.InsertAPTransaction()
                ' The posted grid values go into the ViewState table before it is read.
                AddNewAccountRow(AddNewRecord:=False)
                If ViewState("fdt_AccountsSource") IsNot Nothing Then
                    acntDT = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
                End If
                ' accountId is not reset between rows, so a line with a blank account keeps the
                ' previous line's account.
                For Each dr As DataRow In acntDT.Rows
                    If dr("CreditAccountID").ToString <> "" Then
                        accountId = dr("CreditAccountID").ToString.Split(".")(0).Trim
                    End If
                    ' Zero-amount lines are not inserted, e.g. the blank line that every new form
                    ' starts with.
                    If dr("CreditAmount") <> 0 Then
                        APTransactionDetails = New APTransactionDetails(dr("APTransactionID").ToString, tempTransDate, TransactionType.BillCredit, txtReference.Text.Trim, -1, dr("PayeeID").ToString, 0, accountId, accountId, gf_CleanString(dr("TransactionMemo").ToString), gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), "", 0)
                        APTransactionDetails.InsertApTransactionDetails(True, False, "", "", "")
                    End If
                Next

                '//Reconcile entries
                Dim CommittedTransacionsDt As New DataTable
                Try
                    ' Recorded before the check so that, if the user is asked to confirm,
                    ' Page_Load knows to run fp_Save again.
                    hdnReconcileMode.Value = "Save"
                    ' When the check returns rows and the user did not cancel, each row's
                    ' discrepancy is recorded from its change type, detail ID, new amount and
                    ' original amount. On cancel the transaction is rolled back and the method
                    ' returns before the journal entry and the form reset.
                    CommittedTransacionsDt = gf_CheckAndUpdateSplitEntryRenconciliation(acntDT, bCancel, APTransactionGuid.ToString(), "Confirmation")
                    ' Clears the flag Page_Load raised for a confirmed answer.
                    If HttpContext.Current.Session("bMsgShown") = True Then
                        HttpContext.Current.Session("bMsgShown") = False
                    End If
                    If CommittedTransacionsDt.Rows.Count > 0 AndAlso bCancel = False Then
                        For Each cdr As DataRow In CommittedTransacionsDt.Rows
                            Dim tempReconId = cdr("ReconID").ToString
                            gp_UpdateReconDiscrepancy(tempReconId, cdr("ChangeType"), cdr("APDetailID").ToString, cdr("NewAmount"), cdr("OriginalAmount"))
                        Next
                    ElseIf bCancel = True Then
                        trans.Rollback()
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' A failure in the reconciliation step is logged and saving goes on to the
                    ' journal entry.
                    Call gp_LogExceptionHandler(ex, False, "")
                Finally
                    CommittedTransacionsDt.Dispose()
                End Try


                ' Adds the journal parent detail row under a new detail ID and the same
                ' transaction ID, with the payable account and the full credit amount, then
                ' commits the transaction.
                Dim APTransaction_Id As String
                APTransaction_Id = Guid.NewGuid.ToString
                Try
                    gp_InsertIntoAPTransactionDetail(APTransaction_Id, APTransactionGuid.ToString, txtDate.Text, TransactionType.JRNL_PARENT_ENTRY, txtReference.Text, "", "", 0, hdnAccountsPayable.Value, "", "", Nothing, txtCreditAmount.Text, Nothing, Now, Session("gs_UserID"), trans)
                    ' This update sets the parent row's AccountLineIDType to '0' and its
                    ' AccountLineID to the vendor. It is built here but runs only after Commit, on
                    ' the session connection.
                    Dim strQuery As String = "Update APTransactionDetails set AccountLineIDType='0', AccountLineID='" & fp_SqlEscape(txtVendorID.Text.Trim()) & "' Where APTransDetailID="
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        strQuery = strQuery & " {guid {" & APTransaction_Id & "}}"
                    Else
                        strQuery = strQuery & " '{" & APTransaction_Id & "}'"
                    End If
                    trans.Commit()

                    Dim result As Integer = gf_ExecuteQuery(Context.Session("cnGlobal"), strQuery)

                Catch ex As Exception
                    ' An OleDbException during rollback is swallowed, and the original error is
                    ' rethrown to the outer handler, which logs it.
                    Try
                        trans.Rollback()
                    Catch innerex As OleDbException
                        If trans.Connection IsNot Nothing Then
                        End If
                    End Try
                    Throw
                End Try
                ' After the success message the form is reset so the next credit can be entered.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EnterCredits), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                fp_New()
                Exit Sub
            ElseIf hdnMode.Value = "Edit" Then
                ' LastUpdated is the current UTC time with its time part; transaction dates below
                ' use the date alone.
                Dim dateTransRecord As String = ""
                Dim accountDT As DataTable
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    dateTransRecord = "#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
                Else
                    dateTransRecord = "'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                End If
                ' Lines removed in the grid that came from the database (gathered by
                ' DeleteAccountRow) are deleted first.
                If ViewState("fdt_DeletedAccounts") IsNot Nothing Then
                    accountDT = DirectCast(ViewState("fdt_DeletedAccounts"), DataTable)
                    DeleteAccounts(accountDT, hdnAPTransactionID.Value)
                End If
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    tempTransDate = "#" & MakeUSDATE(txtDate.Text.Trim(), False) & "#"
                Else
                    tempTransDate = "'" & MakeUSDATE(txtDate.Text.Trim(), False) & "'"
                End If
                ' Updates the header keyed by the loaded transaction ID.
                APTransaction = New APTransaction(hdnAPTransactionID.Value, TransactionType.BillCredit, txtReference.Text.Trim, txtVendorID.Text.Trim, "0", "", tempTransDate, txtMemo.Text.Trim, gf_ConvertNumToUSDecimal(txtCreditAmount.Text), hdnAccountsPayable.Value, 0)
                APTransaction.UpdateAPTransaction()
                AddNewAccountRow(AddNewRecord:=False)

                If ViewState("fdt_AccountsSource") IsNot Nothing Then
                    acntDT = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
                End If
                ' Each non-zero line marked "Add" is inserted, and each marked "Edit" is updated
                ' by its APTransDetailID. Zero-amount lines are neither inserted nor updated. Mode
                ' comes from the row's hidden operation field.
                For Each dr As DataRow In acntDT.Rows
                    If dr("CreditAccountID").ToString <> "" Then
                        accountId = dr("CreditAccountID").ToString.Split(".")(0).Trim
                    End If
                    APTransactionDetails = New APTransactionDetails(dr("APTransactionID").ToString, tempTransDate, TransactionType.BillCredit, txtReference.Text.Trim, -1, dr("PayeeID").ToString, 0, accountId, accountId, dr("TransactionMemo").ToString, gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString), "", 0)
                    If dr("CreditAmount") <> 0 And dr("Mode") = "Add" Then
                        APTransactionDetails.InsertApTransactionDetails(True, False, "", "", "")
                    ElseIf dr("CreditAmount") <> 0 And dr("Mode") = "Edit" Then
                        UpdateAPTransactionDetailsEC(dateTransRecord, txtReference.Text.Trim(), dr("APTransDetailID").ToString, HttpContext.Current.Session("gs_UserID"), gf_ConvertNumToUSDecimal(dr("CreditAmount").ToString()), tempTransDate, True, txtVendorID.Text.Trim(), CreditAccountID:=accountId, PayeeID:=dr("PayeeID").ToString(), TransactionMemo:=gf_CleanString(dr("TransactionMemo").ToString))
                    End If
                Next

                '//reconcile changes
                Dim CommittedTransacionsDt As New DataTable
                Try
                    hdnReconcileMode.Value = "Save"
                    CommittedTransacionsDt = gf_CheckAndUpdateSplitEntryRenconciliation(acntDT, bCancel, APTransactionGuid.ToString(), "Confirmation")
                    If HttpContext.Current.Session("bMsgShown") = True Then
                        HttpContext.Current.Session("bMsgShown") = False
                    End If
                    If CommittedTransacionsDt.Rows.Count > 0 AndAlso bCancel = False Then
                        For Each cdr As DataRow In CommittedTransacionsDt.Rows
                            Dim tempReconId = cdr("ReconID").ToString
                            gp_UpdateReconDiscrepancy(tempReconId, cdr("ChangeType"), cdr("APDetailID").ToString, cdr("NewAmount"), cdr("OriginalAmount"))
                        Next
                    ElseIf bCancel = True Then
                        ' On cancel the method returns with the header and detail changes above
                        ' already written.
                        Exit Sub
                    End If

                Catch ex As Exception
                    Call gp_LogExceptionHandler(ex, False, "")
                Finally
                    CommittedTransacionsDt.Dispose()
                End Try

                ' Updates the journal parent row. In non-credit mode this sets its debit amount,
                ' the account from hdnAccountsPayable and the vendor, for the row with this
                ' transaction ID and type JRNL_PARENT_ENTRY.
                UpdateAPTransactionDetailsEC(dateTransRecord, txtReference.Text.Trim(), hdnAPTransactionID.Value, HttpContext.Current.Session("gs_UserID"), gf_ConvertNumToUSDecimal(txtCreditAmount.Text), tempTransDate, False, txtVendorID.Text, hdnAccountsPayable.Value)
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(EnterCredits), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                ' Reloads from the database so every saved line is marked "Edit".
                fp_Edit()
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each grid row's posted controls into the matching ViewState row by position, so
    ''' gridAccounts.Rows(i) must show newDT.Rows(i). It then can append one blank "Add" line and
    ''' rebinds. Callers use it to keep unsaved edits before changing or reading the table.
    ''' </summary>
    Private Sub AddNewAccountRow(Optional ByVal AddNewRecord As Boolean = False)
        ' The rebind at the end sums the footer again from 0.
        fdbl_total = 0
        Dim i As Integer
        ' Without a stored table there is nothing to copy and the grid is left as it is.
        If ViewState("fdt_AccountsSource") Is Nothing Then Exit Sub
        Dim newDR As DataRow
        Dim newDT As DataTable = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
        If newDT.Rows.Count > 0 Then
            For i = 0 To newDT.Rows.Count - 1
                newDT.Rows(i)("CreditAccountID") = CType(gridAccounts.Rows(i).FindControl("hdnAccountID"), HiddenField).Value
                newDT.Rows(i)("TransactionMemo") = CType(gridAccounts.Rows(i).FindControl("txtMemo"), TextBox).Text
                ' An empty amount is stored as 0; other text goes through
                ' gf_ConvertUSNumToGlobalDecimal and then CDbl.
                newDT.Rows(i)("CreditAmount") = CDbl(If(CType(gridAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(CType(gridAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox).Text)))
                ' An empty project is stored as DBNull.
                newDT.Rows(i)("PayeeID") = If(CType(gridAccounts.Rows(i).FindControl("txtProjectID"), TextBox).Text <> "", CType(gridAccounts.Rows(i).FindControl("txtProjectID"), TextBox).Text, DBNull.Value)
                newDT.Rows(i)("Mode") = CType(gridAccounts.Rows(i).FindControl("hdnOperationMode"), HiddenField).Value
                ' Every line is tied to the current APTransactionGuid, whatever it held before.
                newDT.Rows(i)("APTransactionID") = APTransactionGuid
                ' The detail ID is read back from the bound cell of the column that
                ' gp_GetCellIndex finds for "APTransDetailID".
                newDT.Rows(i)("APTransDetailID") = gridAccounts.Rows(i).Cells(gp_GetCellIndex(gridAccounts, "APTransDetailID")).Text
            Next
        End If
        If AddNewRecord Then
            For i = 0 To 0
                newDR = newDT.NewRow
                newDR("APTransDetailID") = Guid.NewGuid
                newDR("Mode") = "Add"
                newDT.Rows.Add(newDR)
            Next
        End If
        ViewState("fdt_AccountsSource") = newDT
        fp_BindGrid(newDT, gridAccounts)
    End Sub

    ''' <summary>
    ''' Binds through the table's DefaultView, sorted when a sort expression is given; fp_toggle
    ''' True gives ascending and False descending.
    ''' </summary>
    Private Sub fp_BindGrid(ByVal pDt As DataTable, ByRef pGrid As GridView, Optional ByVal pSortExpression As String = "")
        Dim dvBindDetails As DataView = Nothing
        dvBindDetails = pDt.DefaultView
        If pSortExpression <> "" Then
            If fp_toggle = True Then
                dvBindDetails.Sort = pSortExpression & " " + "ASC"
            Else
                dvBindDetails.Sort = pSortExpression & " " + "DESC"
            End If
        End If
        pGrid.DataSource = Nothing
        pGrid.DataSource = dvBindDetails
        pGrid.DataBind()
    End Sub
    ''' <summary>
    ''' Lines loaded from the database (Mode "Edit") are also copied to
    ''' ViewState("fdt_DeletedAccounts") for fp_Save to delete; "Add" lines are just dropped. The
    ''' last line is replaced by a blank "Add" line so the grid is never empty. Example: A(Edit),
    ''' B(Add); deleting A lists A for deletion and leaves B, then deleting B leaves one new blank
    ''' line.
    ''' </summary>
    Private Sub DeleteAccountRow(ByVal ApTransID As String)
        fdbl_total = 0
        If ViewState("fdt_AccountsSource") Is Nothing Then Exit Sub
        Dim currentDT As DataTable = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
        Dim deletedDt As DataTable
        If ViewState("fdt_DeletedAccounts") IsNot Nothing Then
            deletedDt = DirectCast(ViewState("fdt_DeletedAccounts"), DataTable)
        Else
            ' The first deleted list is an empty copy of the current table's schema.
            deletedDt = currentDT.Clone
        End If
        If currentDT.Rows.Count > 1 Then
            For i As Integer = 0 To currentDT.Rows.Count - 1
                ' Compares the GUID stored in the row with the parsed argument; Guid.Parse throws
                ' on text that is not a GUID.
                If CType(currentDT.Rows(i)("APTransDetailID"), Guid) = Guid.Parse(ApTransID) Then
                    If currentDT.Rows(i)("Mode") = "Edit" Then deletedDt.ImportRow(currentDT.Rows(i))
                    currentDT.Rows(i).Delete()
                    ' AcceptChanges removes the deleted row at once, and the loop exits before the
                    ' shifted indexes are read.
                    currentDT.AcceptChanges()
                    Exit For
                End If
            Next
        Else 'If last remaining row again set to blank in add mode AND add in deleted list of previous was in an edit mode
            If currentDT.Rows(0)("Mode") = "Edit" Then deletedDt.ImportRow(currentDT.Rows(0))
            currentDT.Rows(0).Delete()
            currentDT.AcceptChanges()
            For i = 0 To 0
                Dim newDr = currentDT.NewRow
                newDr("APTransDetailID") = Guid.NewGuid()
                newDr("Mode") = "Add"
                currentDT.Rows.Add(newDr)
            Next
        End If
        ViewState("fdt_AccountsSource") = currentDT
        ViewState("fdt_DeletedAccounts") = deletedDt
        fp_BindGrid(currentDT, gridAccounts)
    End Sub

    'Below function to delete all Account records
    Private Sub DeleteAccounts(ByVal acntsDT As DataTable, ByVal apTransId As String)
        ' Runs a separate DELETE for each row, keyed by its APTransDetailID with the provider's
        ' GUID literal.
        Dim deleteString As String = String.Empty
        For Each dr As DataRow In acntsDT.Rows
            deleteString = "Delete From APTransactionDetails where APTransDetailID="
            Select Case UCase(Context.Session("gs_DataProvider"))
                Case "JET"
                    deleteString = deleteString & " {guid {" & dr("APTransDetailID").ToString & "}};"
                Case Else
                    deleteString = deleteString & " '{" & dr("APTransDetailID").ToString & "}';"
            End Select
            Dim result = gf_ExecuteQuery(Context.Session("cnGlobal"), deleteString)
        Next
    End Sub

    ''' <summary>
    ''' Has two modes. Without isCredit it updates the journal parent row (DebitAmount,
    ''' DebitAccountID/ThisAccountID from CreditAccountID, vendor in AccountLineID), matched by
    ''' ApTransactionID and type JRNL_PARENT_ENTRY. With isCredit it updates one split line by
    ''' ApTransDetailID, including payee and memo. Errors are logged, not rethrown.
    ''' </summary>
    Public Sub UpdateAPTransactionDetailsEC(ByVal LastUpdated As String, ByVal Ref As String, ByVal ApTransactionDetailID As String, ByVal LastUpdatedBy As String, ByVal Amount As String, ByVal TransactionDate As String, Optional ByVal isCredit As Boolean = False, Optional ByVal VendorID As String = "", Optional ByVal CreditAccountID As String = "", Optional ByVal PayeeID As String = "", Optional ByVal TransactionMemo As String = "")
        Dim s As String
        Try
            s = String.Empty
            If Not isCredit Then
                s = "Update APTransactionDetails set DebitAmount="
                ' Amount, TransactionDate and LastUpdated are inserted without quotes, so callers
                ' pass a US decimal (e.g. 12.50) and ready-made date literals such as "#...#" for
                ' Jet.
                s = s & Amount + ","
                s = s & " DebitAccountID="
                s = s & "'" & fp_SqlEscape(CreditAccountID) & "',"
                s = s & " ThisAccountID="
                s = s & "'" & fp_SqlEscape(CreditAccountID) & "',"
                s = s & " TransactionDate="
                s = s & "" & TransactionDate & ","
                s = s & " LastUpdated="
                s = s & "" & LastUpdated & ","
                s = s & " LastUpdatedBy="
                s = s & "'" & fp_SqlEscape(LastUpdatedBy) & "'"
                ' An empty reference leaves the stored Ref unchanged.
                If Ref <> "" Then
                    s = s & ",Ref ='" & fp_SqlEscape(Ref) & "'"
                End If
                s = s & " ,AccountLineID="
                s = s & "'" & fp_SqlEscape(VendorID) & "'"
                s = s & " Where ApTransactionID="
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        s = s & " {guid {" + fp_SqlEscape(ApTransactionDetailID) + "}}"
                    Case Else
                        s = s & " '{" + fp_SqlEscape(ApTransactionDetailID) + "}'"
                End Select
                s = s & "  AND TransactionType = " & TransactionType.JRNL_PARENT_ENTRY & ";" 'EC W/O Expense
            Else
                s = "Update APTransactionDetails set CreditAmount="
                s = s & Amount + ","
                s = s & " CreditAccountID="
                s = s & "'" & fp_SqlEscape(CreditAccountID) & "',"
                s = s & " ThisAccountID="
                s = s & "'" & fp_SqlEscape(CreditAccountID) & "',"
                s = s & " PayeeID="
                s = s & "'" & fp_SqlEscape(PayeeID) & "',"
                s = s & " TransactionMemo="
                s = s & "'" & fp_SqlEscape(TransactionMemo) & "',"
                s = s & " TransactionDate="
                s = s & "" & TransactionDate & ","
                s = s & " LastUpdated="
                s = s & "" & LastUpdated & ","
                s = s & " LastUpdatedBy="
                s = s & "'" & fp_SqlEscape(LastUpdatedBy) & "'"
                If Ref <> "" Then
                    s = s & ",Ref ='" & fp_SqlEscape(Ref) & "'"
                End If
                s = s & " Where ApTransDetailID="
                Select Case UCase(Session("gs_DataProvider"))
                    Case "JET"
                        s = s & " {guid {" + fp_SqlEscape(ApTransactionDetailID) + "}}"
                    Case Else
                        s = s & " '{" + fp_SqlEscape(ApTransactionDetailID) + "}'"
                End Select
            End If
            Dim result = gf_ExecuteQuery(Context.Session("cnGlobal"), s)
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    Private Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_Delete()
    End Sub
    ''' <summary>
    ''' Runs the reconciliation check in "Delete" mode first; a cancel or any error there stops
    ''' before anything is deleted. It then deletes the detail rows for APTransactionGuid. Only when
    ''' at least one detail row was removed does it also delete the header and the APCreditUsed rows
    ''' and reset the form.
    ''' </summary>
    Private Sub fp_Delete()
        Dim dt As New DataTable

        Dim accountDT As New DataTable
        Try
            ' Stores the posted grid values so the check sees the current lines.
            AddNewAccountRow(AddNewRecord:=False)
            If ViewState("fdt_AccountsSource") IsNot Nothing Then
                accountDT = DirectCast(ViewState("fdt_AccountsSource"), DataTable)
            End If

            ' Recorded before the check so a confirmed answer makes Page_Load call fp_Delete
            ' again.
            hdnReconcileMode.Value = "Delete"
            dt = gf_CheckAndUpdateSplitEntryRenconciliation(accountDT, bCancel, APTransactionGuid.ToString(), "Confirmation")

            If HttpContext.Current.Session("bMsgShown") = True Then
                HttpContext.Current.Session("bMsgShown") = False
            End If
            If dt.Rows.Count > 0 AndAlso bCancel = False Then
                For Each cdr As DataRow In dt.Rows
                    Dim tempReconId = cdr("ReconID").ToString
                    gp_UpdateReconDiscrepancy(tempReconId, cdr("ChangeType"), cdr("APDetailID").ToString, cdr("NewAmount"), cdr("OriginalAmount"))
                Next
            ElseIf bCancel = True Then
                Exit Sub
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
            Exit Sub
        Finally
            ' Runs on every exit from the try block, the early returns included.
            dt.Dispose()
        End Try

        Dim Sql As String = ""

        Try
            Sql = "DELETE FROM APTransactionDetails"
            Sql += " WHERE APTransactionDetails.APTransactionID ="
            Select Case UCase(Context.Session("gs_DataProvider"))
                Case "SQL"
                    Sql = Sql & "'{" & APTransactionGuid.ToString & "}' "
                Case Else 'Jet
                    Sql = Sql & "{guid {" & APTransactionGuid.ToString & "}} "
            End Select
            ' When no detail rows are removed, the header and credit-usage rows stay and the form
            ' is not reset.
            If gf_ExecuteQuery(Context.Session("cnGlobal"), Sql) > 0 Then
                Sql = "DELETE FROM APTransactionTable"
                Sql += " WHERE APTransactionTable.APTransactionID ="
                Select Case UCase(Context.Session("gs_DataProvider"))
                    Case "SQL"
                        Sql = Sql & "'{" & APTransactionGuid.ToString & "}' "
                    Case Else 'Jet
                        Sql = Sql & "{guid {" & APTransactionGuid.ToString & "}} "
                End Select
                gf_ExecuteQuery(Context.Session("cnGlobal"), Sql)

                Sql = "DELETE FROM APCreditUsed" & " WHERE BillCreditTransactionID="
                Select Case UCase(Session("gs_DataProvider"))
                    Case "SQL"
                        Sql = Sql & "'{" & APTransactionGuid.ToString & "}' "
                    Case Else 'Jet
                        Sql = Sql & "{guid {" & APTransactionGuid.ToString & "}} "
                End Select
                gf_ExecuteQuery(Context.Session("cnGlobal"), Sql)

                fp_New()
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub


    ''' <summary>
    ''' Prints the detailed credit register for the vendor typed in the form; an empty vendor yields
    ''' criteria PayeeID = ''.
    ''' </summary>
    Private Sub lnkCreditRD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCreditRD.Click
        Dim arrParams(0) As String
        Dim arrValues(0) As String
        Dim lsReportName As String = Session("ReportsPath") & "\Accounts Payable\Credit Register Detailed.rpt"

        Dim vendorID As String = String.Empty
        vendorID = txtVendorID.Text.Trim()

        Dim lsCriteria As String = ""
        lsCriteria = "{APTransactionTable.PayeeID} = '" & fp_SqlEscape(vendorID) & "'"

        gp_PrintReport("PV", lsReportName, lsCriteria, 0, arrParams, arrValues, "", True, "", False, Nothing, False, False, "", "", "")
    End Sub

    ''' <summary>
    ''' Same filter as the detailed register, on the summarized report.
    ''' </summary>
    Private Sub lnkCreditRS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCreditRS.Click
        Dim arrParams(0) As String
        Dim arrValues(0) As String
        Dim lsReportName As String = Session("ReportsPath") & "\Accounts Payable\Credit Register Summarized.rpt"

        Dim vendorID As String = String.Empty
        vendorID = txtVendorID.Text.Trim()

        Dim lsCriteria As String = ""
        lsCriteria = "{APTransactionTable.PayeeID} = '" & fp_SqlEscape(vendorID) & "'"

        gp_PrintReport("PV", lsReportName, lsCriteria, 0, arrParams, arrValues, "", True, "", False, Nothing, False, False, "", "", "")
    End Sub

    ''' <summary>
    ''' Each click flips the one fp_toggle that both grids share: the first click sorts ascending,
    ''' the next descending. The resulting sort text is stored in ViewState("SortExpression"), which
    ''' reloads and paging apply again.
    ''' </summary>
    Private Sub grdPrevCredits_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdPrevCredits.Sorting
        fp_toggle = Not fp_toggle
        If ViewState("PreviousDetails") Is Nothing Then Exit Sub
        Dim dvSortPreviousDetails As DataView = Nothing
        dvSortPreviousDetails = DirectCast(ViewState("PreviousDetails"), DataTable).DefaultView
        If e.SortExpression.ToString <> "" Then
            If fp_toggle = True Then
                dvSortPreviousDetails.Sort = e.SortExpression.ToString + " " + "ASC"
            Else
                dvSortPreviousDetails.Sort = e.SortExpression.ToString + " " + "DESC"
            End If
        End If
        ViewState("SortExpression") = dvSortPreviousDetails.Sort
        grdPrevCredits.DataSource = Nothing
        grdPrevCredits.DataSource = dvSortPreviousDetails
        grdPrevCredits.DataBind()

    End Sub
    ''' <summary>
    ''' A new page size goes back to the first page and queries again.
    ''' </summary>
    Private Sub ddRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRows.SelectedIndexChanged
        grdPrevCredits.PageIndex = 0
        fp_BindPreviosCRGrid()
    End Sub
    ''' <summary>
    ''' Stores the posted values first so sorting does not lose edits, then sorts the table's view.
    ''' This sort is not kept in ViewState.
    ''' </summary>
    Private Sub gridAccounts_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridAccounts.Sorting
        fp_toggle = Not fp_toggle
        AddNewAccountRow(AddNewRecord:=False)
        If ViewState("fdt_AccountsSource") Is Nothing Then Exit Sub
        Dim dvSortAccounts As DataView = Nothing
        dvSortAccounts = DirectCast(ViewState("fdt_AccountsSource"), DataTable).DefaultView
        If e.SortExpression.ToString <> "" Then
            If fp_toggle = True Then
                dvSortAccounts.Sort = e.SortExpression.ToString + " " + "ASC"
            Else
                dvSortAccounts.Sort = e.SortExpression.ToString + " " + "DESC"
            End If
        End If
        gridAccounts.DataSource = Nothing
        gridAccounts.DataSource = dvSortAccounts
        gridAccounts.DataBind()
    End Sub
    ''' <summary>
    ''' All four permission flags start True. With security on, for any user other than SUPERVISOR
    ''' (in any case), they come from the settings string for ID 68. Every other character of the
    ''' string is a flag, and a "0" denies Read, Add New, Update or Delete in that order. Denied
    ''' read ends the request.
    ''' </summary>
    Private Sub fp_GetSecurity()
        Dim SecInactiveChar As Byte() = New Byte(4) {}
        Dim SecInactiveStr As String
        For i As Short = 0 To SecInactiveChar.Length - 1
            SecInactiveChar(i) = CByte("1")
        Next
        Dim SecIdx As Short
        Session("AllowRead_EnterCredits") = True
        Session("AllowAddNew_EnterCredits") = True
        Session("AllowUpdate_EnterCredits") = True
        Session("AllowDelete_EnterCredits") = True
        Try
            If Session("gb_SecurityOn") = True And Not (Session("gs_UserID").ToString.ToUpper = "SUPERVISOR") Then
                SecInactiveStr = gf_GetSecuritySettings(68, Session("gs_UserID"), Session("cnGlobal"), True, False)
                ' Empty fields between pipes become "1". The replace runs three times because one
                ' pass skips overlapping pairs: "0|||1" becomes "0|1||1" and then "0|1|1|1".
                SecInactiveStr = SecInactiveStr.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                '            "1234567" implies Read,Add New, Update, Updel and Variable 1,2 respectively  
                If Left(SecInactiveStr, 1) = "|" Then '| appear becoz the field is blank
                    ' Drops the first and last characters, e.g. "|0|1|1|" becomes "0|1|1".
                    SecInactiveStr = Mid(SecInactiveStr, 2, SecInactiveStr.Length - 2)
                End If
                SecIdx = 0
                'set the Sec. Char in the byte array
                For SectIdx As Short = 0 To Len(Trim(SecInactiveStr)) - 1 Step 2
                    Try
                        SecInactiveChar(SecIdx) = CByte("1")
                    Catch
                    End Try
                    Try
                        SecInactiveChar(SecIdx) = CByte(SecInactiveStr.Substring(SectIdx, 1))
                    Catch
                    End Try
                    SecIdx = SecIdx + 1
                Next
                If SecInactiveChar(0) = CByte("0") Then
                    Session("AllowRead_EnterCredits") = False
                End If


                If Session("AllowRead_EnterCredits") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If

                If SecInactiveChar(1) = CByte("0") Then
                    Session("AllowAddNew_EnterCredits") = False
                End If
                If SecInactiveChar(2) = CByte("0") Then
                    Session("AllowUpdate_EnterCredits") = False
                End If
                If SecInactiveChar(3) = CByte("0") Then
                    Session("AllowDelete_EnterCredits") = False
                End If
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every PreRender, so New and Delete stay hidden without permission, whatever the
    ''' handlers set.
    ''' </summary>
    Private Sub fp_SetSecurity()
        Try
            If Session("AllowAddNew_EnterCredits") = False Then
                fp_SetVisibilityCssStyle(lnkNewEC, False)
            End If
            If Session("AllowDelete_EnterCredits") = False Then
                fp_SetVisibilityCssStyle(lnkDelete, False)
            End If
        Catch ex As Exception
            Call gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stores the posted grid values and rebinds, then reloads the project list for the new vendor.
    ''' When the payable box is empty it is filled with the default Session("cAPAccount") account.
    ''' </summary>
    Private Sub txtVendorID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVendorID.TextChanged
        If hdnMode.Value = "Edit" Then
            AddNewAccountRow(AddNewRecord:=False)
        Else
            AddNewAccountRow(AddNewRecord:=False)
        End If

        fp_fillProject()
        If txtAccountsPayable.Text = "" Then
            hdnAccountsPayable.Value = HttpContext.Current.Session("cAPAccount")
            txtAccountsPayable.Text = mdlAP.GetAccountDisplayName(HttpContext.Current.Session("cAPAccount"), False)
        End If
    End Sub


End Class
