Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.HtmlControls
Partial Public Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Copies each grid row's edits back into the account table kept in ViewState, drops rows with
    ''' no account, optionally appends one blank row, then rebinds the grid and refreshes the footer
    ''' total. Nothing happens if the table is not in ViewState. rownumber tracks the DataTable
    ''' index separately from the grid index i, because the table can still hold rows in Deleted
    ''' state that the grid does not show.
    ''' </summary>
    Private Sub AddNewAccountRow(Optional ByVal AddNewRecord As Boolean = False, Optional ByVal isUpdate As Boolean = False)
        Dim intI, i As Integer
        Dim fdt_AccountsSource As DataTable
        Dim rownumber As Short = 0

        If Not (ViewState("fdt_AccountsSource") Is Nothing) Then
            fdt_AccountsSource = ViewState("fdt_AccountsSource")

            Dim drAccount As DataRow
            Dim strAcctID As String
            Dim tbxInactiveAcctClass As TextBox
            If fdt_AccountsSource.Rows.Count > 0 Then
                divVBAccount.Visible = True
                gridVBAccounts.Visible = True
                For i = 0 To gridVBAccounts.Rows.Count - 1
                    ' Skips Deleted rows so that grid row i lines up with the next live table row,
                    ' e.g. table rows [live, Deleted, live] map to grid rows 0 and 1 as table
                    ' indexes 0 and 2.
                    While (fdt_AccountsSource.Rows(rownumber).RowState = DataRowState.Deleted)
                        rownumber = rownumber + 1
                    End While
                    strAcctID = ""
                    ' A row counts as having an account only when the visible account box is
                    ' filled; the ID is then taken from the hidden field, not from the display
                    ' text.
                    If (CType(gridVBAccounts.Rows(i).FindControl("txtAccountID"), TextBox).Text <> "") Then
                        strAcctID = CType(gridVBAccounts.Rows(i).FindControl("hdnRowAccountID"), HiddenField).Value
                    End If
                    If strAcctID = "" Then
                        ''1 row is added that or any row is empty
                        ''delete this row from fdt_AccountsSource
                        fdt_AccountsSource.Rows(rownumber).Delete()
                        ' AcceptChanges removes the deleted row from the table, so the next live
                        ' row moves into this same index; that is why rownumber is not advanced on
                        ' this branch.
                        fdt_AccountsSource.AcceptChanges()
                    Else
                        ' Cell 5 carries the row's existing detail key; an empty cell means the
                        ' row has never been saved, so it gets a fresh GUID.
                        If gridVBAccounts.Rows(i).Cells(5).Text = String.Empty Then 'Primary Key Column in Invisible
                            fdt_AccountsSource.Rows(rownumber).Item("VendorBillDetailID") = System.Guid.NewGuid
                        Else
                            fdt_AccountsSource.Rows(rownumber).Item("VendorBillDetailID") = gridVBAccounts.Rows(i).Cells(5).Text
                        End If
                        fdt_AccountsSource.Rows(rownumber).Item("AccountID") = strAcctID.Trim

                        Dim tbxMemo As TextBox
                        tbxMemo = CType(gridVBAccounts.Rows(i).FindControl("txtMemo"), TextBox)
                        fdt_AccountsSource.Rows(rownumber).Item("TransactionMemo") = mdlGProc.gf_CleanString(tbxMemo.Text)

                        Dim tbxAcctAmount As TextBox
                        tbxAcctAmount = CType(gridVBAccounts.Rows(i).FindControl("txtAccountAmount"), TextBox)
                        ' An empty amount is stored as zero, so the footer total and later saves
                        ' see a number rather than DBNull.
                        If tbxAcctAmount.Text = "" Then
                            fdt_AccountsSource.Rows(rownumber).Item("Amount") = "0"
                        Else
                            fdt_AccountsSource.Rows(rownumber).Item("Amount") = CDbl(mdlGProc.gf_ConvertUSNumToGlobalDecimal(tbxAcctAmount.Text))
                        End If

                        ' With no active class selected, the class comes from the inactive-class
                        ' fields that RowDataBound fills; if the textbox is filled but the hidden
                        ' field is empty, ClassID is left as it was.
                        If CType(gridVBAccounts.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue = "" Then
                            tbxInactiveAcctClass = CType(gridVBAccounts.Rows(i).FindControl("txtACCTInactiveClass"), TextBox)
                            If tbxInactiveAcctClass.Text = "" Then
                                fdt_AccountsSource.Rows(rownumber).Item("ClassID") = System.DBNull.Value
                            ElseIf Not (CType(gridVBAccounts.Rows(i).FindControl("hdnAcctInactiveClass"), HiddenField).Value) = "" Then
                                fdt_AccountsSource.Rows(rownumber).Item("ClassID") = CType(gridVBAccounts.Rows(i).FindControl("hdnAcctInactiveClass"), HiddenField).Value
                            End If
                        Else
                            fdt_AccountsSource.Rows(rownumber).Item("ClassID") = CType(gridVBAccounts.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue
                        End If
                        ' Writing ClassID into cell 6 matters because RowDataBound reads cell 6 to
                        ' preselect the class and to detect inactive classes on the next bind.
                        gridVBAccounts.Rows(i).Cells(6).Text = fdt_AccountsSource.Rows(rownumber).Item("ClassID").ToString
                        ' Audit columns are overwritten on every pass for every row that has an
                        ' account, including CreatedBy and CreatedOn.
                        fdt_AccountsSource.Rows(rownumber).Item("CreatedBy") = Session("gs_UserID")
                        fdt_AccountsSource.Rows(rownumber).Item("LastupdatedBy") = Session("gs_UserID")
                        fdt_AccountsSource.Rows(rownumber).Item("CreatedOn") = Date.UtcNow
                        fdt_AccountsSource.Rows(rownumber).Item("Lastupdated") = Date.UtcNow

                        ' Appending "" turns DBNull into an empty string, so this test is false
                        ' for both null and empty link IDs and true only for a real value, which
                        ' is then cleared.
                        If fdt_AccountsSource.Rows(rownumber).Item("QBLinkID") & "" <> "" Then
                            fdt_AccountsSource.Rows(rownumber).Item("QBLinkID") = System.DBNull.Value
                        End If

                        If fdt_AccountsSource.Rows(rownumber).Item("MYOBLinkID") & "" <> "" Then
                            fdt_AccountsSource.Rows(rownumber).Item("MYOBLinkID") = System.DBNull.Value
                        End If

                        If fdt_AccountsSource.Rows(rownumber).Item("PTLinkID") & "" <> "" Then
                            fdt_AccountsSource.Rows(rownumber).Item("PTLinkID") = System.DBNull.Value
                        End If
                        rownumber = rownumber + 1
                    End If
                Next i
            End If
            ' A blank row is added when asked for, or when every row was removed, so the grid
            ' always has at least one editable line; only its key is set.
            If AddNewRecord OrElse fdt_AccountsSource.Rows.Count = 0 Then
                drAccount = fdt_AccountsSource.NewRow

                drAccount("VendorBillDetailID") = System.Guid.NewGuid
                fdt_AccountsSource.Rows.Add(drAccount)
            End If

            hdnInnerTabSel.Value = "Accounts"
            ViewState("fdt_AccountsSource") = fdt_AccountsSource
            fp_BindGrid(fdt_AccountsSource, gridVBAccounts, "")
            fp_CalCulateTotalAmount()
        End If
    End Sub
    ''' <summary>
    ''' Sums Amount over live rows, skipping DBNull, and shows it in the grid footer using the
    ''' session's decimal places. For example, amounts 10.5, DBNull and 4 give 14.5. If ViewState
    ''' holds no table, the loop throws and the exception is logged while the label keeps its old
    ''' text.
    ''' </summary>
    Private Sub fp_CalCulateTotalAmount()
        Dim tt As DataTable
        Dim s As Double
        Dim i As Integer
        Dim lbl As Label
        Try
            tt = ViewState("fdt_AccountsSource")
            s = 0

            For i = 0 To tt.Rows.Count - 1
                If Not tt.Rows(i).RowState = DataRowState.Deleted Then
                    If Not Information.IsDBNull(tt.Rows(i).Item("Amount")) Then s += tt.Rows(i).Item("Amount")
                End If
            Next
            ' The footer row exists only after the grid has been bound with rows, so the label is
            ' updated only in that case.
            If gridVBAccounts.FooterRow IsNot Nothing Then
                lbl = gridVBAccounts.FooterRow.FindControl("lblgrdTActAmount")
                lbl.Text = FormatCurrency(s, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Clears the account tab completely: hides the panel, drops the ViewState table, binds an
    ''' empty grid and reloads transaction details in new mode before switching the inner tab to new
    ''' items.
    ''' </summary>
    Private Sub ResetVBAccountGrid()
        pnlVBTabs.Visible = False
        ViewState("fdt_AccountsSource") = Nothing
        gridVBAccounts.DataSource = Nothing
        gridVBAccounts.DataBind()

        SetVisibilityCssStyle(gridVBAccounts, False)
        fp_APTransactionDetails(True, "")
        hdnInnerTabSel.Value = "ItemsNew"
    End Sub
    ''' <summary>
    ''' Marks the row whose VendorBillDetailID matches the given GUID string as Deleted and copies
    ''' it into the deleted-accounts table so a later save can see it. Any other live rows with no
    ''' account are removed the same way. Guid.Parse throws if the argument is not a valid GUID.
    ''' </summary>
    Private Sub DeleteAccountRow(ByVal VendorBillDetailID As String)
        Dim dt_AccountsSource As DataTable
        Dim rowNum, intI, i As Integer
        If Not (ViewState("fdt_AccountsSource") Is Nothing) Then
            dt_AccountsSource = ViewState("fdt_AccountsSource")

            ' The deleted-accounts table persists across postbacks in ViewState; on first use it
            ' is an empty clone with the same columns as the source table.
            If (Not ViewState("fdt_DeletedAccounts") Is Nothing) Then
                dt_DeleteAccount = ViewState("fdt_DeletedAccounts")
            Else
                dt_DeleteAccount = dt_AccountsSource.Clone
            End If
            Dim guidVBDetailID As Guid
            If dt_AccountsSource.Rows.Count >= 1 Then
                For rowNum = 0 To dt_AccountsSource.Rows.Count - 1
                    If (dt_AccountsSource.Rows(rowNum).RowState <> DataRowState.Deleted) Then
                        If (CType(dt_AccountsSource.Rows(rowNum)("VendorBillDetailID"), Guid) = Guid.Parse(VendorBillDetailID)) Then
                            ' ImportRow runs before Delete so the copy keeps the row's values and
                            ' its pre-delete state.
                            dt_DeleteAccount.ImportRow(dt_AccountsSource.Rows(rowNum))
                            ' No AcceptChanges here, so the row stays in the table as Deleted; the
                            ' later loops and AddNewAccountRow skip it by RowState.
                            dt_AccountsSource.Rows(rowNum).Delete()
                            Exit For
                        End If
                    End If
                Next
                For i = 0 To dt_AccountsSource.Rows.Count - 1
                    If dt_AccountsSource.Rows.Count > 0 Then
                        If Not dt_AccountsSource.Rows(i).RowState = DataRowState.Deleted Then
                            ' Rows whose AccountID is DBNull or empty are treated as unused blank
                            ' lines and moved to the deleted table as well.
                            If Information.IsDBNull(dt_AccountsSource.Rows(i).Item("AccountID")) OrElse dt_AccountsSource.Rows(i).Item("AccountID") = "" Then
                                dt_DeleteAccount.ImportRow(dt_AccountsSource.Rows(i))
                                dt_AccountsSource.Rows(i).Delete()
                            End If
                        End If
                    End If
                Next
            End If
            hdnInnerTabSel.Value = "Accounts"
            'check if only one row left then it shld be updated for delete.
            If (dt_AccountsSource.Select().Length = 1) Then
                ViewState("UpdateForDelete") = True
            Else
                ViewState("UpdateForDelete") = False
            End If
            ViewState("fdt_AccountsSource") = dt_AccountsSource
            ViewState("fdt_DeletedAccounts") = dt_DeleteAccount

            fp_BindGrid(dt_AccountsSource, gridVBAccounts, "")
        End If
    End Sub
    ''' <summary>
    ''' Prepares each data row of the account grid: wires the client-side account lookup, turns the
    ''' stored account ID and amount into display text, binds the class list and shows the
    ''' inactive-class box when needed.
    ''' </summary>
    Private Sub gridVBAccounts_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridVBAccounts.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim strClassID As String
            Dim lblName As Label = CType(e.Row.FindControl("lblClassName"), Label)
            Dim txtAcctID As TextBox = CType(e.Row.FindControl("txtAccountID"), TextBox)
            Dim imgAcctID As Image = CType(e.Row.FindControl("imgListAccountID"), Image)
            Dim gridDDClass As DropDownList = CType(e.Row.FindControl("ddClassAcct"), DropDownList)
            Dim txtAccountAmount As TextBox = CType(e.Row.FindControl("txtAccountAmount"), TextBox)
            Dim txtInactiveClass As TextBox

            ' GridView renders an empty cell as "&nbsp;", which is stripped so an unset class
            ' yields an empty string.
            strClassID = e.Row.Cells(6).Text.Replace("&nbsp;", "")
            ' The keyup script clears the box if the text contains '[' and then asks the lookup
            ' page for matching BankAccounts entries for this textbox.
            txtAcctID.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','BankAccounts','false','','" + txtAcctID.ClientID & "','undefined','0',false,'',true);")
            txtAcctID.Attributes.Add("autocomplete", "off")
            txtAcctID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + txtAcctID.ClientID + "');")



            ' The full-list popup is passed the currently selected payables account, so the list
            ' reflects that choice at bind time.
            imgAcctID.Attributes("onclick") = "javascript: GetFullList('WC=" & ddAcctPayable.SelectedValue & "&txtBx=WriteCheckBankAccountAP&FromVB=true&ReqObj=0&reqtextbxName=txtAccountID&flts=false','divFullList','" & txtAcctID.ClientID & "');"
            If txtAcctID.Text <> "" Then
                ' The ID is replaced by a display name here; AddNewAccountRow later reads the real
                ' ID from the hidden field, not from this text.
                txtAcctID.Text = GetAccountDisplayName(txtAcctID.Text, False)
            End If


            If txtAccountAmount.Text <> "" Then
                ' The amount is formatted as currency for display; AddNewAccountRow converts it
                ' back with gf_ConvertUSNumToGlobalDecimal before storing.
                txtAccountAmount.Text = FormatCurrency(CType(txtAccountAmount.Text, Double), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If

            'Bind the Class ID
            gridDDClass.DataTextField = "ClassName"
            gridDDClass.DataValueField = "ClassID"
            ' The class list comes from ViewState("ClassIDTable") and is rebound for every row.
            gridDDClass.DataSource = ViewState("ClassIDTable")
            gridDDClass.DataBind()

            gridDDClass.SelectedValue = strClassID

            txtInactiveClass = CType(e.Row.FindControl("txtACCTInactiveClass"), TextBox)
            ' For an inactive class, the ID is kept in the hidden field and its name is shown
            ' read-only, which is the value AddNewAccountRow falls back to when the dropdown is
            ' empty.
            If strClassID <> "" AndAlso mdlGProc.gf_IsClassInActive(strClassID) Then
                CType(e.Row.FindControl("hdnAcctInactiveClass"), HiddenField).Value = strClassID
                txtInactiveClass.Style.Add("display", "block")
                txtInactiveClass.ReadOnly = True
                txtInactiveClass.Text = mdlGProc.gf_GetClassName(strClassID)
            Else
                CType(e.Row.FindControl("hdnAcctInactiveClass"), HiddenField).Value = ""
                txtInactiveClass.Style.Add("display", "none")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves pending grid edits into the table first so that sorting does not lose typed values,
    ''' then rebinds sorted by the clicked column.
    ''' </summary>
    Private Sub gridVBAccounts_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridVBAccounts.Sorting
        AddNewAccountRow(False)
        ' fp_toggle flips on each sort click; grdFrmTE_SortCommand uses the same flag to choose
        ' ascending or descending order.
        fp_toggle = Not fp_toggle
        hdnInnerTabSel.Value = "Accounts"
        If Not (ViewState("fdt_AccountsSource") Is Nothing) Then fp_BindGrid(ViewState("fdt_AccountsSource"), gridVBAccounts, e.SortExpression.ToString)
    End Sub
    ''' <summary>
    ''' Builds the account list query and stores the result table in Session("BankAccounts"). Each
    ''' entry is one string, "AccountID . AccountName |. AccountTypeName". Inactive accounts,
    ''' account type 10 and the session's undeposited-funds account are always excluded.
    ''' </summary>
    Public Sub fp_fillBankAccount(Optional ByVal pAccountID As String = "", Optional ByVal pAccountTypeID As Integer = -1, Optional ByVal pGetBalance As Boolean = False, Optional ByVal filteroption As Integer = 0)
        Dim strSQLQueryString As String

        strSQLQueryString = "SELECT AccountID + ' . ' + AccountName + ' |. ' + AccountTypeName AS ID "
        strSQLQueryString = strSQLQueryString & "FROM AccountList "
        strSQLQueryString = strSQLQueryString & "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        strSQLQueryString = strSQLQueryString & " WHERE IsInActive=0"
        ' filteroption 0 keeps account types 0 and 1; any other value excludes them too.
        If filteroption = 0 Then
            strSQLQueryString = strSQLQueryString + " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "'"
        Else
            strSQLQueryString = strSQLQueryString + " AND  AccountList.AccountTypeID<>10  AND AccountList.AccountTypeID<>1 AND AccountList.AccountTypeID<>0 AND AccountList.AccountID <> '" & HttpContext.Current.Session("cUnDepositedFundAccount") & "'"
        End If

        ' Leaves out the given account, with single quotes doubled so the value stays inside the
        ' SQL string literal.
        If pAccountID <> "" Then strSQLQueryString = strSQLQueryString & " AND AccountID <> '" & Replace(pAccountID, "'", "''") & "'"

        If pAccountTypeID <> -1 Then
            strSQLQueryString = strSQLQueryString & " AND AccountList.AccountTypeID = " & pAccountTypeID
            ' When filtering to type 12, account '12010' is also excluded.
            If pAccountTypeID = 12 Then
                strSQLQueryString = strSQLQueryString & " AND AccountList.AccountID <> '12010'"
            End If
        End If

        strSQLQueryString = strSQLQueryString & " ORDER BY "
        strSQLQueryString = strSQLQueryString & gf_SetAccountOrderBy(False)
        strSQLQueryString = strSQLQueryString & ";"

        ' The query runs on the session's shared OleDb connection and replaces any list stored
        ' earlier.
        Context.Session("BankAccounts") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLQueryString, True)

    End Sub
    Public Sub fp_fillAccountsGrid(ByVal strVendorBillID As String)
        fp_APTransactionDetails(False, strVendorBillID)
    End Sub
    ''' <summary>
    ''' Seeds one blank account line only when the grid is empty; like AddNewAccountRow, it does
    ''' nothing if the table is not in ViewState.
    ''' </summary>
    Private Sub fp_AddDummyRowInAcctGrid()
        If gridVBAccounts.Rows.Count = 0 Then
            AddNewAccountRow(True)
        End If
    End Sub
    ''' <summary>
    ''' Shows the edit items panel and opens the attachment window for the current grid GUID. Type 2
    ''' is used when the session marks a service, otherwise 1. Session("ls_GridGuid") must be set,
    ''' or ToString throws.
    ''' </summary>
    Private Sub lnkAttachmentItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachmentItems.Click
        fp_VisibleItemPanel(True, "ItemsEdit")

        Dim ls_GridGuid As String, ls_js As String

        ls_GridGuid = Session("ls_GridGuid").ToString
        ls_js = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" & ls_GridGuid
        If Session("fs_isService").ToString = "True" Then
            ls_js = ls_js & "&Type=" & 2 & "'"
        Else
            ls_js = ls_js & "&Type=" & 1 & "'"
        End If
        ' The popup script is registered only when a GUID exists, so nothing opens for an unsaved
        ' grid.
        If ls_GridGuid <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "MyWin", ls_js + ",'FileAttach'," & Session("FileLinkingWindowsOpenParams") & ");Wnd.focus()</script>")
        End If
    End Sub
    ''' <summary>
    ''' Only keeps the Items tab selected across the sort postback.
    ''' </summary>
    Private Sub gridVendorBillsItems_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridVendorBillsItems.SortCommand
        hdnInnerTabSel.Value = "Items"
    End Sub
    ''' <summary>
    ''' Confirms the pending save: clears the payment-applied flag, saves the bill and leaves new
    ''' mode.
    ''' </summary>
    Private Sub lnkSaveYes_Click(sender As Object, e As EventArgs) Handles lnkSaveYes.Click
        hdnIsPaymentAplied.Value = "False"
        hdnInnerTabSel.Value = "Items"
        fp_SaveVendorBill()
        Session("NewMode") = False
    End Sub
    ''' <summary>
    ''' Declines the save and reloads the stored bill's items, the previous-bills list at its
    ''' current page and page size, and its account lines, discarding unsaved edits.
    ''' </summary>
    Private Sub lnkSaveNo_Click(sender As Object, e As EventArgs) Handles lnkSaveNo.Click
        hdnIsPaymentAplied.Value = "False"
        hdnInnerTabSel.Value = "Items"
        Session("NewMode") = False
        Dim strVendorBillID As String = Nothing

        strVendorBillID = ViewState("VendorBillGuidID_AsString")

        fp_fillGridVendorBillItems(strVendorBillID, 0)
        fp_fillGridPreviousVendorBill(gridPreviousVBs.CurrentPageIndex, "", CInt(ddRows.SelectedItem.Value))
        fp_fillAccountsGrid(strVendorBillID)

        lnkSave.Visible = True
    End Sub

    ''' <summary>
    ''' Removes rows whose Amount or AccountID is DBNull. The loop runs backwards because each
    ''' delete plus AcceptChanges removes the row and shifts the indexes above it. Whenever a row is
    ''' removed, AcceptChanges commits the whole table, so surviving rows become Unchanged and other
    ''' Deleted rows are dropped.
    ''' </summary>
    Private Sub RemoveNullColumnFromDataTable(ByRef dt As DataTable)
        Dim i As Integer
        For i = dt.Rows.Count - 1 To 0 Step -1
            If dt.Rows(i).RowState <> DataRowState.Deleted Then
                If Information.IsDBNull(dt.Rows(i).Item("Amount")) Then
                    dt.Rows(i).Delete()
                    dt.AcceptChanges()
                Else
                    If Information.IsDBNull(dt.Rows(i).Item("AccountID")) Then
                        dt.Rows(i).Delete()
                        dt.AcceptChanges()
                    End If
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Returns True and shows an alert when another bill, other than VBID, already uses the trimmed
    ''' bill number. ViewState("blnExitSave") records the result so the save can stop. VBID is
    ''' appended as-is, so the caller must pass it already formatted as a SQL literal. Any query
    ''' error returns False and leaves blnExitSave unchanged.
    ''' </summary>
    Private Function ff_IsDuplicateVBNumUpdate(ByVal vbNo As String, ByVal VBID As String) As Boolean
        Dim strSQL As String = ""
        Dim doesVBNumExist As Integer = 0

        strSQL = "SELECT COUNT(VendorBillID) FROM VendorBill WHERE BillNumber='" & Replace(Trim(vbNo), "'", "''") & "'"
        strSQL = strSQL & " And VendorBillID <>" + VBID
        Try
            doesVBNumExist = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"), "Double")
            If doesVBNumExist > 0 Then
                Alert.Show(HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number: " & vbNo.Trim() & " already exists in your company file. Please provide a different " & HttpContext.Current.Session("VNDRCustonLabel") & " Bill Number.", "alert", False, "MID", "Information")
                ViewState("blnExitSave") = True
                Return True
            End If
            ViewState("blnExitSave") = False
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves to the new page and rebinds from the expense table kept in Session; nothing is bound
    ''' if that table is missing.
    ''' </summary>
    Private Sub grdFrmTE_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grdFrmTE.PageIndexChanged
        grdFrmTE.CurrentPageIndex = e.NewPageIndex()
        Dim dt_TE As DataTable

        If Not Session("dtReImbExpenseDataInVB") Is Nothing Then
            dt_TE = CType(Session("dtReImbExpenseDataInVB"), DataTable)

            grdFrmTE.DataSource = dt_TE
            grdFrmTE.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Sorts the session expense table's default view by the clicked column, alternating between
    ''' ascending and descending through fp_toggle. An empty sort expression keeps the view's
    ''' current sort.
    ''' </summary>
    Private Sub grdFrmTE_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grdFrmTE.SortCommand
        Dim tbl As DataView = Nothing

        fp_toggle = Not fp_toggle

        If Not Session("dtReImbExpenseDataInVB") Is Nothing Then
            tbl = DirectCast(Session("dtReImbExpenseDataInVB"), DataTable).DefaultView

            If e.SortExpression.ToString <> "" Then
                If fp_toggle Then
                    tbl.Sort = e.SortExpression.ToString & " ASC"
                Else
                    tbl.Sort = e.SortExpression.ToString & " DESC"
                End If
            End If

            ' DataSource is cleared before the view is assigned again so the grid binds to the
            ' re-sorted view.
            grdFrmTE.DataSource = Nothing
            grdFrmTE.DataSource = tbl
            grdFrmTE.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Returns to page 0 before refilling, so the page index is not beyond the page count after the
    ''' rows per page change.
    ''' </summary>
    Private Sub ddRowsTE_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddRowsTE.SelectedIndexChanged
        grdFrmTE.CurrentPageIndex = 0
        fp_fillTEGrid()
    End Sub
    ''' <summary>
    ''' Opens the memorized-bills window for the current bill. The bill number is URL-encoded; the
    ''' bill GUID from ViewState is inserted as is.
    ''' </summary>
    Private Sub lnkMemorize_Click(sender As Object, e As EventArgs) Handles lnkMemorize.Click
        Dim js As String

        js = "<script language=Javascript> var Wnd=window.open('../Billing/MemorizedInvoicesMain.aspx?CalledFrom=Bills&VBNo=" & HttpUtility.UrlEncode(txtBillNo.Text)
        js = js & "&VBID=" & ViewState("VendorBillGuidID") & "'"

        ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Memorize Bills", js + ",'FileAttach','width=960,height=700,left=100,top=200,resizable=No');Wnd.focus()</script>")
    End Sub
    ''' <summary>
    ''' Deletes any recurring schedule tied to this bill. Returns True when there is nothing to
    ''' delete as well. An invalid GUID or a query error is logged and returns False. Guid.Parse
    ''' also puts the ID into the standard hyphenated form before it is used in the SQL.
    ''' </summary>
    Private Function DeleteMemorizedBill(VBID As String) As Boolean
        Dim strSQLQueryString As String
        Try
            VBID = Guid.Parse(VBID).ToString()
            strSQLQueryString = "SELECT COUNT(*) FROM RecurringSchedules WHERE RecurringSchedules.TransactionId="

            ' The Jet provider takes a {guid {...}} literal; other providers get the GUID as a
            ' braced quoted string.
            If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                strSQLQueryString = strSQLQueryString + " {guid {" + VBID + "}}"
            Else
                strSQLQueryString = strSQLQueryString + " '{" + Replace(VBID, "'", "''") + "}'"
            End If
            If gf_ExecuteQueryScalar(strSQLQueryString, HttpContext.Current.Session("cnGlobal")) > "0" Then
                If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM RecurringSchedules WHERE RecurringSchedules.TransactionId={guid {" & VBID & "}};")
                Else
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "DELETE FROM RecurringSchedules WHERE RecurringSchedules.TransactionId='" & Replace(VBID, "'", "''") & "';")
                End If
            End If
            Return True
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return False
    End Function
End Class
