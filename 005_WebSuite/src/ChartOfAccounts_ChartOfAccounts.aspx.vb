Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web.HttpException
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Diagnostics

Partial Public Class ChartOfAccounts_ChartOfAccounts : Inherits BasePage

    ''' <summary>
    ''' Holds the AccountTypes and SubAccount tables for the lifetime of this page instance; each
    ''' fill clears the named table first, so repeated fills in one request replace rows rather than
    ''' appending them.
    ''' </summary>
    Dim fds_AccList As New DataSet
    ''' <summary>
    ''' Set at the start of fp_UpdateAccount to a provider-specific UTC date literal: quoted for the
    ''' SQL provider, wrapped in # otherwise. It is then concatenated into every UPDATE that method
    ''' issues.
    ''' </summary>
    Dim fs_LastUpdated As String = ""
    ''' <summary>
    ''' Records the answer to a client-side confirm in this request. UseDefault means no answer was
    ''' posted, False means the user pressed OK, and True means Cancel or that a confirm has just
    ''' been queued. ff_IsAccountLinked and fp_Merge branch on it.
    ''' </summary>
    Dim bCancel As TriState = TriState.UseDefault
    ''' <summary>
    ''' On the first GET, sets up security, a blank new-account form and the account tree. On every
    ''' request, it refreshes client values and then acts on any confirm answers posted back in the
    ''' hdnMergeAccounts fields.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Validation of Session
        If Session("ID") <> Session.SessionID Then
            ' A session whose stored ID differs from the current SessionID is treated as expired;
            ' Response.End stops the request, so nothing below runs.
            gp_DisplaySessionTimeOutMessage("")
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Access to the whole page depends on this session flag, which is checked before the finer
        ' per-action rights loaded further down.
        If Session("MainSecurity_CHARTOFACCOUNTS") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        ' Security, the form and the tree are built only on the initial request; on postbacks
        ' their state comes back from view state and the event handlers.
        If Not IsPostBack Then
            ' This must run before fp_ImplementSecurities, because it fills the giCOA_Allow*
            ' session flags that the next call reads.
            fp_getUserSecurityChartOfAccounts(Session("gs_UserID"))
            fp_ImplementSecurities()
            ' Puts the form in NEW mode and fills the account type and parent combos before the
            ' tree is built.
            Call fp_NewAccount()
            Call PopulateRootLevel()
            FP_ControlAttributesCOA()
            ' The row limit passed to every gf_GetDataTable call in this page; "1000" is the
            ' default when the MAX_RECORDS setting is absent.
            Session("MaximumRecords") = gf_GetSettings(Session("cnGlobal"), "MAX_RECORDS", "1000", False, "", False)
            Call fp_ShowHideOpeningBalance()
        End If

        ' Copies the session's decimal-place setting into a hidden field on each request so client
        ' scripts can format amounts.
        txtDecPlaces.Value = CStr(HttpContext.Current.Session("DecimalPlacesForAmounts"))

        gp_AddGlobalClientVar(Page)
        ' Clears any confirm handler that DDAcctype_SelectedIndexChanged added in an earlier
        ' response, so the sub-account prompt applies only to the response in which it was
        ' registered.
        lnkUpdate.Attributes.Remove("onclick")
        ' Lower-cases the culture's short date pattern and shortens the year for client-side date
        ' handling; for example, "M/d/yyyy" becomes "m/d/yy".
        currentDateString.Value = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
        currentDateString.Value = currentDateString.Value.Replace("yyyy", "yy")
        ' The three hidden fields carry the answers to the confirms raised by ff_IsAccountLinked
        ' (hdnMergeAccounts) and fp_Merge (hdnMergeAccounts2 from a delete, hdnMergeAccounts3 from
        ' the merge button).
        If Not Request("hdnMergeAccounts") Is Nothing Then

            If Request("hdnMergeAccounts") <> "" Then
                ' "1" is the OK answer. Setting bMsgShown to True stops the re-run from showing
                ' the same confirm again, and bCancel False lets it continue into the merge.
                If Request("hdnMergeAccounts") = "1" Then
                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True
                    ' Re-runs the delete so ff_IsAccountLinked sees the OK answer and hands over
                    ' to fp_Merge(True).
                    fp_DeleteAccount()
                Else
                    ' Any other non-empty value counts as Cancel; nothing else runs for this
                    ' field.
                    bCancel = TriState.True
                End If

            End If
        End If


        ' Answer to the linked-to-external-software confirm that fp_Merge raises on the delete
        ' path; OK re-enters through fp_DeleteAccount.
        If Not Request("hdnMergeAccounts2") Is Nothing Then

            If Request("hdnMergeAccounts2") <> "" Then
                If Request("hdnMergeAccounts2") = "1" Then
                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True
                    ' With bMsgShown True and bCancel False, the delete path reaches fp_Merge
                    ' again, which skips the prompt and opens the merge window.
                    fp_DeleteAccount()
                Else
                    bCancel = TriState.True
                End If

            End If
        End If


        ' Answer to the same confirm raised from the merge button; OK calls fp_Merge directly
        ' instead of going through the delete checks.
        If Not Request("hdnMergeAccounts3") Is Nothing Then

            If Request("hdnMergeAccounts3") <> "" Then
                If Request("hdnMergeAccounts3") = "1" Then
                    bCancel = TriState.False
                    HttpContext.Current.Session("bMsgShown") = True
                    ' Runs with isFromDelete defaulting to True, so a repeated prompt from this
                    ' call would post through hdnMergeAccounts2.
                    fp_Merge()
                Else
                    bCancel = TriState.True
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the user's security string for this screen into the five giCOA_Allow* session flags.
    ''' Every flag starts as allowed and is revoked only when security is on and the matching
    ''' character is 0.
    ''' </summary>
    Private Function fp_getUserSecurityChartOfAccounts(ByVal UID As String) As Boolean

        Dim Str As String
        Dim Sec1 As Int16
        Dim Sec As Int16
        Dim arr(5) As Byte

        ' Defaults are all True, so a missing or short security string leaves the corresponding
        ' rights allowed.
        Session("giCOA_AllowRead") = True
        Session("giCOA_AllowUpdate") = True
        Session("giCOA_AllowAddNew") = True
        Session("giCOA_AllowDelete") = True
        Session("giCOA_AllowPrint") = True


        ' Each slot is preset to 1 (the string "1" is converted to the byte 1) so positions the
        ' string does not supply read as allowed.
        For Sec1 = 0 To 5
            arr(Sec1) = "1"
        Next

        Str = gf_GetSecuritySettings(45, Session("gs_UserID"), Session("cnGlobal"), True, False)
        ' Empty fields between pipes become 1. Three passes are needed because one Replace cannot
        ' fill adjacent empties that share a pipe; for example, "0|||1" becomes "0|1|1|1".
        Str = Str.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        ' Reads every other character, the flag values between the pipes. For "1|0|1|1|1|1",
        ' positions 0, 2, 4, 6, 8 and 10 give 1, 0, 1, 1, 1, 1, so only update is revoked.
        For Sec1 = 0 To Len(Trim(Str)) - 1 Step 2
            'Skip 1 = PEEK, 2 = INQUIRY, 3 = ADD, 4 = EDIT, 5 = DELETE, 6 = PRINT
            Try
                ' The empty Catch blocks absorb index errors once Sec passes 5, so extra
                ' characters in a longer string are ignored.
                arr(Sec) = "1"
            Catch
            End Try
            Try
                arr(Sec) = Str.Substring(Sec1, 1)
            Catch
            End Try
            Sec = Sec + 1
        Next
        ' With global security off, the parsed values are ignored and all five rights stay True.
        If Session("gb_SecurityOn") = True Then
            ' Slots map in order to read, update, add new, delete and print; the sixth slot is
            ' parsed but not used.
            If arr(0) = 0 Then Session("giCOA_AllowRead") = False
            If arr(1) = 0 Then Session("giCOA_AllowUpdate") = False
            If arr(2) = 0 Then Session("giCOA_AllowAddNew") = False
            If arr(3) = 0 Then Session("giCOA_AllowDelete") = False
            If arr(4) = 0 Then Session("giCOA_AllowPrint") = False
        End If

    End Function
    ''' <summary>
    ''' Applies the giCOA_Allow* flags to the page. Missing read rights end the response; the other
    ''' rights only disable their buttons, which fp_EditMode and fp_NewAccount later set again from
    ''' the same flags.
    ''' </summary>
    Private Sub fp_ImplementSecurities()
        If Session("giCOA_AllowRead") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        ' Merging is grouped with update rights, so a user who cannot update cannot merge either.
        If Session("giCOA_AllowUpdate") = False Then
            lnkUpdate.Enabled = False
            lnkMerge.Enabled = False
        End If
        If Session("giCOA_AllowDelete") = False Then
            lnkDelete.Enabled = False
        End If
        ' New and Save both depend on add rights, because Save inserts a row.
        If Session("giCOA_AllowAddNew") = False Then
            LnkNew.Enabled = False
            lnkSave.Enabled = False
        End If
        If Session("giCOA_AllowPrint") = False Then
            lnkPrint.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Controls the attributes for safty and onsome occastions JAVASCRIPTS
    ''' </summary>
    ''' <remarks></remarks>
    Sub FP_ControlAttributesCOA()
        txtaccBlnc.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtaccBlnc.Attributes.Add("onblur", "javascript:RatesEdited('txtaccBlnc');")
        txtaccBlnc.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtaccname.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtaccno.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        ' The description is held to 95 characters on the client while typing and again when focus
        ' leaves.
        txtaccDescrpsn.Attributes.Add("onkeyup", "javascript:textLimit(this, 95)")
        txtaccDescrpsn.Attributes.Add("onblur", "javascript:textLimit(this, 95)")
        LnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/chart_of_accounts.htm',false);")
    End Sub
    ''' <summary>
    ''' Fills the account type combo from AccountTypeList and resets the parent combo to accounts
    ''' whose AccountTypeID is 0, plus a blank entry. Any error is swallowed and leaves the combos
    ''' as they were.
    ''' </summary>
    Private Sub fp_FillAccountTypesCombo()
        Try
            'Table that will hold all account types
            Dim lsSql As String = String.Empty
            'Only the core account types are in AccountTypeList table

            lsSql = "SELECT AccountTypeID,AccountTypeName FROM AccountTypeList"
            ' One adapter serves both queries; only its SelectCommand text changes for the second
            ' fill.
            Dim lodapadp As New OleDb.OleDbDataAdapter(lsSql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            ' Clearing before Fill keeps rows from piling up when this runs more than once per
            ' request.
            If Not fds_AccList.Tables("AccountTypes") Is Nothing Then
                fds_AccList.Tables("AccountTypes").Clear()
            End If
            lodapadp.Fill(fds_AccList, "AccountTypes")

            DDAcctype.DataSource = fds_AccList.Tables("AccountTypes")
            DDAcctype.DataBind()
            DDAcctype.DataValueField = "AccountTypeID"
            DDAcctype.DataTextField = "AccountTypeName"

            ' Parent candidates are labelled as "ID |. Name"; the AccountID column is the item
            ' value.
            lsSql = "SELECT AccountID,AccountID + ' |. ' + AccountName AS NAME FROM AccountList WHERE AccountTypeID=0"
            lodapadp.SelectCommand.CommandText = lsSql
            If Not fds_AccList.Tables("SubAccount") Is Nothing Then
                fds_AccList.Tables("SubAccount").Clear()
            End If
            lodapadp.Fill(fds_AccList, "SubAccount")
            DDSubAcctOf.DataSource = fds_AccList.Tables("SubAccount")
            DDSubAcctOf.DataBind()
            DDSubAcctOf.DataValueField = "AccountID"
            DDSubAcctOf.DataTextField = "Name"
            DDSubAcctOf.Items.Add("")        ' The 'No selection' thing.
            ' Preselects the blank entry, which callers read as "no parent".
            DDSubAcctOf.SelectedValue = ""

        Catch EX As Exception

        End Try
    End Sub


    '***************************************************************************************
    '* Method       : PopulateRootLevel
    '* Purpose      : Fill the treeview with values at 1st Parent Level ( Asset, Liability etc.)
    '***************************************************************************************

    Private Sub PopulateRootLevel(Optional ByVal pSearchText As String = "", Optional ByVal sortExp As String = "")

        Dim sSQL As String = ""
        Dim folders As New DataTable
        Dim results As New DataTable
        Dim IDs As String = ""
        Dim selectedNode As New TreeNode
        Dim recID1 As String = ""

        ' The current selection is captured before the nodes are cleared, so it can be reselected
        ' by value after the rebuild.
        If Not Me.TreeView1.SelectedNode Is Nothing Then
            selectedNode = Me.TreeView1.SelectedNode
        End If


        ' With no search text, all root accounts are loaded. With search text, the query returns
        ' the roots of every account whose "ID ( Name )" label contains the text.
        If pSearchText = "" Then

            Try
                ' Both provider branches build the same statement, so a provider-specific change
                ' must be made in the matching branch. childnodecount drives lazy loading in
                ' PopulateNodes.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName  + ' ) '  as TText, IsInactive, (SELECT count(*) FROM AccountList "
                    sSql &= " WHERE ParentAccountID=AL.AccountID) AS childnodecount FROM AccountList AL WHERE ParentAccountID IS NULL OR ParentAccountID='' "
                Else
                    sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName  + ' ) '  as TText, IsInactive, (SELECT count(*) FROM AccountList "
                    sSql &= " WHERE ParentAccountID=AL.AccountID) AS childnodecount FROM AccountList AL WHERE ParentAccountID IS NULL OR ParentAccountID='' "
                End If

                ' The sort text is appended only if it is a whole ORDER BY clause of plain or
                ' bracketed column names, each with an optional ASC/DESC; anything else leaves the
                ' default order.
                If sortExp <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(sortExp, "^\s*ORDER\s+BY\s+[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    sSql = sSql + sortExp
                End If
                ' Errors in the query or the tree build are swallowed by the Catch below, leaving
                ' the tree as it was.
                folders = gf_GetDataTable(Session("CnGlobal"), sSql, 1, 50, Session("MaximumRecords"), True)


                If folders.Rows.Count > 0 Then
                    Me.TreeView1.Nodes.Clear()
                    PopulateNodes(folders, Me.TreeView1.Nodes)
                    Me.TreeView1.ExpandAll()
                    Me.TreeView1.ExpandDepth = 10
                    ' Reselects the previously selected account if it is still in the rebuilt
                    ' tree; for a new page the captured node's Value is empty.
                    SelectNodeByValue(Me.TreeView1.Nodes, selectedNode.Value)
                Else
                    Me.TreeView1.Nodes.Clear()
                End If

            Catch ex As Exception
            End Try

        Else
            Try

                ' Quotes are doubled so the search text stays inside the LIKE literal; the match
                ' runs against the same "ID ( Name )" label that the tree shows.
                sSql = "SELECT AccountID FROM AccountList WHERE AccountID + ' ( ' + AccountName  + ' ) ' LIKE '%" + pSearchText.Replace("'", "''") + "%'"
                sSql &= " AND (ParentAccountID IS NOT NULL OR ParentAccountID <> '')"

                results = gf_GetDataTable(Session("CnGlobal"), sSql, 1, 50, Session("MaximumRecords"), True)

                For Each row As DataRow In results.Rows
                    ' Maps each matching child to its top-level ancestor. For example, a match on
                    ' 1011 under 1010 under root 1000 contributes '1000'.
                    recID1 = ff_GetParent(row("AccountID").ToString())
                    IDs &= "'" & recID1 & "'"
                    IDs &= ","
                Next
                If IDs <> "" Then
                    ' Drops the trailing comma so IDs forms a valid IN list, for example
                    ' "'1000','2000'".
                    IDs = IDs.Substring(0, IDs.Length - 1)
                End If

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName  + ' ) '  as TText, IsInactive, (SELECT COUNT(*) FROM AccountList "
                    ' AND binds tighter than OR, so the result is roots whose own label matches,
                    ' plus any account whose ID is in the ancestor list.
                    sSql &= " WHERE ParentAccountID=AL.AccountID) AS childnodecount FROM AccountList AL WHERE ((ParentAccountID IS NULL OR ParentAccountID='' ))"
                    sSql &= " AND  AccountID + ' ( ' + AccountName  + ' ) '  LIKE '%" + pSearchText.Replace("'", "''") + "%'"
                    If IDs <> "" Then
                        ' The IN clause is added only when some child matched, which avoids an
                        ' empty IN ().
                        sSql &= " OR AccountID IN (" & IDs & ")"
                    End If
                Else
                    sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName  + ' ) '  as TText, IsInactive, (SELECT COUNT(*) FROM AccountList "
                    sSql &= " WHERE ParentAccountID=AL.AccountID) AS childnodecount FROM AccountList AL WHERE (ParentAccountID IS NULL OR ParentAccountID='') "
                    sSql &= " AND  AccountID + ' ( ' + AccountName  + ' ) '  LIKE '%" + pSearchText.Replace("'", "''") + "%'"
                    If IDs <> "" Then
                        sSql &= " OR AccountID IN (" & IDs & ")"
                    End If
                End If

                folders = gf_GetDataTable(Session("CnGlobal"), sSql, 1, 50, Session("MaximumRecords"), True)


                ' Unlike the plain load, a search rebuild does not reselect the earlier node.
                If folders.Rows.Count > 0 Then
                    Me.TreeView1.Nodes.Clear()
                    PopulateNodes(folders, Me.TreeView1.Nodes)
                    Me.TreeView1.ExpandAll()
                    Me.TreeView1.ExpandDepth = 10
                Else
                    Me.TreeView1.Nodes.Clear()
                End If

            Catch ex As Exception
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Returns AccountType name based on accounttype id
    ''' </summary>
    ''' <param name="AccountID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fp_GetAccoutTypeName(ByVal AccountID As String)

        Dim lsSql As String = ""
        Dim lsAccountTypeName As String = ""
        ' Looks up the name of an account type; the parameter named AccountID is used as the type
        ' ID in the WHERE clause, and the scalar result is returned as is.
        lsSql = "SELECT AccountTypeName FROM AccountTypeList WHERE AccountTypeID = " & AccountID.Trim() & ";"

        lsAccountTypeName = gf_ExecuteQueryScalar(lsSql, Session("cnGlobal"))

        Return lsAccountTypeName
    End Function
    ''' <summary>
    ''' Adds the child accounts of the given parent account to the parent node
    ''' </summary>
    ''' <param name="parentid"></param>
    ''' <param name="parentNode"></param>
    ''' <remarks></remarks>
    Private Sub PopulateSubLevel(ByVal parentid As String, ByVal parentNode As TreeNode)
        Dim sSql As String = ""

        ' getS child nodes with Parent NODE id = parentid

        Dim folders As New DataTable
        ' Both branches produce the same SQL. The child count in each row lets every child node
        ' also load its own children on demand.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName + ' ) '   AS TText,IsInactive,(SELECT count(*) FROM AccountList "
            sSql &= " WHERE ParentAccountID=AL.AccountID) as childnodecount FROM AccountList AL WHERE ParentAccountID='" & parentid & "'"
        Else
            sSql = "SELECT AccountID, AccountID + ' ( ' + AccountName  + ' ) '  AS TText,IsInactive,(SELECT count(*) FROM AccountList "
            sSql &= " WHERE ParentAccountID=AL.AccountID) as childnodecount FROM AccountList AL WHERE ParentAccountID='" & parentid & "'"
        End If

        Try
            folders = gf_GetDataTable(Session("CnGlobal"), sSql, 1, 50, Session("MaximumRecords"), True)
            ' Children are attached under the expanded node, not at the root.
            PopulateNodes(folders, parentNode.ChildNodes) 'ADDS ANY CHILD NODES TO ROOT NODE
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fill the treeview with values at 1st Parent Level ( Asset, Liability etc.)
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="nodes"></param>
    ''' <remarks></remarks>
    Private Sub PopulateNodes(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)

        ' this sub sets root nodes data and attaches THE TREEVIEWNODE OBJECT TO TREEVIEWS NODES
        ' PARAMETER. dt IS DATATABLE FILLED WITH DATA WHICH WILL BE DISPLAYED IN TREEVIEW
        ' PARAMETER. nodes IS TREEVIEWS NODES PARAMETER. USED IN FUNCTION TO RECEIVE ROOT NODE
        ' AND ATTACH FILLED TREENODE OBJECT TO NODES PARAMETER

        Try
            Dim dr As DataRow
            ' Each row becomes one node with the "ID ( Name )" text and the AccountID as value;
            ' selection and lookups elsewhere rely on that value.
            For Each dr In dt.Rows
                Dim tn As New TreeNode
                tn.Text = dr("TText").ToString()                                    ' get TreeView Text
                tn.Value = dr("AccountID").ToString()                                                'is the node ID
                nodes.Add(tn)                                                       'add treenode object to tree
                ' A node gets an expand marker only when the account has children, and expanding
                ' it raises TreeNodePopulate, which loads the next level.
                tn.PopulateOnDemand = (CType(dr("childnodecount"), Integer) > 0)
            Next
        Catch ex As Exception
        End Try

    End Sub
    Protected Sub TreeView1_TreeNodeDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles TreeView1.TreeNodeDataBound
        ' The tooltip depends on the node's Checked state; nodes built by PopulateNodes never set
        ' Checked, so they fall to the else branch.
        If e.Node.Checked Then
            e.Node.ToolTip.Insert(0, "InActive Account")
        Else
            e.Node.ToolTip = "Active Account"
        End If
    End Sub
    ''' <summary>
    ''' Wrapper sub for sub PopulateSubLevel which adds the child nodes of the expanded node
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub TreeView1_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles TreeView1.TreeNodePopulate

        Try
            ' Lazy load of one level: the expanded node's value is the parent AccountID used in
            ' the child query.
            PopulateSubLevel(e.Node.Value, e.Node)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Sets subaccountof combobox based on accountid selection.
    ''' 'Also sets the update button saying do u want to update the record along with its child records
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub DDAcctype_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDAcctype.SelectedIndexChanged
        ' The adapter is created with empty SQL; its command text is set only in the NEW-mode
        ' branch, before Fill.
        Dim sSql As String = String.Empty
        Dim lodapadp As New OleDb.OleDbDataAdapter(sSql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        Dim lsSQLcount1 As String = ""
        ' Runs first so the opening balance panel follows the new type even when the method exits
        ' early below.
        Call fp_ShowHideOpeningBalance()
        If Session("ACC_MODE") = "EDIT" Then
            ' In EDIT mode the parent list is built from the selected node, so without a selection
            ' the user is told to pick an account and nothing is rebuilt.
            If IsNothing(TreeView1.SelectedNode) Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','To change the account type \nPlease! select your Account ID.' ); </script>")
                Exit Sub
            End If
        End If

        If Session("ACC_MODE") = "EDIT" Then
            ' Rebuilds the parent combo for the new type, excluding the edited account and all its
            ' descendants.
            fp_setSubAccoutnOfCombo()


            If Not IsNothing(TreeView1.SelectedNode) Then
                If TreeView1.SelectedNode.ChildNodes.Count() > 0 Then
                    ' Adds a client confirm to Update only for this response, because Page_Load
                    ' strips the onclick on the next request; fp_UpdateAccount carries the type
                    ' change down to the sub-accounts.
                    lnkUpdate.Attributes.Add("onclick", "javascript: return confirm('There are some sub Accounts under this Account \n Would you Like to Update the Record \n and change the Subaccounts too?');")

                End If
            End If

        Else

            Try

                ' In NEW mode every account of the chosen type may be a parent; the type ID is an
                ' Integer, so CInt fails on a non-numeric value and the catch leaves the combo
                ' unchanged.
                Dim liAccountTypeID As Integer = CInt(DDAcctype.SelectedValue)
                sSql = "SELECT AccountID,AccountID + ' |. ' + AccountName as NAME from accountlist where accounttypeid=" & liAccountTypeID & " "
                lsSQLcount1 = "SELECT COUNT(AccountID) FROM accountlist WHERE accounttypeid=" & liAccountTypeID & " "
                'Getting values to dropDownlist
                If gf_ExecuteQueryScalar(lsSQLcount1, Session("cnGlobal"), "Double") > 0 Then
                    ' The count query runs first so the combo is bound only when there are
                    ' candidates; otherwise it is emptied without even a blank entry.
                    lodapadp.SelectCommand.CommandText = sSql
                    If Not fds_AccList.Tables("SubAccount") Is Nothing Then
                        fds_AccList.Tables("SubAccount").Clear()
                    End If
                    lodapadp.Fill(fds_AccList, "SubAccount")
                    DDSubAcctOf.DataSource = Nothing
                    DDSubAcctOf.DataSource = fds_AccList.Tables("SubAccount")
                    DDSubAcctOf.DataBind()

                    DDSubAcctOf.DataValueField = "AccountID"
                    DDSubAcctOf.DataTextField = "Name"
                    DDSubAcctOf.Items.Add("")        ' The 'No selection' thing.
                    DDSubAcctOf.SelectedValue = ""
                Else
                    ' Leaves no parent choices, so a new account of this type can only be saved at
                    ' root level.
                    DDSubAcctOf.Items.Clear()
                    DDSubAcctOf.DataSource = Nothing
                    DDSubAcctOf.DataBind()

                End If
                ' After a type change in NEW mode, focus moves to the account name field.
                txtaccname.Focus()
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Returns all child nodes for hierarchy under the parent based on its accountid given.
    ''' </summary>
    ''' <param name="pSelectedAccID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ff_GetAllChildNodes(ByVal pSelectedAccID As String) As String


        ' The reader is declared outside the Try so the Finally can close it even when a query
        ' fails partway.
        Dim rdr As IDataReader = Nothing

        Dim CONTAINER As String
        Dim Sql As String
        Dim i As Integer
        Dim lsChildList As New ArrayList
        Dim sArr As StringBuilder = New StringBuilder()
        ' The start account seeds a breadth-first queue; its ID is used for querying but is never
        ' written to the result.
        CONTAINER = pSelectedAccID.Trim()

        'Next we must add in each of the child nodes (ie nodes that are children of the container node)
        i = 1
        lsChildList.Add(CONTAINER)
        Try
            ' lsChildList acts as a growing queue and i is a 1-based cursor into it; the loop ends
            ' once every queued account has been queried for children.
            While lsChildList.Count >= i

                ' Each queued ID is quoted and escaped before being matched as a parent, so each
                ' level is fetched one parent at a time.
                Sql = "SELECT AccountID from AccountList WHERE ParentAccountID = '" & lsChildList(i - 1).ToString().Replace("'", "''") & "';"
                rdr = gf_ExecuteReader(Sql, Session("cnGlobal"))
                While (rdr.Read)
                    ' A found child is queued for its own children and appended to the quoted
                    ' list. For 1000 with children 1010 and 1020, and 1011 under 1010, the result
                    ' is "'1010','1020','1011'".
                    lsChildList.Add(rdr("AccountID"))
                    'load values into stringbuilder variable
                    sArr.Append("'" & rdr("AccountID").ToString().Replace("'", "''") & "',")

                End While
                gp_CloseReader(rdr)
                ' Closing the reader before the next query matters because the loop reuses the
                ' same session connection for each parent.
                i = i + 1
            End While
            'remove the last ','
            If sArr.Length <> 0 Then
                ' Removes the trailing comma so the string can be dropped straight into an IN
                ' (...) clause by callers.
                sArr = sArr.Remove(sArr.Length - 1, 1)
            End If
            ff_GetAllChildNodes = sArr.ToString
        Catch ex As Exception
            ' On any error the result is empty; callers treat empty as "no descendants" and skip
            ' their IN clauses.
            ff_GetAllChildNodes = ""
        Finally
            ' Runs on success and failure alike.
            gp_CloseReader(rdr)
        End Try
    End Function

    ''' <summary>
    ''' Same checks as lnkSave_Click, but the blank-field focus order is type, name, then number.
    ''' </summary>
    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' Or evaluates all three tests; any blank field shows one combined message and stops
        ' before the database is touched.
        If txtaccno.Text.Trim() = "" Or txtaccname.Text.Trim() = "" Or DDAcctype.Text.Trim = "" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Account Type, Account Number and Account Name are required fields. '); </script>")
            If DDAcctype.Text.Trim = "" Then
                DDAcctype.Focus()
            ElseIf txtaccname.Text.Trim = "" Then
                txtaccname.Focus()
            ElseIf txtaccno.Text.Trim = "" Then
                txtaccno.Focus()
            End If
            Exit Sub
        End If
        ' The first query returns no rows and gives the command builder an empty AccountList
        ' schema to insert into; the second counts existing rows with the same account number to
        ' reject duplicates.
        fp_saveAccount("SELECT * FROM AccountList WHERE 1 = 2 ;", "SELECT COUNT(AccountID) FROM AccountList WHERE AccountID = '" & txtaccno.Text.Trim().Replace("'", "''") & "';")

    End Sub
    ''' <summary>
    ''' Validates the required fields and inserts a new account; the opening balance panel is then
    ''' re-evaluated because fp_saveAccount resets the form.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        If txtaccno.Text.Trim() = "" Or txtaccname.Text.Trim() = "" Or DDAcctype.Text.Trim = "" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Account Type, Account Number and Account Name are required fields. '); </script>")
            If DDAcctype.Text.Trim = "" Then
                DDAcctype.Focus()
            ElseIf txtaccno.Text.Trim = "" Then
                txtaccno.Focus()
            ElseIf txtaccname.Text.Trim = "" Then
                txtaccname.Focus()
            End If
            Exit Sub
        End If
        ' The account number is trimmed and quote-escaped so the duplicate count matches exactly
        ' what fp_saveAccount will store.
        fp_saveAccount("SELECT * FROM AccountList WHERE 1 = 2 ;", "SELECT COUNT(AccountID) FROM AccountList WHERE AccountID = '" & txtaccno.Text.Trim().Replace("'", "''") & "';")
        Call fp_ShowHideOpeningBalance()


    End Sub
    ''' <summary>
    ''' 'Updates the accounts meta data including its child nodes for only nodes of same account type
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub fp_UpdateAccount()

        ' Saves the edited account. It cascades the account type to all descendants, updates the
        ' row through positional parameters, and may post an opening balance; lsSql stays empty,
        ' so the tree is reloaded in full at the end.
        Dim lsSql As String = ""
        Dim amt As String
        Dim ExcludeFromBalanceSheet As Int16
        Dim child As String
        Dim sSql As String = ""
        Dim Date1 As Object

        ' Only the name and number are checked here, although the message also names the account
        ' type.
        If txtaccname.Text = "" Or IsNothing(txtaccname.Text) Or txtaccno.Text = "" Or IsNothing(txtaccno.Text) Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Account Type, Account Number and Account Name are required fields. ' ); </script>")
            txtaccname.Focus()
            Exit Sub
        End If
        ' The balance date falls back to today when left blank; the session keeps the converted
        ' value for later use on this screen.
        If txtBalanceDate.Text.Length > 0 Then
            Session("AccountBlncDate") = gf_ConvertDateToString(CDate(txtBalanceDate.Text).Day, CDate(txtBalanceDate.Text).Month, CDate(txtBalanceDate.Text).Year)
            Date1 = Session("AccountBlncDate")
        Else
            Session("AccountBlncDate") = gf_ConvertDateToString(Date.Today.Day, Date.Today.Month, Date.Today.Year)
            Date1 = Session("AccountBlncDate")
        End If
        'Checking excludes yesno
        Try
            ' The LastUpdated literal is built once so the cascade updates and the main update
            ' share one timestamp.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                fs_LastUpdated = "'" & MakeUSDATE(Date.UtcNow, True) & "'"
            Else
                fs_LastUpdated = " #" & MakeUSDATE(Date.UtcNow, True) & "# "
            End If
            ' The cascade runs only when the selected node has loaded children. Without a selected
            ' node this throws, and the Catch below skips the cascade.
            If TreeView1.SelectedNode.ChildNodes.Count() > 0 Then
                Dim liAccountTypeID As Integer = CInt(DDAcctype.SelectedValue)
                sSql = "UPDATE AccountList SET AccountTypeID = " & liAccountTypeID & ",LastUpdated=" & fs_LastUpdated & ""
                sSql = sSql & " WHERE ParentAccountID=?;"
                ' Updates the direct children of the edited account, with the account number bound
                ' to the single ? placeholder.
                ff_ExecuteParameterizedQuery(sSql, txtaccno.Text)

                ' Collects every descendant ID so the next update can reach grandchildren and
                ' deeper levels.
                child = ff_GetAllChildNodes(txtaccno.Text)
                If ((child IsNot Nothing) AndAlso (child <> "")) Then
                    sSql = "UPDATE AccountList SET AccountTypeID = " & liAccountTypeID & ",LastUpdated=" & fs_LastUpdated & ""
                    ' Matching on ParentAccountID IN (descendants) covers every level below the
                    ' direct children; together with the previous update, the whole subtree takes
                    ' the new type.
                    sSql = sSql & " WHERE ParentAccountID IN (" & child & ");"
                    gf_ExecuteQuery(Session("cnGlobal"), sSql)

                End If

            End If
        Catch ex As Exception
        End Try

        Try
            sSql = "Select ExcludeFromBalanceSheet From AccountTypeList Where AccountTypeID=" & CInt(DDAcctype.SelectedValue) & ";"
            ' Takes ExcludeFromBalanceSheet from the chosen type. If the lookup fails, the Int16
            ' stays at 0.
            ExcludeFromBalanceSheet = CShort(gf_ExecuteQueryScalar(sSql, Session("cnGlobal")))

        Catch ex As Exception
        End Try
        sSql = "UPDATE accountlist set "
        ' The first ? is the account type. Values that are cleaned or number-converted are
        ' concatenated into the text, while the type, parent and key go in as parameters.
        sSql = sSql & "AccountTypeID=?, ExcludeFromBalanceSheet=" & ExcludeFromBalanceSheet & ", "
        sSql = sSql & "accountname='" & gf_CleanString(txtaccname.Text) & "',OpenBalance=" & gf_ConvertNumToUSDecimal(txtaccBlnc.Text.Replace(gs_decCurrSym, "")) & ", AccountDesc='" & gf_CleanString(txtaccDescrpsn.Text.Trim()) & "',"
        ' A blank parent writes NULL and leaves out its placeholder; the parameter list below must
        ' skip the parent value in the same case to keep positions aligned.
        If DDSubAcctOf.SelectedValue = "" Then
            sSql = sSql & "ParentAccountID=NULL,"
        Else
            sSql = sSql & "ParentAccountID=?,"
        End If
        ' JET takes #date# literals and other providers take quoted strings; MakeUSDATE formats
        ' the value in both cases.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            sSql = sSql & "OpenBalanceDate = #" & MakeUSDATE(Date1, False) & "#, "
        Else
            sSql = sSql & "OpenBalanceDate = '" & MakeUSDATE(Date1, False) & "',"
        End If


        ' Inactive is stored as -1 for true and 0 for false, the same as in fp_saveAccount.
        If chkinactive.Checked Then
            sSql = sSql & " IsInactive=-1"
        Else
            sSql = sSql & " IsInactive=0"
        End If

        'encrypt
        If txtCardNumber.Text = "" Then
            sSql = sSql & " ,CardNumber = NULL"
        Else
            ' The card number is stored only in its DoEncrypt form; fp_EditMode reverses it with
            ' DoDecrypt for display.
            sSql = sSql & " ,CardNumber = '" & DoEncrypt(txtCardNumber.Text.Trim()) & "'"
        End If
        If txtTaxLine.Text = "" Then
            sSql = sSql & ", TaxLine = NULL "
        Else
            sSql = sSql & ", TaxLine = '" & txtTaxLine.Text.Trim.Replace("'", "''") & "' "
        End If
        sSql = sSql & ",LastUpdated = " & fs_LastUpdated & ""
        ' The last ? is the account key, which matches the last value added to loParams.
        sSql = sSql & " WHERE AccountID=?;"

        Try
            ' OLE DB binds ? by position, so the order type, optional parent, then account number
            ' must follow the placeholders above; for example, a blank parent gives two values for
            ' two placeholders.
            Dim loParams As New ArrayList
            loParams.Add(CInt(DDAcctype.SelectedValue))
            If DDSubAcctOf.SelectedValue <> "" Then
                loParams.Add(DDSubAcctOf.SelectedValue)
            End If
            loParams.Add(txtaccno.Text)
            ff_ExecuteParameterizedQuery(sSql, loParams.ToArray())
        Catch ex As Exception
            ' A failed update is logged, and the method still goes on to the opening balance step
            ' and the tree refresh.
            gp_LogExceptionHandler(ex, False, "")
        End Try


        amt = gf_ConvertNumToUSDecimal(txtaccBlnc.Text.Replace(gs_decCurrSym, ""))
        ' The entered balance is converted to the US format and then back to the global decimal
        ' format before it is compared with zero.
        amt = gf_ConvertUSNumToGlobalDecimal(amt)

        Dim bVoid As Boolean = False
        ' An opening balance is posted only for a nonzero amount on an account with no existing AP
        ' transaction detail on either side; bVoid True skips posting.
        If amt <> 0 Then

            If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM APTransactionDetails WHERE CreditAccountID='" & txtaccno.Text.Trim().Replace("'", "''") & "' OR DebitAccountID='" & txtaccno.Text.Trim().Replace("'", "''") & "';", Session("cnGlobal")) = "0" Then
                bVoid = False
            Else
                bVoid = True
            End If
        Else

            bVoid = True
        End If


        If bVoid = False Then


            ' Adds/Updates the opening balance
            Dim TriggerByVal As String = ""
            ' Only balance sheet accounts get an opening balance transaction; other account types
            ' keep just the OpenBalance column.
            If gf_IsBalanceSheetAccount(TriggerByVal, False, txtaccno.Text.Trim()) Then

                fp_SaveOpeningBalance(txtaccno.Text.Trim())
            End If


        End If
        'Insert values to Chart of Accounts Change history table
        WriteToEventLogFile(Session("gs_UserID").ToString, "Chart of Accounts", "Modify", gf_CleanString(txtaccno.Text.Trim()))

        ' Marks the current node selected again so PopulateRootLevel captures it and restores it
        ' after rebuilding.
        If TreeView1.SelectedValue <> "" Then
            Me.TreeView1.SelectedNode.Selected = True
        End If
        PopulateRootLevel(lsSql)


    End Sub

    ''' <summary>
    ''' Executes a command whose ? placeholders take the given values in order
    ''' </summary>
    Private Function ff_ExecuteParameterizedQuery(ByVal pSql As String, ByVal ParamArray pValues() As Object) As Integer
        ' Runs one non-query on the shared session connection and returns the affected row count,
        ' binding each value to the next ? in order.
        Dim cn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim lbOpened As Boolean = False
        ' Opens the connection only if it is closed, and the Finally closes it only in that case,
        ' so a caller's open connection keeps its state.
        If cn.State <> ConnectionState.Open Then
            cn.Open()
            lbOpened = True
        End If
        Try
            Using cmd As New OleDbCommand(pSql, cn)
                For Each lValue As Object In pValues
                    ' OLE DB ignores parameter names, so the "?" name is just a placeholder and
                    ' only the order of pValues counts.
                    cmd.Parameters.AddWithValue("?", lValue)
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            If lbOpened Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new AccountList row from the form when no account with that number exists, then
    ''' posts any opening balance, logs the change, reloads the tree and clears the form. Errors are
    ''' shown to the user as an alert.
    ''' </summary>
    Private Sub fp_saveAccount(ByVal sSql1 As String, ByVal SQLCount As String)

        Dim row As DataRow
        Dim dsCommandBuilder As OleDbCommandBuilder
        Dim dtChartOfAccounts As DataTable
        Dim sOpenBalanceDate As String
        Dim rdr As IDataReader
        Dim lsAccID As String = ""
        Dim Date1 As Object
        Try

            ' SQLCount returns 0 when the number is free; any other result, 1 for an existing
            ' account, goes to the "already exists" message.
            If gf_ExecuteQueryScalar(SQLCount, Session("cnGlobal")) <> 1 Then

                ' The command builder generates the INSERT from this adapter's SELECT; the "1 = 2"
                ' query supplies only the schema and no rows.
                Dim odaChartOfAccounts As New OleDbDataAdapter(sSql1, CType(Session("CnGlobal"), OleDbConnection))

                dtChartOfAccounts = New DataTable
                dsCommandBuilder = New OleDbCommandBuilder(odaChartOfAccounts)

                odaChartOfAccounts.Fill(dtChartOfAccounts)

                'Add new row in the Datatable
                row = dtChartOfAccounts.NewRow

                sOpenBalanceDate = String.Empty
                'Assigns values from the textbox to the datarow and store in the table

                row("AccountID") = gf_CleanString(txtaccno.Text.Trim())
                ' The type ID goes in as the combo's value string; ToUpper does not change a
                ' numeric value.
                row(AccountListFields.AccountTypeID) = DDAcctype.SelectedValue.ToUpper()
                row("AccountName") = gf_CleanString(txtaccname.Text.Trim())
                ' A blank parent selection is stored as DBNull, making the account a root.
                row("ParentAccountID") = IIf(DDSubAcctOf.SelectedValue = "", DBNull.Value, DDSubAcctOf.SelectedValue)
                row(AccountListFields.AccountDesc) = gf_CleanString(txtaccDescrpsn.Text.Trim())
                ' The balance is stored with the currency symbol removed; the column conversion
                ' happens when the row is written.
                row(AccountListFields.OpenBalance) = txtaccBlnc.Text.Replace(gs_decCurrSym, "")

                ' Same balance date fallback to today as in fp_UpdateAccount.
                If txtBalanceDate.Text.Length > 0 Then
                    Session("AccountBlncDate") = gf_ConvertDateToString(CDate(txtBalanceDate.Text).Day, CDate(txtBalanceDate.Text).Month, CDate(txtBalanceDate.Text).Year)
                    Date1 = Session("AccountBlncDate")
                Else
                    Session("AccountBlncDate") = gf_ConvertDateToString(Date.Today.Day, Date.Today.Month, Date.Today.Year)
                    Date1 = Session("AccountBlncDate")
                End If

                ' DisplayOrder and ExcludeFromBalanceSheet are copied from the account type found
                ' by its visible name; if no row matches, both stay unset.
                rdr = gf_ExecuteReader("SELECT  DisplayOrder, ExcludeFromBalanceSheet FROM AccountTypeList WHERE AccountTypeName='" & DDAcctype.SelectedItem.Text.Trim() & "'", HttpContext.Current.Session("cnGlobal"))

                While rdr.Read()
                    If Not IsDBNull(rdr(0)) Then
                        row("DisplayOrder") = rdr(0)
                    End If

                    If Not IsDBNull(rdr(1)) Then
                        row("ExcludeFromBalanceSheet") = rdr(1)
                    End If

                End While

                If DDSubAcctOf.Text <> "" Then
                    ' The level is computed from the type and parent; a root account is always
                    ' level 0.
                    row("AccountLevel") = gf_GetAccountLevel(DDAcctype.Text.Trim(), DDSubAcctOf.Text, 0)
                Else
                    row("AccountLevel") = 0
                End If

                row(AccountListFields.OpenBalanceDate) = Date1
                'Checking InActive

                If chkinactive.Checked Then
                    row("IsInActive") = -1
                Else
                    row("IsInActive") = 0
                End If
                'System Type is always false when the account is created from Chartofaccounts
                row("IsSystemType") = 0
                'Storing encrypted Card Number to AccountList Table only for the accounttype = Bank or Credit Card
                If DDAcctype.SelectedItem.Text.Trim() = "Credit Card" OrElse DDAcctype.SelectedItem.Text.Trim() = "Bank" Then
                    If txtCardNumber.Text.Trim() <> "" Then
                        row("CardNumber") = DoEncrypt(txtCardNumber.Text.Trim()) & ""
                    End If
                End If
                If txtTaxLine.Text = "" Then
                    row("TaxLine") = DBNull.Value
                Else
                    row("TaxLine") = txtTaxLine.Text.Trim
                End If
                ' LastUpdated is stored in UTC, the same as the literal fp_UpdateAccount writes.
                row("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                'Add the new row to the datatable
                dtChartOfAccounts.Rows.Add(row)
                'Updating the database table with the datatable
                odaChartOfAccounts.Update(dtChartOfAccounts)

                '********** OPENING BALANCES

                Dim TriggerByVal As String = ""
                ' The row must already be in the database before this runs, because the balance
                ' sheet check and the opening balance transaction both look up the account by
                ' number.
                If gf_IsBalanceSheetAccount(TriggerByVal, False, txtaccno.Text.Trim()) Then
                    fp_SaveOpeningBalance(txtaccno.Text.Trim())
                End If


                'Insert values to Chart of Accounts Change history table
                WriteToEventLogFile(Session("gs_UserID").ToString, "Chart of Accounts", "New", gf_CleanString(txtaccno.Text.Trim()))
                ' lsAccID is empty, so the whole root level is reloaded; fp_NewAccount then clears
                ' the form for the next entry.
                PopulateRootLevel(lsAccID)
                fp_NewAccount()

            Else
                ' Reached for duplicate numbers; focus returns to the number so the user can
                ' change it.
                Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Account No. already exists.' ); </script>")
                txtaccno.Focus()
            End If

        Catch ex As Exception
            ' Single quotes in the exception text are escaped so the message stays inside the
            ' JavaScript string literal.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','" + ex.Message.ToString().Replace("'", "\'") + "'); </script>")
        End Try

    End Sub
    ''' <summary>
    ''' Now figure out whether to show save/update button and 
    ''' populate fields with values of the selected treenode
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub TreeView1_SelectedNodeChanged(sender As Object, e As EventArgs) Handles TreeView1.SelectedNodeChanged
        ' Loads the clicked account into the form in EDIT mode, then shows or hides the opening
        ' balance panel for its type.
        fp_EditMode()
        Call fp_ShowHideOpeningBalance()
    End Sub


    ''' <summary>
    ''' Rebuilds the parent combo in EDIT mode with accounts of the selected type, leaving out the
    ''' selected account and all its descendants, so an account can never become a child of itself
    ''' or of its own subtree.
    ''' </summary>
    Sub fp_setSubAccoutnOfCombo()
        Dim sSql As String = String.Empty
        Dim sSQLcount1 As String = ""
        Dim lodapadp As New OleDb.OleDbDataAdapter(sSql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        Dim CONTAINER As String
        Dim Count As Integer

        Try
            ' The descendant list is already quoted and comma-joined, ready for the NOT IN clause
            ' below.
            CONTAINER = ff_GetAllChildNodes(TreeView1.SelectedNode.Value)
            ' The selected ID is escaped here because it is concatenated into the queries as a
            ' literal.
            Dim lsSelectedID As String = TreeView1.SelectedNode.Value.Replace("'", "''")
            Dim liAccountTypeID As Integer = CInt(DDAcctype.SelectedValue)
            'Next we must add in each of the child nodes (ie nodes that are children of the container node)

            If (CONTAINER.Trim.Length > 0) Then

                sSql = "SELECT AccountID,AccountID + ' |. ' + AccountName as NAME from accountlist where accounttypeid=" & liAccountTypeID & " "
                ' Excludes the account itself and its whole subtree. For 1000 with descendants
                ' '1010','1011', none of the three may be picked as a parent.
                sSql &= " and AccountID <> '" & lsSelectedID & "' AND AccountID NOT IN(" & CONTAINER & ")"


                sSQLcount1 = "SELECT COUNT(AccountID) from accountlist where accounttypeid=" & liAccountTypeID & " "
                sSQLcount1 &= "and AccountID <> '" & lsSelectedID & "' AND AccountID NOT IN(" & CONTAINER & ")"
            Else
                'without child we have only parent
                sSql = "SELECT AccountID,AccountID + ' |. ' + AccountName as NAME from accountlist where accounttypeid=" & liAccountTypeID & " "
                ' With no descendants, only the account itself has to be excluded.
                sSql = sSql & "and AccountID <> '" & lsSelectedID & "' "


                sSQLcount1 = "SELECT COUNT(AccountID) from accountlist where accounttypeid=" & liAccountTypeID & " "

                sSQLcount1 = sSQLcount1 & " and AccountID <> '" & lsSelectedID & "' "

            End If

            ' The count decides whether to bind the combo or leave it empty, with no blank entry
            ' when it is empty.
            Count = gf_ExecuteQueryScalar(sSQLcount1, Session("cnGlobal"), "Double")

            If Count > 0 Then

                lodapadp.SelectCommand.CommandText = sSql
                If Not fds_AccList.Tables("SubAccount") Is Nothing Then
                    fds_AccList.Tables("SubAccount").Clear()
                End If
                ' The SubAccount table is cleared before Fill, so fp_FillAccountTypesCombo rows
                ' from the same request do not carry over.
                lodapadp.Fill(fds_AccList, "SubAccount")
                ' Clears any items added outside data binding, such as an earlier blank entry,
                ' before rebinding.
                DDSubAcctOf.Items.Clear()

                DDSubAcctOf.DataSource = Nothing
                DDSubAcctOf.DataSource = fds_AccList.Tables("SubAccount")
                DDSubAcctOf.DataBind()

                DDSubAcctOf.DataValueField = "AccountID"
                DDSubAcctOf.DataTextField = "Name"
                DDSubAcctOf.Items.Add("")        ' The 'No selection' thing.
                DDSubAcctOf.SelectedValue = ""
            Else
                ' No candidates leaves the combo empty, so the account can only stay at root
                ' level.
                DDSubAcctOf.Items.Clear()
                DDSubAcctOf.DataSource = Nothing
                DDSubAcctOf.DataBind()

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Populates fields based on accountid in account list
    ''' </summary>
    ''' <remarks></remarks>
    Sub fp_EditMode()
        ' Reads the selected account into the form and switches the buttons to update mode.
        ' Several fields are read by column position, so the column order of AccountList must stay
        ' AccountID, type, name, parent, description.
        Dim sSql As String = ""
        Dim rdr As IDataReader

        ' DDAcctype_SelectedIndexChanged checks this mode to decide whether to rebuild the parent
        ' list for an existing account.
        Session("ACC_MODE") = "EDIT"

        ' The node value is the AccountID that PopulateNodes stored.
        sSql = "SELECT * FROM AccountList WHERE AccountID = '" & TreeView1.SelectedNode.Value & "';"

        rdr = Nothing
        Try
            rdr = gf_ExecuteReader(sSql, HttpContext.Current.Session("cnGlobal"))
            While rdr.Read()

                ' The type must be set before fp_setSubAccoutnOfCombo runs, because that call
                ' filters parents by DDAcctype.SelectedValue.
                DDAcctype.SelectedValue = rdr(1)
                'Get value to subaccount of combobox
                fp_setSubAccoutnOfCombo()
                ' Concatenating "" turns a DBNull into an empty string.
                txtaccno.Text = (rdr(0) & "")
                hdnAccountNo.Value = rdr(0) & ""
                txtaccname.Text = (rdr(2) & "")
                ' The parent is selected only after the combo has been rebuilt; DBNull maps to the
                ' blank "no parent" entry.
                DDSubAcctOf.SelectedValue = IIf(IsDBNull(rdr(3)), "", rdr(3))
                txtaccDescrpsn.Text = (rdr(4) & "")
                Dim dOpenBalance As Double
                'handle null for open balance
                dOpenBalance = If(rdr(AccountListFields.OpenBalance) Is DBNull.Value, 0, rdr(AccountListFields.OpenBalance))
                ' A null balance shows as zero in the current culture's currency format.
                txtaccBlnc.Text = FormatCurrency(dOpenBalance)
                'If the accounts have an opening balance then make this balance not editable
                If dOpenBalance <> 0 Then
                    ' A nonzero stored balance locks the balance field; a zero balance can still
                    ' be entered later.
                    txtaccBlnc.ReadOnly = True
                Else
                    txtaccBlnc.ReadOnly = False
                End If
                ' Concatenating "" turns the Boolean into a string, which VB then converts back
                ' for Checked.
                chkinactive.Checked = CBool(rdr("IsInActive")) & ""
                ' A null balance date leaves whatever date the field already showed.
                If Not IsDBNull(rdr("OpenBalanceDate")) Then
                    Dim lsopenBalanceDate As Date = CDate(rdr("OpenBalanceDate"))
                    txtBalanceDate.Text = CStr(lsopenBalanceDate)
                End If
                'Decrypt the Account Number to display to the user
                txtCardNumber.Text = DoDecrypt(rdr("CardNumber") & "")

                'To check System type
                Dim lsIsSystemType As String = ""
                ' A null IsSystemType counts as 0, not a system account.
                lsIsSystemType = If(rdr("IsSystemType") IsNot DBNull.Value, rdr("IsSystemType"), 0)

                ' Kept in view state so fp_SetControlsReadOnly can keep system accounts locked on
                ' later postbacks.
                ViewState("IsSystemType") = lsIsSystemType

                'Calling procedure to set the Control's ReadOnly property
                fp_SetControlsReadOnly(False)

                If lsIsSystemType = "-1" Then

                    ' This must come after fp_SetControlsReadOnly(False), which ends by enabling
                    ' the inactive checkbox for every account.
                    chkinactive.Enabled = False
                End If

                txtTaxLine.Text = rdr("TaxLine") & ""

            End While
            gp_CloseReader(rdr)

            ' Edit mode swaps Save for Update; Update and Merge are enabled according to the
            ' update right.
            lnkSave.Enabled = False
            lnkSave.Visible = False
            lnkUpdate.Visible = True
            lnkUpdate.Enabled = Session("giCOA_AllowUpdate")
            lnkMerge.Enabled = Session("giCOA_AllowUpdate")

            'disable editing in primary key in edit mode.
            txtaccno.Enabled = False


            ' Resetting this flag lets the next delete or merge on this account show its confirms
            ' again.
            HttpContext.Current.Session("bMsgShown") = False


        Catch ex As Exception
            ' The exception text goes into the script without escaping.
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','" + ex.Message.ToString() + "'); </script>")
        Finally
            gp_CloseReader(rdr)
        End Try

    End Sub

    Protected Sub cmdNew_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        fp_NewAccount()
    End Sub
    ''' <summary>
    ''' Resets the form and clears the stored system-type flag, so that fp_SetControlsReadOnly
    ''' enables every field.
    ''' </summary>
    Protected Sub LnkNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkNew.Click
        fp_NewAccount()
        Call fp_ShowHideOpeningBalance()
        ViewState("IsSystemType") = Nothing
        fp_SetControlsReadOnly(False)

    End Sub


    ''' <summary>
    ''' Clear the check marks and ready screen for a new account - Set the account type
    ''' </summary>
    ''' <remarks>Issue ID - 5657</remarks>
    Sub fp_NewAccount()

        ' Resets the form for a new account. A parameter in the query string can preselect a combo
        ' index. Errors are swallowed, leaving the form partly reset.
        Try
            ' NEW mode makes a type change list every account of that type as a possible parent.
            Session("ACC_MODE") = "NEW"
            ' Refilling the combos also resets the parent list to the type-0 accounts.
            fp_FillAccountTypesCombo()
            ' Deselecting the node stops PopulateRootLevel from restoring it after the next
            ' reload.
            If TreeView1.SelectedValue <> "" Then
                Me.TreeView1.SelectedNode.Selected = False
            End If

            txtaccno.Text = ""
            txtaccname.Text = ""
            txtaccDescrpsn.Text = ""
            ' The balance starts at "0", which fp_SaveOpeningBalance treats as nothing to post.
            txtaccBlnc.Text = "0"

            DDSubAcctOf.SelectedValue = ""
            chkinactive.Checked = False
            txtaccname.Focus()
            lnkSave.Visible = True
            ' Save is shown but enabled only with add rights, because fp_ImplementSecurities runs
            ' only on the first load.
            lnkSave.Enabled = Session("giCOA_AllowAddNew")
            txtaccBlnc.ReadOnly = False
            pnlAccountEdit.Enabled = True
            ' Update and Merge act on an existing account, so both stay off until a node is
            ' selected.
            lnkUpdate.Enabled = False
            lnkUpdate.Visible = False
            lnkMerge.Enabled = False
            txtaccno.Enabled = True
            txtCardNumber.Text = ""
            txtTaxLine.Text = ""
            'Sets the account type to Credit Card or Bank by default
            'if the URL has the query string NoAccount = true
            If Not (Request.QueryString("NoAccount") Is Nothing) AndAlso Request.QueryString("NoAccount") = "true" Then
                ' The preselection uses fixed combo positions, so it depends on the row order of
                ' AccountTypeList.
                If (Not Request.QueryString("modName") Is Nothing) AndAlso Request.QueryString("modName") = "CreditCard" Then
                    'Set the DD account type to Credit Card
                    DDAcctype.SelectedIndex = 4
                Else
                    'Set the DD account type to Bank
                    DDAcctype.SelectedIndex = 2
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected account after a series of checks: a node must be selected, and the
    ''' account must not be a system type, must not be linked and must have no sub-accounts. A
    ''' linked account leads into the merge confirm flow instead.
    ''' </summary>
    Private Sub fp_DeleteAccount()

        Dim MySQLstring As String = String.Empty
        Dim m_Deletestatus As Int16 = 0
        Dim recID As String = ""
        Dim lsAccID As String = ""
        'Check for record selected
        If TreeView1.SelectedValue = "" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Select a record to delete'); </script>")
            Exit Sub
        End If
        If Not TreeView1 Is Nothing Then
            ' The selected node's value is the AccountID to delete.
            If (Not TreeView1.SelectedNode.Value Is Nothing) Then
                lsAccID = TreeView1.SelectedNode.Value
            End If
        End If

        ' An empty ID does nothing.
        If lsAccID = "" Then

        Else
            'To check whether deleted record is a system type, if it is then do not allow the user to delete
            MySQLstring = "SELECT IsSystemType FROM AccountList WHERE AccountID = '" & lsAccID.Trim() & "';"
            Dim lsIsSystemType As String = gf_ExecuteQueryScalar(MySQLstring, Session("CnGlobal"))
            ' A missing IsSystemType value is treated as "0", a normal account.
            If lsIsSystemType = "" Then
                lsIsSystemType = "0"
            End If
            ' Any non-zero value, such as -1, blocks deletion.
            If lsIsSystemType <> "0" Then
                Alert.Show("You cannot delete a system type account.", "", False, "", Page.Title)
                Exit Sub
            Else
                'To display a alert message if the account is linked
                If ff_IsAccountLinked(lsAccID) Then
                    ' True here covers a block at the closing date, a confirm just queued, or a
                    ' merge window opened; in each case the delete stops.
                    Exit Sub
                End If

            End If

            'get the number of sub accounts from AccountList table
            MySQLstring = "SELECT COUNT(ParentAccountID) FROM AccountList WHERE ParentAccountID = '" & lsAccID.Trim() & "';"
            ' Counts direct children only; any child blocks the delete, so a subtree has to be
            ' removed from the bottom up.
            Dim lsCount As String = gf_ExecuteQueryScalar(MySQLstring, Session("CnGlobal"))

            If lsCount <> "0" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Cannot delete account because of assocaited sub-accounts.\n Delete the sub account(s) first.'); </script>")
                Exit Sub
            End If

            Try
                ' A return status of 0 is the only case treated as success below.
                m_Deletestatus = gf_DeleteRecord(lsAccID.Trim(), "AccountID", "AccountList", Session("gs_DataProvider"), Session("cnGlobal"))

                If m_Deletestatus = 0 Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript>window.status='Data Deleted Successfully';</script>")
                    ' The same account ID is passed as both the old and the new value, with the
                    ' Lost history type.
                    gp_ChangeIDHistoryAddRecord(ChangeIDHistTypeEnum.Lost, "AccountList", lsAccID.Trim(), lsAccID.Trim, Session("gs_UserID").ToString)

                End If
                'Insert values to Chart of Accounts delete history table
                Try
                    ' The event log takes the account number from the form text, not from the
                    ' selected node.
                    WriteToEventLogFile(Session("gs_UserID").ToString, "Chart of Accounts", "Delete", gf_CleanString(txtaccno.Text.Trim()))
                Catch ex As Exception
                End Try
                ' recID is empty, so the full root level is reloaded without the deleted account.
                PopulateRootLevel(recID)

                ' The form goes back to NEW mode whatever the delete status was.
                fp_NewAccount()
            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Updates the account and re-marks the current node selected.
    ''' </summary>
    Protected Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        fp_UpdateAccount()
        If TreeView1.SelectedValue <> "" Then
            Me.TreeView1.SelectedNode.Selected = True
        End If
    End Sub
    Protected Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkUpdate.Click
        fp_UpdateAccount()
    End Sub

    Protected Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        fp_DeleteAccount()

    End Sub
    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkDelete.Click
        fp_DeleteAccount()

    End Sub


    Protected Sub CmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' Registers a client call to LogoutNavigator to close the screen.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Close Window", "<script language=Javascript> LogoutNavigator(); </script>")
    End Sub



    Protected Sub cmdPrint_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        fp_Print()
    End Sub
    Protected Sub lnkPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrint.Click
        fp_Print()
    End Sub

    ''' <summary>
    ''' Prints the Chart of Accounts report from the session's report path with an empty selection
    ''' filter, so no records are filtered out.
    ''' </summary>
    Private Sub fp_Print()

        'Declare local variables
        Dim sSelectionString As String


        Dim lsReportName As String = Session("ReportsPath") & "\Accounting" & "\" & "Chart of Accounts.rpt"
        sSelectionString = ""
        ' Call the procedure to print the reports

        gp_PrintReportWithFilters(lsReportName, sSelectionString, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Takes accountid as Childnodeid and returns parent node
    ''' </summary>
    ''' <param name="pChild"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ff_GetParent(ByVal pChild As String) As String
        ' Climbs the parent links from any account up to its root and returns the root's
        ' AccountID, or "" when the account does not exist. Each level costs one query plus a
        ' recursive call.
        Dim Sql As String = ""
        Dim rdr As String = ""

        If UCase(Session("gs_DataProvider")) = "JET" Then
            ' Returns "ID|Parent", with nulls turned into empty strings; JET needs IIF/ISNULL
            ' because it has no two-argument ISNULL.
            Sql = "SELECT IIF(ISNULL(AccountID),'',AccountID) +'|'+  IIF(ISNULL(ParentAccountID),'',ParentAccountID) FROM Accountlist WHERE AccountID='" & pChild & "';"
        Else
            Sql = "SELECT ISNULL(AccountID,'') +'|'+ ISNULL(ParentAccountID,'') FROM Accountlist WHERE AccountID='" & pChild & "';"
        End If

        rdr = gf_ExecuteQueryScalar(Sql, Session("CnGlobal"))

        ' No row means an unknown account, and an empty string goes back to the caller.
        If rdr = "" Then
            Return ""
        End If


        ' An empty parent part marks the root. For example, "1011|1010" recurses on 1010, then
        ' "1010|1000" recurses on 1000, and "1000|" returns "1000".
        If rdr.Split("|")(1) = "" Then
            Return rdr.Split("|")(0)
        Else
            'Recursive call
            Return ff_GetParent(rdr.Split("|")(1))
        End If
    End Function

    'Saves the opening balance values
    Private Function fp_SaveOpeningBalance(ByVal pAccountNo As String) As Boolean
        ' Posts the form's opening balance as a two-line transaction between the account and an
        ' Opening Balance Equity account, inside one transaction. After commit it adds a
        ' reconciliation and, for deposit types, a deposit record. Both callers in this page
        ' ignore the Boolean result.
        Dim lsTransactionDate As String = ""
        Dim lbCredit As Boolean
        Dim liTransType As Int32
        Dim lsAmt As String
        Dim pTransTypeId As String = ""
        Dim lsAPTransactionID As String
        Dim lsOpenBalEqtyAcID As String = ""

        'must not insert 0 amount in opening balance
        If txtaccBlnc.Text = 0 Then
            ' A zero balance, including the "0" set by fp_NewAccount, posts nothing.
            Exit Function
        End If

        ' The currency symbol is removed so CDbl and CDec can parse the amount below.
        lsAmt = txtaccBlnc.Text.Replace(gs_decCurrSym, "")

        pTransTypeId = ""
        lsTransactionDate = ""
        ' lbCredit is True when the account is reported as a DEBIT account; it picks both the
        ' transaction type lookup and which side the account is posted to.
        lbCredit = gf_IsCreditOrDebitAccount("", False, pAccountNo).ToUpper() = "DEBIT"
        If lbCredit = True Then
            'If Debit account type
            liTransType = gf_GetTransactionType(pAccountNo, "", "", "", 1, False, True, False, False, "")
        Else

            ' The two calls differ only in whether 1 is passed in the fourth or fifth argument.
            liTransType = gf_GetTransactionType(pAccountNo, "", "", 1, "", False, True, False, False, "")
        End If

        ' A -1 result leaves pTransTypeId empty.
        If liTransType <> -1 Then
            pTransTypeId = liTransType
        End If

        ' One GUID identifies the header, both detail rows, the reconciliation link and any
        ' deposit.
        lsAPTransactionID = Guid.NewGuid.ToString()

        Dim cnInsertTrans As System.Data.OleDb.OleDbConnection
        ' The shared session connection is closed and reopened, so the transaction starts on a
        ' freshly opened connection.
        cnInsertTrans = HttpContext.Current.Session("cnGlobal")
        If cnInsertTrans.State = ConnectionState.Open Then cnInsertTrans.Close()
        cnInsertTrans.Open()
        ' Get transaction object from connection
        Using cmdTransaction As OleDb.OleDbTransaction = cnInsertTrans.BeginTransaction(IsolationLevel.ReadCommitted)
            Try

                Dim lsTransactionTypeCount As String = ""
                Dim lsTransactionTypeId As String = ""

                'Checks whether the Opening Balance Equity account exists and, if so, takes its ID into lsOpenBalEqtyAcID

                lsTransactionTypeCount = ""
                lsTransactionTypeCount = "SELECT COUNT(AccountName)"
                lsTransactionTypeCount &= "  FROM AccountList "
                lsTransactionTypeCount &= "  WHERE ((AccountList.AccountName ='Opening Balance Equity') AND (AccountList.AccountTypeID =5));"
                ' Queries in the transaction go through the ...Transaction helpers with
                ' cmdTransaction, so they run inside the open transaction.
                lsTransactionTypeCount = gf_ExecuteQueryScalarTransaction(lsTransactionTypeCount, HttpContext.Current.Session("cnGlobal"), cmdTransaction, False)

                ' The equity account is created only when the count is exactly "0".
                If lsTransactionTypeCount.Trim() = "0" AndAlso Integer.Parse(lsTransactionTypeCount.Trim()) <= 0 Then

                    Dim lsOpenBalanceDate As String = IIf(UCase(Session("gs_DataProvider")) = "SQL", "'" & MakeUSDATE(Now, False).ToString() & "'", "#" & MakeUSDATE(Now, False).ToString() & "#")
                    ' Creates the equity account with fixed ID, type and display order, and with
                    ' the entered amount as its own opening balance.
                    lsTransactionTypeCount = "INSERT INTO AccountList(AccountID,AccountTypeID,AccountName,OpenBalance,IsInActive, OpenBalanceDate, LastUpdated,DisplayOrder ) VALUES ('3000',5,'Opening Balance Equity'," & gf_ConvertNumToUSDecimal(CDbl(lsAmt)) & ",0," & lsOpenBalanceDate & ", " & lsOpenBalanceDate & ",300);"
                    ' A -1 result is treated as a failed insert; Exit Function leaves the Using
                    ' block without Commit.
                    If ff_ExecuteQueryTransaction(lsTransactionTypeCount, cmdTransaction, HttpContext.Current.Session("cnGlobal")) = -1 Then
                        Alert.Show("Please make sure you have account 'Opening Balance Equity' of type 'Equity' in your Chart of Account listing.", "", False, "", Page.Title)
                        fp_SaveOpeningBalance = False
                        Exit Function
                    Else
                        ' Reads back the equity account's ID within the same transaction, so the
                        ' row just inserted is visible.
                        lsOpenBalEqtyAcID = gf_ExecuteQueryScalarTransaction("SELECT AccountID FROM AccountList WHERE AccountName ='Opening Balance Equity';", HttpContext.Current.Session("cnGlobal"), cmdTransaction, False)
                        If lsOpenBalEqtyAcID = "" Then
                            Alert.Show("Please make sure you have account Opening Balance Equity of type Equity in your Chart of Account listing.", "", False, "", Page.Title)
                            fp_SaveOpeningBalance = False
                            Exit Function
                        End If
                    End If
                Else
                    lsOpenBalEqtyAcID = gf_ExecuteQueryScalarTransaction("SELECT AccountID FROM AccountList WHERE AccountName ='Opening Balance Equity';", HttpContext.Current.Session("cnGlobal"), cmdTransaction, False)
                End If

                ' The header amount is always the absolute value, and the sign only picks the
                ' debit and credit sides below.
                Dim lsInsertQuery As String = CStr(ff_GetAPInsertQuery(lsAPTransactionID, pTransTypeId, Nothing, Math.Abs(CDec(lsAmt))))
                ' If the header insert fails, Return leaves the Using block without committing, so
                ' no detail rows are written.
                If ff_ExecuteQueryTransaction(lsInsertQuery, cmdTransaction, HttpContext.Current.Session("cnGlobal")) = -1 Then
                    Return False
                End If

                'Inserting rows into APTransactionDetails table


                Dim lsTransDate = ""

                ' Detail rows use the entered balance date, or today's date when it is blank, the
                ' same as the header.
                If txtBalanceDate.Text <> "" Then
                    lsTransDate = gf_ConvertDateToString(CDate(txtBalanceDate.Text).Day, CDate(txtBalanceDate.Text).Month, CDate(txtBalanceDate.Text).Year)
                Else

                    lsTransDate = System.DateTime.Now.Date.ToString()
                End If
                ' The account is debited when it is a debit account with a positive amount, or a
                ' credit account with a negative one. For example, a debit account with 500 debits
                ' it 500 and credits equity 500.
                If (lbCredit = True AndAlso CDbl(lsAmt) > 0) OrElse (lbCredit = False AndAlso CDbl(lsAmt) < 0) Then


                    'For Debit - debit thisaccountid, Credit openbalequityacoountid
                    gp_InsertIntoAPTransactionDetail(Guid.NewGuid.ToString, lsAPTransactionID, lsTransDate, 20, String.Empty, String.Empty, String.Empty, -1, pAccountNo, String.Empty, String.Empty, Nothing, Math.Abs(CDbl(lsAmt)), Nothing, Now, Session("gs_UserID"), cmdTransaction)
                    ' The offsetting line credits the equity account for the same absolute amount,
                    ' so the pair balances.
                    gp_InsertIntoAPTransactionDetail(Guid.NewGuid.ToString, lsAPTransactionID, lsTransDate, liTransType, String.Empty, String.Empty, String.Empty, 0, String.Empty, lsOpenBalEqtyAcID, String.Empty, Nothing, Nothing, Math.Abs(CDbl(lsAmt)), Now, Session("gs_UserID"), cmdTransaction)
                Else
                    'For credit - credit thisaccountid, Debit openbalequityacoountid
                    gp_InsertIntoAPTransactionDetail(Guid.NewGuid.ToString, lsAPTransactionID, lsTransDate, 20, String.Empty, String.Empty, String.Empty, -1, String.Empty, pAccountNo, String.Empty, Nothing, Nothing, Math.Abs(CDbl(lsAmt)), Now, Session("gs_UserID"), cmdTransaction)
                    ' Mirror case: a credit account with 300 is credited 300 and equity is debited
                    ' 300.
                    gp_InsertIntoAPTransactionDetail(Guid.NewGuid.ToString, lsAPTransactionID, lsTransDate, liTransType, String.Empty, String.Empty, String.Empty, 0, lsOpenBalEqtyAcID, String.Empty, String.Empty, Nothing, Math.Abs(CDbl(lsAmt)), Nothing, Now, Session("gs_UserID"), cmdTransaction)

                End If


                ' Commit comes before the reconciliation and the deposit, so those two steps are
                ' not part of the transaction.
                cmdTransaction.Commit()

                ' The same test decides the side passed to the reconciliation, keeping it in line
                ' with the detail rows written above.
                If (lbCredit = True AndAlso CDbl(lsAmt) > 0) OrElse (lbCredit = False AndAlso CDbl(lsAmt) < 0) Then

                    fp_InitReconiliation(pAccountNo, CDec(lsAmt), True, lsAPTransactionID)
                Else

                    fp_InitReconiliation(pAccountNo, CDec(lsAmt), False, lsAPTransactionID)
                End If

                ' Deposit-type openings also get Deposit and DepositDetails rows tied to the same
                ' transaction ID.
                If pTransTypeId = TransactionType.Deposit Then
                    'Make it a deposit, so that it appears in withdraw funds
                    fp_MakeDeposit(lsAPTransactionID, pAccountNo, Math.Abs(CDbl(lsAmt)), lsOpenBalEqtyAcID)
                End If


            Catch ex As Exception
                Try
                    ' A failed rollback gets its own alert only while the transaction still has a
                    ' connection.
                    cmdTransaction.Rollback()
                Catch excep As OleDb.OleDbException
                    ' Handles errors from the Rollback
                    If Not (cmdTransaction.Connection Is Nothing) Then
                        Alert.Show("An exception of was encountered while attempting to roll back the transaction.", "", False, "", Page.Title)
                    End If
                End Try

                ' The generic failure alert is shown after any exception in the try block, whether
                ' or not the rollback worked.
                Alert.Show("An exception was encountered while inserting the data\nNeither record was written to the database.", "", False, "", Page.Title)
            End Try
        End Using
        ' Reached on success and also after an exception has been handled.
        Return True
    End Function
    ''' <summary>
    ''' Adds a reconciliation record for the opening amount and attaches the transaction's cleared
    ''' detail rows to it. Errors are logged rather than raised, so a failure here does not undo the
    ''' committed transaction.
    ''' </summary>
    Private Sub fp_InitReconiliation(ByVal pAccountID As String, ByVal pAmount As Decimal, ByVal pIsDebit As Boolean, ByVal pAPTransactionID As String)
        Dim lsReconID As Guid
        Dim lsSql As String
        Try


            ' This ID is written to the new Reconciliation row and then stamped on the detail
            ' rows.
            lsReconID = Guid.NewGuid()
            lsSql = "INSERT INTO Reconciliation "
            lsSql = lsSql & "(ReconID,AccountID,StatementDate,TransactionDate,BeginningBalance,EndingBalance,ReconSerial,Debits,Credits,ServiceAccountID,ServiceAmount,InterestAccountID,InterestAmount,FCAccountID,FCAmount,IsDraftRecon) "
            lsSql = lsSql & " VALUES ("

            ' JET takes a {guid {...}} literal and decimal dates; other providers get a quoted
            ' braced GUID and ISO date strings. Statement and transaction dates are both now.
            If Session("gs_DataProvider").ToUpper() = "JET" Then

                lsSql = lsSql & " {guid {" & lsReconID.ToString & "}},"
                lsSql = lsSql & "'" & pAccountID & "',"
                lsSql = lsSql & gf_GetDecimalDate(Now()) & ","
                lsSql = lsSql & gf_GetDecimalDate(Now()) & ","
            Else

                lsSql = lsSql & " '{" & lsReconID.ToString & "}',"
                lsSql = lsSql & "'" & pAccountID & "',"
                lsSql = lsSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
                lsSql = lsSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            End If


            ' The beginning balance is 0 and the ending balance is the amount, so this
            ' reconciliation covers only the opening entry.
            lsSql = lsSql & CStr(0) & ","
            lsSql = lsSql & gf_CleanNumber(Convert.ToDouble(pAmount).ToString()) & ","
            ' ReconSerial is fixed at 1.
            lsSql = lsSql & CStr(1) & ","
            ' The amount goes into Debits or Credits depending on the side, and the other column
            ' is NULL.
            If pIsDebit Then
                lsSql = lsSql & gf_CleanNumber(Convert.ToDouble(pAmount).ToString()) & ","
                lsSql = lsSql & "NULL,"
            Else
                lsSql = lsSql & "NULL,"
                lsSql = lsSql & gf_CleanNumber(Convert.ToDouble(pAmount).ToString()) & ","
            End If


            ' The service, interest and FC account and amount pairs are all NULL.
            lsSql = lsSql & "NULL,NULL,"
            lsSql = lsSql & "NULL,NULL,"
            lsSql = lsSql & "NULL,NULL,"
            lsSql = lsSql & "'" & CStr(2) & "'"

            lsSql = lsSql & ")"
            ' The header has to exist before detail rows point at it.
            gf_ExecuteQuery(Session("cnGlobal"), lsSql)

            ' Add transaction detail to our reconciliation
            lsSql = "UPDATE APTransactionDetails SET ReconID='" & lsReconID.ToString & "' " & _
            " WHERE (IsCleared=-1 OR IsCleared=1) AND " & _
            " APTransactionID="

            ' Only detail rows whose IsCleared is -1 or 1 are linked to the reconciliation; the
            ' transaction ID literal follows the same provider rules as the insert.
            If Session("gs_DataProvider").ToUpper() = "SQL" Then
                lsSql = lsSql & "'" + pAPTransactionID + "';"
            Else
                lsSql = lsSql & "{guid {" & pAPTransactionID + "}};"
            End If


            gf_ExecuteQuery(Session("cnGlobal"), lsSql)

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Insert command for APTranction table
    ''' </summary>
    ''' <param name="pAPTransactionID"></param>
    ''' <param name="pTransType"></param>
    ''' <param name="pPayeeType"></param>
    ''' <param name="pTransactionAmount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ff_GetAPInsertQuery(ByVal pAPTransactionID As String, _
                                         ByVal pTransType As String, _
                                         ByVal pPayeeType As String, _
                                         ByVal pTransactionAmount As Decimal)
        ' Builds the INSERT text for the APTransactionTable header of an opening balance.
        ' pPayeeType is written into the PayeeID column and PayeeType is fixed at 2; the account
        ' from the form is the ParentAccountID.
        Dim lsSql As New System.Text.StringBuilder("INSERT INTO APTransactionTable (APTransactionID,TransactionType,Ref,PayeeID,PayeeType,CheckID,TransactionDate,CreatedOn,TransactionMemo,LastUpdated,LastUpdatedBy,TransactionAmount,ParentAccountID) ")
        Dim lsTransactionDate As String
        Dim lsMemo As String
        lsSql.Append("VALUES (")
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ' GUID literal format depends on the provider, the same as in the other inserts of
            ' this page.
            lsSql.Append(" {guid {" & pAPTransactionID & "}},")
        Else
            lsSql.Append(" '{" & pAPTransactionID & "}',")
        End If

        ' The transaction type is placed unquoted, so it has to be a numeric string.
        lsSql.Append(pTransType & ",")
        lsSql.Append(" NULL ,")
        ' A Nothing pPayeeType becomes an empty quoted string.
        lsSql.Append("'" & pPayeeType & "'," & CStr(2) & ",")
        lsSql.Append(" NULL ,")
        lsTransactionDate = ""
        ' The transaction date is the entered balance date, or today when it is blank, matching
        ' the detail rows.
        If txtBalanceDate.Text <> "" Then
            lsTransactionDate = gf_ConvertDateToString(CDate(txtBalanceDate.Text).Day, CDate(txtBalanceDate.Text).Month, CDate(txtBalanceDate.Text).Year)
        Else
            lsTransactionDate = System.DateTime.Now.Date.ToString()
        End If
        ' The SQL provider takes ISO date strings and other providers take decimal dates; the same
        ' rule applies to CreatedOn and LastUpdated.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            lsSql.Append("'" & gf_ConvertDateToISOFormat(CDate(lsTransactionDate)) & "',")
        Else
            lsSql.Append(gf_GetDecimalDate(CDate(lsTransactionDate)) & ",")
        End If
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            lsSql.Append("'" & gf_ConvertDateToISOFormat(System.DateTime.UtcNow) & "',") 'CreatedOn
        Else
            lsSql.Append(gf_GetDecimalDate(System.DateTime.UtcNow) & ",") 'CreatedOn
        End If
        lsMemo = ""

        ' lsMemo is always empty here, so TransactionMemo is written as NULL.
        lsSql.Append(If(String.IsNullOrEmpty(lsMemo.Trim()), "NULL,", "'" & lsMemo & "',"))
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            lsSql.Append("'" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "',")
        Else
            lsSql.Append(gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ",")
        End If
        lsSql.Append("'" & Session("gs_UserID") & "',")
        ' The amount goes through gf_CleanNumber before it is placed unquoted.
        lsSql.Append(gf_CleanNumber(Convert.ToDouble(pTransactionAmount)) & ",")
        ' Ties the header to the account whose opening balance it records.
        lsSql.Append("'" & Me.txtaccno.Text.Trim().Replace("'", "''") & "'")


        lsSql.Append(");")
        Return lsSql.ToString()


    End Function


    ''' <summary>
    ''' Adds the specified Account to the Bank register
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_MakeDeposit(ByRef pAPID As String, ByRef pDepositToAcId As String, ByRef pDepositAmt As Double, ByRef PDepositFromAcId As String)
        ' Records the opening amount as a deposit into the account, funded from the equity
        ' account. A Deposit header and one DepositDetails row share a new DepositTransactionID,
        ' and the detail row points back to the equity side's transaction detail.
        Dim sSql As String
        Dim lDepositTransID As Guid
        Try

            'consolidated details adding to Deposit and DepositDetails table
            'While inserting a consolidated in Deposit table,  the DepositToAccountID field described as the Deposit To 
            'Account ID, the value contained in that column will be used to pre-populate the Deposit From Account ID 
            'when the consolidated rows are opened up.
            'While inserting a consolidated in DepositDetail table,  the DepositFromAccountID field described
            'as the Deposit from Account ID, this value will not be pre-populated when the consolidated rows 
            'are opened up (37)
            sSql = ""
            ' The header reuses the AP transaction ID, so the deposit and the opening balance
            ' transaction are linked.
            sSql = "INSERT INTO Deposit (APTransactionID,DepositTransactionID,TransactionDate,DepositToAccountID,"
            sSql = sSql & "DepositTotal,CreatedOn,LastUpdated,LastUpdatedBy) "
            sSql = sSql & "VALUES ("

            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSql = sSql & " {guid {" & pAPID & "}},"
            Else
                sSql = sSql & " '{" & pAPID & "}',"
            End If

            ' The new deposit ID joins the header to its single detail row.
            lDepositTransID = Guid.NewGuid()

            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSql = sSql & " {guid {" & lDepositTransID.ToString & "}},"
            Else
                sSql = sSql & " '{" & lDepositTransID.ToString & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If

            ' The deposit goes to the account that received the opening balance.
            sSql = sSql & "'" & pDepositToAcId & "',"
            ' Invariant culture keeps a "." decimal separator regardless of the server culture.
            sSql = sSql & pDepositAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If
            sSql = sSql & "'" & Session("gs_UserID") & "'"
            sSql = sSql & ");"
            ' The header is inserted first because the detail row refers to its
            ' DepositTransactionID.
            Call gf_ExecuteQuery(Session("cnGlobal"), sSql)
            sSql = "INSERT INTO DepositDetails (DepositDetailTransactionID,DepositTransactionID,TransactionDate,DepositFromAccountID,"
            sSql = sSql & "Amount,CreatedOn,LastUpdated,LastUpdatedBy,APTransDetailID) "
            sSql = sSql & "VALUES ("
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSql = sSql & " {guid {" & Guid.NewGuid.ToString & "}},"
            Else
                sSql = sSql & " '{" & Guid.NewGuid.ToString & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Same deposit ID as the header.
                sSql = sSql & " {guid {" & lDepositTransID.ToString & "}},"
            Else
                sSql = sSql & " '{" & lDepositTransID.ToString & "}',"
            End If

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If
            ' The money comes from the Opening Balance Equity account.
            sSql = sSql & "'" & PDepositFromAcId & "',"
            sSql = sSql & pDepositAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = sSql & "'" & gf_ConvertDateToISOFormat(Now()) & "',"
            Else
                sSql = sSql & gf_GetDecimalDate(Now()) & ","
            End If
            sSql = sSql & "'" & Session("gs_UserID") & "'"

            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Looks up the detail line of this transaction that involves the equity account,
                ' on either side, and wraps its ID as a GUID literal for the provider.
                sSql = sSql & " ,{guid {" + gf_ExecuteQueryScalar("SELECT APTransDetailID FROM APTransactionDetails WHERE APTransactionID='" + pAPID + "' AND (CreditAccountID='" + PDepositFromAcId + "' OR DebitAccountID='" + PDepositFromAcId + "')", Session("cnGlobal")) & "}}"
            Else
                sSql = sSql & ", '{" + gf_ExecuteQueryScalar("SELECT APTransDetailID FROM APTransactionDetails WHERE APTransactionID='" + pAPID + "' AND (CreditAccountID='" + PDepositFromAcId + "' OR DebitAccountID='" + PDepositFromAcId + "')", Session("cnGlobal")) & "}'"
            End If

            sSql = sSql & ");"
            Call gf_ExecuteQuery(Session("cnGlobal"), sSql)

        Catch ex As Exception
            ' Failures are logged only; the opening balance transaction is already committed by
            ' then.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles opening balance section on account types included in the list w.r.t. each
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_ShowHideOpeningBalance()
        ' The opening balance panel is hidden when the selected type ID is in this list and shown
        ' for any other type.
        Dim HiddenAccountTypes As String() = {"0", "1", "3", "6", "8", "14", "10", "15"}

        If HiddenAccountTypes.Contains(DDAcctype.SelectedValue) Then
            pnlOpeningBalance.Visible = False
        Else
            pnlOpeningBalance.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Returns true if any trans are there for the account and it is within the closing date period 
    ''' Will return true if it finds any trans ony
    ''' No condition to check if there are really transactions recorded against the specific accountID
    ''' </summary>
    ''' <param name="pAccountID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ff_IsAccountLinked(ByVal pAccountID As String) As Boolean

        ' Decides whether deleting the account has to stop, returning True to stop. It first
        ' checks transaction dates against the closing date, then counts references in related
        ' tables, and for referenced accounts runs the two-step confirm that leads to a merge.
        Dim sSql As String
        Dim dMinDate As String

        Try

            ' An empty ID is never treated as linked.
            If pAccountID = "" Then
                ff_IsAccountLinked = False
                Exit Function
            End If

            sSql = ""


            ' The earliest transaction date for the account across the AP and AR details is
            ' compared with the session closing date.
            sSql = "SELECT Min(MinDate) as MinDate FROM "
            sSql = sSql & " (SELECT Min(TransactionDate) as MinDate "
            sSql = sSql & " FROM APTransactionDetails WHERE ThisAccountID='" & pAccountID & "' "
            sSql = sSql & " UNION SELECT Min(TransactionDate) as MinDate "
            sSql = sSql & " FROM ARTransactionDetails WHERE ThisAccountID='" & pAccountID & "') Q"
            dMinDate = gf_ExecuteQueryScalar(sSql, Session("cnGlobal"))

            If IsDate(dMinDate) Then
                ' An entry on or before the closing date blocks deletion, and no merge is offered.
                If Date.Parse(dMinDate) <= Date.Parse(Session("gs_ClosingDate").ToString()) Then
                    Alert.Show("Account number " & pAccountID & _
                               " cannot be deleted because one or more entry(s) falls within the closing date.", "alert", False, "MID", "Information")
                    Return True
                End If
            End If

            ' Adds up the reference counts from transaction details, projects, time entries,
            ' expense logs, activities, expenses and employees; any nonzero total means the
            ' account is in use.
            sSql = " SELECT SUM(RecordNo) FROM "
            sSql = sSql & " (SELECT Count(ThisAccountID) AS RecordNo"
            sSql = sSql & " FROM APTransactionDetails "
            sSql = sSql & " WHERE ThisAccountID='" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT Count(ThisAccountID) AS RecordNo"
            sSql = sSql & " FROM ARTransactionDetails "
            sSql = sSql & " WHERE ThisAccountID='" & pAccountID & "'"
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT  Count(*) AS RecordNo"
            sSql = sSql & " From Project "
            sSql = sSql & " WHERE IncomeAccountID = '" & pAccountID & "' OR ExpenseAccountID = '" & pAccountID & "' OR ARAccountID = '" & pAccountID & "' OR	LiabilityAccountID = '" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT COUNT(*) AS RecordNo"
            sSql = sSql & " FROM TimeEntry"
            sSql = sSql & " WHERE IncomeAccountID = '" & pAccountID & "' OR ExpenseAccountID = '" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT COUNT(*) AS RecordNo"
            sSql = sSql & " FROM ExpenseLog"
            sSql = sSql & " WHERE IncomeAccountID = '" & pAccountID & "' OR ExpenseAccountID = '" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT COUNT(*) AS RecordNo"
            sSql = sSql & " FROM Activity"
            sSql = sSql & " WHERE IncomeAccountID = '" & pAccountID & "' OR ExpenseAccountID = '" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT COUNT(*) AS RecordNo"
            sSql = sSql & " FROM Expense"
            sSql = sSql & " WHERE IncomeAccountID = '" & pAccountID & "' OR ExpenseAccountID = '" & pAccountID & "' "
            sSql = sSql & " UNION "
            sSql = sSql & " SELECT COUNT(*) AS RecordNo"
            sSql = sSql & " FROM Employee"
            sSql = sSql & " WHERE APAccountID = '" & pAccountID & "'"
            sSql = sSql & ") Q"

            ' Val turns an empty result into 0, so a null sum counts as not linked.
            If Val(gf_ExecuteQueryScalar(sSql, Session("cnGlobal")) & "") <> 0 Then

                ' First pass: no confirm has been answered and hdnMAccount1 is not set, so the
                ' merge confirm is queued and the hidden flag stops it being queued twice.
                If HttpContext.Current.Session("bMsgShown") = False AndAlso hdnMAccount1.Value <> "True" Then
                    hdnMAccount1.Value = True
                    ' The answer is posted back in hdnMergeAccounts, where Page_Load reads it and
                    ' calls fp_DeleteAccount again.
                    Confirm("Account number " & pAccountID & " cannot be deleted as it has some transaction(s) associated with it.\n Would you like to merge it with some other account?", "hdnMergeAccounts", "Confirm", "Ok", "Cancel", "false")
                    ' Returning True makes fp_DeleteAccount stop while the user answers.
                    bCancel = TriState.True
                    Return True
                Else
                    ' OK was pressed, as Page_Load set bCancel False, so the flag is reset and the
                    ' merge flow continues.
                    If bCancel = TriState.False Then
                        HttpContext.Current.Session("bMsgShown") = False

                        ' The delete stops if fp_Merge returns True and goes on if it returns
                        ' False.
                        Return fp_Merge(True)
                    Else
                        ' A Cancel, or a pass where no answer was posted, keeps the account
                        ' undeleted.
                        Return True
                    End If

                End If

            Else
                ' No references and nothing in the closed period, so the delete may go ahead.
                Return False
            End If
        Catch ex As Exception
            ' Any error counts as linked, so the delete stops.
            Return True
        End Try

    End Function
    ''' <summary>
    ''' Proceed to showing the merge accounts shpmegesbox and forward to the actual function to merge
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fp_Merge(Optional isFromDelete As Boolean = True)
        ' Opens the merge window for the account in hdnAccountNo with its type. If the account has
        ' an external link ID, the user is asked to confirm first. System accounts are refused.
        ' Returns False only for a system account, which lets the delete path go on.
        Dim sScript As String
        Dim sAcctDetails As String
        Dim lsUrl As String
        Dim sSql As String
        Try
            ' The merge page gets "AccountID,TypeID" as one comma-joined value.
            sAcctDetails = hdnAccountNo.Value & "," & DDAcctype.SelectedValue
            If (Not hdnAccountNo.Value = "") Then
                sSql = ""
                If Session("gs_DataProvider").ToUpper() = "JET" Then
                    ' Linked is 1 when any of the four external link ID columns is set and 0 when
                    ' all are null; JET uses SWITCH and other providers use CASE.
                    sSql = "Select SWITCH(Not (QBLinkID Is Null AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null),1, (QBLinkID Is Null AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null),0) AS Linked From AccountList Where AccountID ='" & gf_CleanString(hdnAccountNo.Value) & "'"
                Else
                    sSql = "Select Linked = CASE WHEN QBLinkID IS NULL AND ptlinkid Is Null AND  MYOBLinkID Is Null AND SBAlinkID Is Null THEN 0 ELSE 1 END From AccountList Where AccountID ='" & gf_CleanString(hdnAccountNo.Value) & "'"
                End If
                If gf_ExecuteQueryScalar(sSql, Session("cnGlobal")) <> "0" Or gf_ExecuteQueryScalar(sSql, Session("cnGlobal")) <> "0" Then
                    ' First pass for a linked account: the confirm is queued once, guarded by
                    ' hdnMAccount2, and control returns to wait for the answer.
                    If (HttpContext.Current.Session("bMsgShown") = False) AndAlso hdnMAccount2.Value <> "True" Then
                        hdnMAccount2.Value = True

                        ' The hidden field that carries the answer decides where Page_Load sends
                        ' it: hdnMergeAccounts3 goes back to fp_Merge, hdnMergeAccounts2 back to
                        ' the delete.
                        If (isFromDelete = False) Then
                            Confirm("The Account record being merged is linked to Accounting Software. Are you sure you want to merge it?", "hdnMergeAccounts3", "Confirm", "Ok", "Cancel", "false")

                        Else
                            Confirm("The Account record being merged is linked to Accounting Software. Are you sure you want to merge it?", "hdnMergeAccounts2", "Confirm", "Ok", "Cancel", "false")


                        End If


                        ' Returning True here stops the delete path until the answer is posted.
                        bCancel = TriState.True
                        Return True
                    Else


                        ' On the answered pass the flag is reset and execution falls through to
                        ' the system-type check and the window.
                        If bCancel = TriState.False Then
                            HttpContext.Current.Session("bMsgShown") = False


                        ElseIf bCancel = TriState.True Then


                        End If

                    End If

                End If
            End If

            'Added to avoid merge of System type account into some other account
            sSql = "SELECT IsSystemType FROM AccountList WHERE AccountID='" & sAcctDetails.Split(",")(0).Replace("'", "''") & "'"
            ' Checks the account taken from hdnAccountNo, the first part of sAcctDetails.
            Dim lsSystemType As String = gf_ExecuteQueryScalar(sSql, Session("cnGlobal"))
            ' Val treats empty as 0; any non-zero value, such as -1, blocks the merge.
            If Val(lsSystemType & "") <> 0 Then 'when the account is a system type
                Alert.Show("You cannot merge system account into some other account.", "alert", False, "MID", "Information")
                Return False
            End If

            ' The details are URL-encoded into the query string, and the whole URL is then
            ' JavaScript-encoded for the window.open literal.
            lsUrl = "../AccountsPayable/MergeAccounts.aspx?ls_accountdetals=" & HttpUtility.UrlEncode(sAcctDetails)
            sScript = "window.open('" & HttpUtility.JavaScriptStringEncode(lsUrl) & "', 'Merge Accounts', 'width=560,height=300,left=100,top=200,resizable=no');"
            ' A startup script runs after the page loads, opening the merge popup in the browser.
            ClientScript.RegisterStartupScript(Me.GetType(), "script", sScript, True)
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' Errors are logged and still return True, so a delete that led here stops.
            Return True
        End Try


    End Function

    ''' <summary>
    ''' Starts a merge for the selected account; system accounts are skipped before fp_Merge runs.
    ''' </summary>
    Private Sub lnkMerge_Click(sender As Object, e As EventArgs) Handles lnkMerge.Click

        Dim sSql As String = ""
        Dim m_Deletestatus As Int16 = 0
        Dim lsAccID As String = ""
        Dim lsSelRecID As String = ""
        'Check for record selected
        If TreeView1.SelectedValue = "" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(ChartOfAccounts_ChartOfAccounts), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" + Page.Title + "','Select a record to delete'); </script>")
            Exit Sub
        End If

        ' The node value is the AccountID, which matches hdnAccountNo once fp_EditMode has run.
        If Not TreeView1 Is Nothing Then
            If (Not TreeView1.SelectedNode.Value Is Nothing) Then
                lsAccID = TreeView1.SelectedNode.Value
            End If
        End If

        If lsAccID = "" Then

        Else
            'To check whether the account is a system type and not to allow the user to merge if it is a system type account
            sSql = "SELECT IsSystemType FROM AccountList WHERE AccountID = '" & lsAccID.Trim() & "';"
            ' An empty IsSystemType is read as "0".
            Dim lsIsSystemType As String = gf_ExecuteQueryScalar(sSql, Session("CnGlobal"))
            If lsIsSystemType = "" Then
                lsIsSystemType = "0"
            End If
            ' This check stops only on -1, while fp_Merge repeats the check for any non-zero
            ' value.
            If lsIsSystemType = "-1" Then
                Exit Sub
            End If

            ' False marks the call as coming from the merge button, so a link confirm is answered
            ' through hdnMergeAccounts3.
            Call fp_Merge(False)

        End If
    End Sub
    ''' <summary>
    ''' Reloads the whole tree with the sort text from hdnSortExp, which PopulateRootLevel applies
    ''' only if it passes its ORDER BY pattern.
    ''' </summary>
    Private Sub lnkSortByAccountID_Click(sender As Object, e As EventArgs) Handles lnkSortByAccountID.Click
        PopulateRootLevel("", hdnSortExp.Value)
    End Sub

    Private Sub lnkSortByAccountName_Click(sender As Object, e As EventArgs) Handles lnkSortByAccountName.Click
        PopulateRootLevel("", hdnSortExp.Value)
    End Sub

    ''' <summary>
    ''' Depth-first search that selects every node whose value matches; children of a matching node
    ''' are not searched.
    ''' </summary>
    Protected Sub SelectNodeByValue(ByVal Nodes As TreeNodeCollection, ByVal ValueToSelect As String)
        Dim Node As TreeNode
        For Each Node In Nodes
            If Node.Value = ValueToSelect Then
                Node.Select()
            ElseIf Node.ChildNodes.Count > 0 Then
                ' Recursion only follows nodes that already have child nodes loaded, so accounts
                ' not yet populated on demand cannot be found.
                SelectNodeByValue(Node.ChildNodes, ValueToSelect)
            End If

        Next
    End Sub
    ''' <summary>
    ''' True disables every editable field. False enables them, except that a system account
    ''' (IsSystemType -1 in view state) keeps name, type, parent and description disabled.
    ''' </summary>
    Private Sub fp_SetControlsReadOnly(ByVal pFlag As Boolean)

        If pFlag = True Then


            DDAcctype.Enabled = False
            DDSubAcctOf.Enabled = False
            txtBalanceDate.Enabled = False
            txtaccno.Enabled = False
            txtaccname.Enabled = False
            txtaccBlnc.Enabled = False
            txtaccDescrpsn.Enabled = False
            chkinactive.Enabled = False
        Else

            txtBalanceDate.Enabled = True
            txtaccno.Enabled = True
            ' Nothing in view state, as after LnkNew_Click, means a new account, and every field
            ' is enabled.
            If Not ViewState("IsSystemType") Is Nothing Then
                If ViewState("IsSystemType") & "" <> "-1" Then
                    txtaccname.Enabled = True
                    DDAcctype.Enabled = True
                    DDSubAcctOf.Enabled = True
                    txtaccDescrpsn.Enabled = True
                ElseIf ViewState("IsSystemType") & "" = "-1" Then
                    txtaccname.Enabled = False
                    DDAcctype.Enabled = False
                    DDSubAcctOf.Enabled = False
                    txtaccDescrpsn.Enabled = False
                    ' This disable is undone at the end of the method, so callers that need the
                    ' checkbox locked must disable it again afterwards, as fp_EditMode does.
                    chkinactive.Enabled = False
                End If
            Else
                txtaccname.Enabled = True
                DDAcctype.Enabled = True
                DDSubAcctOf.Enabled = True
                txtaccDescrpsn.Enabled = True
            End If
            ' The balance field is enabled for every account, but fp_EditMode's ReadOnly setting
            ' can still lock it.
            txtaccBlnc.Enabled = True
            chkinactive.Enabled = True

        End If

    End Sub

End Class
