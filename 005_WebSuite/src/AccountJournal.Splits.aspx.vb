' Manages the split (detail) lines of a transaction selected in the account journal grid. A click
' on the split link checks the ticked row, then fills the nested split grid: it filters the detail
' rows, works out signed amounts, binds the grid, attaches client-side lookups and enforces the
' Accounts Receivable and Accounts Payable required fields. Adding a split appends a blank row to
' the detail table held in session and reopens the splits. The methods share state through
' ViewState keys such as pAPTransactionID, FromAddRow, SplitOperation, AP_AREntryInProcess and
' ShowCol. Flags set before fp_FillChildGrid runs are read and cleared inside it, so the order of
' calls matters. A separate link opens the journal of the transaction's parent account.
Imports BQTimeLock2017Netx64
Imports javascript
Imports BQModuleKeys
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQHtmlControls

Partial Public Class AccountJournal
    Inherits BasePage



#Region " Private Methods "

#Region " Add Row Calls "

    ''' <summary>
    ''' Adds a blank split line to the selected transaction, or rebinds its splits when
    ''' pSortExpression is given. With no ticked row it returns quietly and shows no alert. When
    ''' skipUpdate is False, edits already typed into the child grid are written back to its table
    ''' before anything else.
    ''' </summary>
    Private Sub AddNewSplitRow(Optional ByVal skipUpdate As Boolean = False, Optional pSortExpression As String = "")

        Try

            Dim r1 As DataGridItem = ff_GetSelectedRow()

            r1 = ff_GetSelectedRow()

            If r1 Is Nothing Then


                Return

            End If


            ' The write-back comes first so that the rebind or new row below does not discard
            ' values the user has typed but not yet saved.
            If Not skipUpdate Then

                'Update Current Datatable with Child Grid Data
                fp_UpdateChildGridTable(r1, True)
            End If

            'If a sort expression is provided, bind data on this expression
            If pSortExpression <> "" Then


                ' The sort path only rebinds. No row is added and FromAddRow stays unset, so
                ' fp_FillChildGrid refilters the details and recomputes Amount.
                fp_FillChildGrid(r1, lo_TransactionType, , pSortExpression)

            Else


                ' If the detail table is missing from session, nothing is added and nothing is
                ' rebound.
                If Not IsNothing(Session("APTransactionDetails_AJ")) Then

                    Dim dt As DataTable
                    dt = CType(Session("APTransactionDetails_AJ"), DataTable)

                    Dim dtRow As DataRow
                    dtRow = dt.NewRow

                    Threading.Thread.Sleep(1000)

                    ' The new row gets only LastUpdated. It has no APTransDetailID, so
                    ' fp_UpdateAmountColumn passes over it and leaves its Amount untouched.
                    dtRow("LastUpdated") = Date.UtcNow

                    dt.Rows.Add(dtRow)

                    Session("APTransactionDetails_AJ") = dt
                    ' The table is stored back both in session and in dt_SplitGridDetails.
                    ' fp_FillChildGrid reads the session copy while FromAddRow is set.
                    dt_SplitGridDetails = dt

                    '----------------------------------------
                    'This flag helps when adding new rows and that rows are not reset when row is added to the datatable
                    ViewState("FromAddRow") = True


                    '-----------------------------------------------------------------------
                    'Show gridSplitAccount gird when you click on lnkSplit after lnkAdd
                    If Not (IsNothing(ViewState("pAPTransactionID"))) Then

                        ' The balance is worked out again from the journal's account and the From
                        ' date before the main grid is rebound, so the running balance shown stays
                        ' in step.
                        fdRunningBalance = gf_AccountBalance(ViewState("AccountID_AJ"), txtFromDate.Text)
                        fdOpenningBalance = fdRunningBalance
                        ViewState("fdRunningBalance") = fdRunningBalance

                        fp_BindGrid(CType(Session("fdt_AccountJournal"), DataTable), gridAcctJournal, "")

                        ' Rebinding rebuilds the grid rows. Ticking the row again by the
                        ' remembered ID lets ff_GetSelectedRow inside lnkSplit_Click find it.
                        fp_MakeSelectionForce()

                        ' Passes Nothing for sender and arguments, because the handler reads only
                        ' the grid and ViewState.
                        lnkSplit_Click(Nothing, Nothing)

                    End If

                End If
            End If

        Catch ex As Exception

            ' Any failure is logged and swallowed, so the page renders with whatever state was
            ' reached.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

#End Region

#Region " Detail Grid "

    ''' <summary>
    ''' Returns the ticked row on the current grid page, or Nothing when none is ticked. If several
    ''' are ticked, the last one in grid order wins because the loop does not stop early.
    ''' </summary>
    Private Function ff_GetSelectedRow() As DataGridItem

        Dim pGridRow As DataGridItem = Nothing

        For iTran As Integer = 0 To gridAcctJournal.Items.Count - 1

            If (CType(gridAcctJournal.Items(iTran).FindControl("chkSelect"), CheckBox).Checked) Then
                pGridRow = gridAcctJournal.Items(iTran)
            End If

        Next

        ' The transaction ID is stored only when none is remembered yet. An existing value is kept
        ' until fp_FillChildGrid overwrites it.
        If ViewState("pAPTransactionID") Is Nothing AndAlso pGridRow IsNot Nothing Then

            ViewState("pAPTransactionID") = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)
        End If

        Return pGridRow
    End Function

    ''' <summary>
    ''' Ticks every row on the current page whose APTransactionID matches the remembered ID. It
    ''' never unticks other rows.
    ''' </summary>
    Private Sub fp_MakeSelectionForce()

        For iTran As Integer = 0 To gridAcctJournal.Items.Count - 1

            Dim lsAPTranID As String = mdlGProc.gf_CleanedHTMLDecode(gridAcctJournal.Items(iTran).Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)

            If ViewState("pAPTransactionID") = lsAPTranID Then

                CType(gridAcctJournal.Items(iTran).FindControl("chkSelect"), CheckBox).Checked = True
            End If

        Next
    End Sub


    ''' <summary>
    ''' Visits each page of the journal grid in turn and refills it with fp_FillTransactions. It
    ''' ticks the first row matching the remembered pAPTransactionID, then stops at once.
    ''' </summary>
    Private Sub fp_MakeSelectionForceAccrossPages()

        For l_CurrentPageIndex As Integer = 0 To gridAcctJournal.PageCount - 1

            ' The grid is left on the page holding the match, or on its last page when there is none.
            gridAcctJournal.CurrentPageIndex = l_CurrentPageIndex

            fp_FillTransactions()

            For iTran As Integer = 0 To gridAcctJournal.Items.Count - 1

                Dim lsAPTranID As String = mdlGProc.gf_CleanedHTMLDecode(gridAcctJournal.Items(iTran).Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)

                If ViewState("pAPTransactionID") = lsAPTranID Then

                    CType(gridAcctJournal.Items(iTran).FindControl("chkSelect"), CheckBox).Checked = True
                    Exit Sub
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Shows and fills the nested split grid inside pGridRow, then attaches the client scripts. The
    ''' transaction ID of the row becomes the remembered pAPTransactionID, which later calls use to
    ''' find the row again.
    ''' </summary>
    Private Sub fp_FillChildGrid(ByVal pGridRow As DataGridItem, ByVal ls_TransactionType As mdlAP.TransactionType, Optional ByVal ls_AcctType As String = "", Optional ByVal ls_SortExp As String = "")

        Dim gridSplits As DataGrid = DirectCast(pGridRow.FindControl("gridSplitAccount"), DataGrid)

        SetVisibilityCssStyle(gridSplits, True)

        Dim APTransactionID As String = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)

        ViewState("pAPTransactionID") = Nothing
        ViewState("pAPTransactionID") = APTransactionID

        ' FromAddRow is set only by AddNewSplitRow. In that case the session table is used as it
        ' is, so the freshly added blank row is not filtered away or recalculated. The flag is
        ' cleared so that the next fill takes the normal path.
        If ViewState("FromAddRow") = True Then

            'Exclude parent entries when a new row is added to the datatable
            dt_SplitGridDetails = fp_ExcludeParentEntries(CType(Session("APTransactionDetails_AJ"), DataTable))
            ViewState("FromAddRow") = False
        Else

            'Accounts Grid Filter            
            fp_APDetailsFilter(APTransactionID)

            ' Amount must be worked out after the filter has loaded the rows of this transaction
            ' into dt_SplitGridDetails.
            fp_UpdateAmountColumn(ls_TransactionType, pGridRow)

        End If

        'While the total is being calculated the datagrid column split gets bind with another row
        'When AP_AREntryInProcess is true means we are in proccess of calculating total entries

        If ViewState("AP_AREntryInProcess") IsNot Nothing AndAlso ViewState("AP_AREntryInProcess") = True Then
            'Multiple splits fire :(

        Else
            ' Parent entries are excluded again at bind time, so the shown splits never include
            ' the parent line, whichever path filled the table.
            fp_BindGrid(fp_ExcludeParentEntries(dt_SplitGridDetails), gridSplits, ls_SortExp)
        End If

        ' Scripts are attached even when binding was skipped, so rows already in the grid keep
        ' their lookups and required-field checks.
        fp_BindAJAXToChildGrid(gridSplits, ls_TransactionType, ls_AcctType)

    End Sub

    ''' <summary>
    ''' Fills the Account and Amount columns of each detail row from its debit or credit side. A row
    ''' with no DebitAccountID is treated as a credit line. Whether the amount is negated depends on
    ''' the parent's Increase or Decrease box and on fIsDebitAccount.
    ''' </summary>
    Private Sub fp_UpdateAmountColumn(ByVal parent_TransactionType As mdlAP.TransactionType, ByVal pGridRow As DataGridItem)

        Dim l_IncreaseAmount As String = CType(pGridRow.FindControl("txtIncrease"), TextBox).Text.Trim

        Dim l_DecreaseAmount As String = CType(pGridRow.FindControl("txtDecrease"), TextBox).Text.Trim

        ' Falls back to the journal's account kept in ViewState when the field has not been set on
        ' this request.
        If fAccountID = Nothing Then
            fAccountID = CStr(ViewState("AccountID_AJ"))
        End If

        For j As Integer = 0 To dt_SplitGridDetails.Rows.Count - 1

            ' Rows without a detail ID, such as newly added blank rows, keep whatever Account and
            ' Amount they have.
            If dt_SplitGridDetails.Rows(j)("APTransDetailID") Is System.DBNull.Value Then

                Continue For
            End If

            If dt_SplitGridDetails.Rows(j)("DebitAccountID") Is System.DBNull.Value Then

                dt_SplitGridDetails.Rows(j)("Account") = dt_SplitGridDetails.Rows(j)("CreditAccountID")

                Dim lsAmount As String

                ' For a credit line, the parent box checked is Decrease when the journal account
                ' is a debit account and Increase otherwise. The debit branch below swaps the two.
                If (Not ViewState("fIsDebitAccount") Is Nothing AndAlso ViewState("fIsDebitAccount") = True) Then
                    lsAmount = l_DecreaseAmount
                Else
                    lsAmount = l_IncreaseAmount
                End If

                ' This condition reduces to: parent is GENJRNL, the split's account differs from
                ' this journal's account, the split is not the parent line (20), and the parent amount
                ' chosen above is filled. Only then is the amount negated. Example: GENJRNL with
                ' CreditAmount 250 and the parent Decrease box filled gives Amount -250; otherwise
                ' it gives 250.
                If Not (parent_TransactionType <> mdlAP.TransactionType.GENJRNL OrElse Not (dt_SplitGridDetails.Rows(j)("Account") & "" <> fAccountID And dt_SplitGridDetails.Rows(j)("TransactionType") <> mdlAP.TransactionType.JRNL_PARENT_ENTRY) OrElse Not lsAmount <> "") Then

                    dt_SplitGridDetails.Rows(j)("Amount") = -(CDbl(dt_SplitGridDetails.Rows(j)("CreditAmount").ToString))

                ElseIf Not String.IsNullOrEmpty(dt_SplitGridDetails.Rows(j)("CreditAmount") & "") Then

                    ' When the negation does not apply and CreditAmount is empty or DBNull, Amount
                    ' is left unchanged instead of being set to zero.
                    dt_SplitGridDetails.Rows(j)("Amount") = CDbl(dt_SplitGridDetails.Rows(j)("CreditAmount").ToString)
                End If

            Else

                dt_SplitGridDetails.Rows(j)("Account") = dt_SplitGridDetails.Rows(j)("DebitAccountID")

                Dim lsAmount As String


                ' The mirror of the credit case: a debit line checks the Increase box when the
                ' journal account is a debit account, otherwise Decrease.
                If (Not ViewState("fIsDebitAccount") Is Nothing AndAlso ViewState("fIsDebitAccount") = True) Then
                    lsAmount = l_IncreaseAmount
                Else
                    lsAmount = l_DecreaseAmount
                End If


                ' Same reduced condition as for the credit side, applied to DebitAmount. Example:
                ' GENJRNL, a debit split on another account with DebitAmount 100, and
                ' fIsDebitAccount True with the Increase box filled gives Amount -100. With the
                ' Increase box empty it gives 100. The And here is not short-circuiting, so both
                ' comparisons are always evaluated.
                If Not (parent_TransactionType <> mdlAP.TransactionType.GENJRNL OrElse Not (dt_SplitGridDetails.Rows(j)("Account") & "" <> fAccountID And dt_SplitGridDetails.Rows(j)("TransactionType") <> mdlAP.TransactionType.JRNL_PARENT_ENTRY) OrElse Not lsAmount <> "") Then

                    dt_SplitGridDetails.Rows(j)("Amount") = -(CDbl(dt_SplitGridDetails.Rows(j)("DebitAmount").ToString))


                ElseIf Not String.IsNullOrEmpty(dt_SplitGridDetails.Rows(j)("DebitAmount") & "") Then

                    dt_SplitGridDetails.Rows(j)("Amount") = CDbl(dt_SplitGridDetails.Rows(j)("DebitAmount").ToString)

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Attaches the type-ahead, blur and full-list scripts to the account, project and vendor boxes
    ''' of each split row. It also enforces the Accounts Receivable and Accounts Payable required
    ''' fields. Any exception is logged and ends the rest of the loop.
    ''' </summary>
    Private Sub fp_BindAJAXToChildGrid(ByVal gridChild As DataGrid, ByVal ls_TransactionType As mdlAP.TransactionType, Optional ByVal ls_AcctType As String = "")
        Try
            ' For credit-card journals the Class column is hidden outright.
            If ViewState("fbIsCreditCard") IsNot Nothing AndAlso ViewState("fbIsCreditCard") = True Then
                'there is duplicate class column displayed, added 1 to header index
                GetColumnByHeaderText(gridChild, "Class").Visible = False
            End If


            For l_Row As Integer = 0 To gridChild.Items.Count() - 1

                If gridChild.Items(l_Row).ItemType = ListItemType.Header OrElse gridChild.Items(l_Row).ItemType = ListItemType.Footer Then
                    Continue For
                End If

                'Add Ajax Code To Textboxes                    
                Dim txtSplitAccountID As TextBox = CType(gridChild.Items(l_Row).FindControl("txtSplitAccountID"), TextBox)
                Dim imgSplitAccount As Image = CType(gridChild.Items(l_Row).FindControl("imgListSplitAccountID"), Image)
                Dim hdnSplitAccountID As HiddenField = CType(gridChild.Items(l_Row).FindControl("hdnSplitAccountID"), HiddenField)

                ' The hidden field holds the account ID. The text box shows the display name,
                ' which is rebuilt on every bind.
                If hdnSplitAccountID.Value <> "" Then
                    txtSplitAccountID.Text = mdlAP.GetAccountDisplayName(hdnSplitAccountID.Value, False)
                End If


                txtSplitAccountID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','AJAcccountIDAJAX',false,'','" & txtSplitAccountID.ClientID & "','" & hdnSplitAccountID.ClientID & "','0',true,'',true);")
                txtSplitAccountID.Attributes.Add("autocomplete", "off")
                txtSplitAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtSplitAccountID.ClientID & "')")

                imgSplitAccount.Attributes.Add("onclick", "javascript: GetFullList('WC=" + ViewState("AccountID_AJ") + "&txtBx=WriteCheckBankAccountAP&pfrmAJRegister=true&ReqObj=0&reqtextbxName=" + txtSplitAccountID.ClientID + "&flts=false','divFullList','" + txtSplitAccountID.ClientID + "', false , '" + hdnSplitAccountID.ClientID + "',0 , true,true);")

                ' The account type is kept in a hidden field per row. It is looked up only when
                ' empty, so later binds reuse the stored value.
                Dim lsPayeeAccountType As String = CType(gridChild.Items(l_Row).FindControl("hdnAccountType"), HiddenField).Value

                If lsPayeeAccountType = "" Then

                    lsPayeeAccountType = mdlAP.gf_GetAccountTypeNameofAccount(hdnSplitAccountID.Value)

                    CType(gridChild.Items(l_Row).FindControl("hdnAccountType"), HiddenField).Value = lsPayeeAccountType
                End If

                Dim lsPayeeType As String = CType(gridChild.Items(l_Row).FindControl("hdnPayeeType"), HiddenField).Value


                '------------------------------------------
                'Only fire next step if the Project is required

                fp_BuildAJAXSessions("Project")


                Dim txtSplitProjectID As TextBox = CType(gridChild.Items(l_Row).FindControl("txtSplitProjectID"), TextBox)
                Dim imgSplitProject As Image = CType(gridChild.Items(l_Row).FindControl("imgListSplitProjectID"), Image)

                txtSplitProjectID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','BankSplitProjectTableAJAX',false,'','" & txtSplitProjectID.ClientID & "')")
                txtSplitProjectID.Attributes.Add("autocomplete", "off")
                txtSplitProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtSplitProjectID.ClientID & "')")

                imgSplitProject.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=" & txtSplitProjectID.ClientID & "&EmpMNGR=True&status=1&CRul=False&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmARRegister=true','divFullList','" & txtSplitProjectID.ClientID & "', false , 'noDisplayValue',0 , true);")

                '-------------------------------------

                '-------------------------------------
                'IF Vendor is enabled 
                fp_BuildAJAXSessions("Vendor")

                Dim txtSplitPayeeID As TextBox = CType(gridChild.Items(l_Row).FindControl("txtSplitPayeeID"), TextBox)
                Dim imgSplitPayee As Image = CType(gridChild.Items(l_Row).FindControl("imgListSplitPayeeID"), Image)

                txtSplitPayeeID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','BankSplitVendorTableAJAX',false,'','" & txtSplitPayeeID.ClientID & "')")
                txtSplitPayeeID.Attributes.Add("autocomplete", "off")
                txtSplitPayeeID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtSplitPayeeID.ClientID & "')")

                'pfrmBankRegister=true (pass this parameter so the employees are not loaded)
                imgSplitPayee.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=2&ReqObj=1&reqtextbxName=" & txtSplitPayeeID.ClientID & "&EmpMNGR=True&status=1&CRul=False&flts=false&pfrmBankRegister=true','divFullList','" & txtSplitPayeeID.ClientID & "', false , 'noDisplayValue',0 , true);")


                ' The type is compared in upper case, so the check ignores the case of the stored
                ' name.
                If lsPayeeAccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then

                    'if the control is splitting the entries then dont show error
                    If Not ViewState("SplitOperation") Is Nothing AndAlso ViewState("SplitOperation") = True Then
                        ' The first AR or AP row met during a split operation clears the flag. Any
                        ' later AR or AP row in the same bind is validated as usual.
                        ViewState("SplitOperation") = False

                    Else 'not splitting 

                        'Make sure that old entries get updated with the required field
                        'if these entries were created in QuickBooks
                        'Add code to show the Project ID column and validate that it is filled
                        If ViewState("ShowCol") = True AndAlso hdnARRequiredField.Value = "false" Then

                            ' Giving the column visible styling shows the Project ID column so
                            ' that an older entry can be completed.
                            GetColumnByHeaderText(gridChild, "Project ID").ItemStyle.CssClass = "truncateString clsPaddingText clsVTop"

                            GetColumnByHeaderText(gridChild, "Project ID").HeaderStyle.CssClass = "paddingLeftCol"

                            ViewState("ShowCol") = False
                            txtSplitProjectID.Text = ""
                            hdnARRequiredField.Value = "true"

                            ' This flag makes the next fp_FillChildGrid skip rebinding, so the
                            ' value being entered is not overwritten.
                            ViewState("AP_AREntryInProcess") = True
                        End If

                        If String.IsNullOrEmpty(txtSplitProjectID.Text) Then

                            ' The alert uses the project label held in session, so the wording
                            ' follows the configured term.
                            Alert.Show("Accounts Receivable entries require an associated " & Session("gs_Project_CusLabels_0") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")

                            txtSplitProjectID.Text = ""
                            txtSplitProjectID.Focus()
                            ViewState("ShowCol") = False
                        Else
                            ' Once a project is present, the AR hidden flag returns to "false". On
                            ' a later bind with ShowCol set, the column can then be revealed
                            ' again.
                            hdnARRequiredField.Value = "false"
                        End If

                    End If

                ElseIf lsPayeeAccountType.ToUpper = "ACCOUNTS PAYABLE" Then

                    'if the control is splitting the entries then dont show error
                    If Not ViewState("SplitOperation") Is Nothing AndAlso ViewState("SplitOperation") = True Then
                        ViewState("SplitOperation") = False

                    Else 'not splitting 

                        'Make sure that old entries get updated with the required field
                        'if these entries were created in QuickBooks
                        'Add code to show the Vendor ID column and validate that it is filled
                        If ViewState("ShowCol") = True AndAlso hdnAPRequiredField.Value = "false" Then

                            ' Same reveal as the AR case, applied to the Vendor ID column.
                            GetColumnByHeaderText(gridChild, "Vendor ID").ItemStyle.CssClass = "truncateString clsPaddingText clsVTop"

                            GetColumnByHeaderText(gridChild, "Vendor ID").HeaderStyle.CssClass = "paddingLeftCol"

                            ViewState("ShowCol") = False
                            txtSplitPayeeID.Text = ""
                            hdnAPRequiredField.Value = "true"

                            ' As with AR, this stops the next fill from rebinding the splits while
                            ' the vendor is being supplied.
                            ViewState("AP_AREntryInProcess") = True
                        End If

                        If String.IsNullOrEmpty(txtSplitPayeeID.Text) Then

                            ' The label comes from the session value VNDRCustonLabel, as named
                            ' there.
                            Alert.Show("Accounts Payable entries require an associated " & Session("VNDRCustonLabel") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                            txtSplitPayeeID.Focus()
                            ViewState("ShowCol") = False
                            ViewState("RequiredField") = False
                        Else
                            hdnAPRequiredField.Value = "false"
                        End If

                    End If

                End If


                If (ViewState("fbIsCreditCard") IsNot Nothing AndAlso ViewState("fbIsCreditCard") = False) Then

                End If

            Next
        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub

    ''' <summary>
    ''' Blocks an action on a consolidated entry with an alert. pOperation completes the sentence,
    ''' so "split" gives "cannot be split."
    ''' </summary>
    Private Sub fp_HandleConsolidatedEntries(ByVal pOperation As String)

        Try
            'the transactions proccessed in this code were originally generated as part of a consolidation of deductions.
            'AND it must be reprocessed appropriately or the settlement total will be off.
            'Currently deletion of the transaction (and settlement), and all editing is disabled while research into this point is underway.

            'If it is edited in this system - it messes up the settlement totals
            'If it is edited directly in the QuickBooks system, this also causes the settlement to get out of balance.

            Alert.Show("This is a system consolidated entry and cannot be " & pOperation & ".", "alert", False, "MID", "Information")

            Return

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")

        End Try
    End Sub

    ''' <summary>
    ''' Only sets the hidden flag. The client script reads it and handles navigation for a part
    ''' transaction, and no split grid is bound.
    ''' </summary>
    Private Sub fp_HandlePartTransactions(ByVal pGridRow As DataGridItem)

        hdnPartTransaction.Value = "true" 'navigation operations are handled by client script

    End Sub


#End Region

#End Region

#Region " User Clicks "

    'Handle Click on the link that opens the parent account of the transaction
    Private Sub lnkYesGoParent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkYesGoParent.Click

        ' Opens the journal of the selected transaction's parent account through a registered
        ' client script.
        Try

            Dim lsSQL As String
            Dim r1 As DataGridItem = ff_GetSelectedRow()

            If r1 Is Nothing Then

                Alert.Show("Please select the transaction.", "alert", False, "MID", "Information")

                Return
            End If

            Dim lsTransactionID As String = r1.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
            Dim lsParentAccountID As String = mdlGProc.gf_CleanedHTMLDecode(r1.Cells(gp_GetCellIndex(gridAcctJournal, "ParentAccountID")).Text)

            ' The account type name both selects the kind of journal that opens and serves as the
            ' script key, so one script per account type is registered on a request.
            Dim pAccountTypeName As String = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT AccountTypeName FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID = AccountTypeList.AccountTypeID WHERE AccountID='" & Replace(lsParentAccountID, "'", "''") & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))

            fp_FillTransactions()

            'clicking on back button 
            If lsParentAccountID = ViewState("AccountID_AJ") Then

                ' For the Jet provider the ID goes through Guid.Parse and is written as a guid
                ' literal, so a malformed ID throws and is logged. Other providers get a braced,
                ' quote-escaped string.
                lsSQL = "SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & Guid.Parse(lsTransactionID).ToString("D") & "}}", " '{" & Replace(lsTransactionID, "'", "''") & "}'") & ";"

                lsTransactionID = mdlGDataAccess.gf_ExecuteQueryScalar(lsSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            End If

            ClientScript.RegisterClientScriptBlock(GetType(BankRegister), pAccountTypeName, mdlAP.gf_OpenJournal(pAccountTypeName, lsParentAccountID, lsTransactionID))

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    'Handle Click on the Split detail of the transactions
    Private Sub lnkSplit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSplit.Click

        ' Opens the splits of the ticked transaction, after turning away consolidated entries and
        ' saved part transactions.
        Try


            Dim lsAccountType As String = ""

            Dim r1 As DataGridItem = Nothing

            r1 = ff_GetSelectedRow()

            If r1 Is Nothing Then

                Alert.Show("Please select record first.", "alert", False, "MID", "Information")
                Return
            End If

            ' CBool on the cell text throws if the text cannot be converted. The error is caught
            ' and logged below, and nothing opens.
            Dim lb_IsConsolidatedEntry As Boolean = CBool(gf_CleanedHTMLDecode(r1.Cells(gp_GetCellIndex(gridAcctJournal, "IS_CONSOLIDATED_ENTRY")).Text))

            If (lb_IsConsolidatedEntry) Then

                fp_HandleConsolidatedEntries("split")

            Else

                ' The transaction type is kept in a field, where fp_SplitDetail and AddNewSplitRow
                ' read it later.
                lo_TransactionType = gf_CleanTransactionType(r1.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)

                Dim lb_IsSavedTransaction As Boolean = CBool(gf_CleanedHTMLDecode(r1.Cells(gp_GetCellIndex(gridAcctJournal, "IsSavedTransaction")).Text))

                Dim lb_IsPartTransaction As Boolean = CBool(gf_CleanedHTMLDecode(r1.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text))

                lsAccountType = mdlAP.gf_GetAccountTypeNameofAccount(DirectCast(r1.FindControl("hdnAccountID"), HiddenField).Value)


                ' Only a saved transaction that is also a part transaction goes to the client-side
                ' path. An unsaved part transaction still shows its splits.
                If lb_IsSavedTransaction Then

                    If lb_IsPartTransaction Then

                        fp_HandlePartTransactions(r1)
                        Return
                    End If
                End If

                fp_SplitDetail(r1)
            End If

        Catch ex As Exception

            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Marks a split operation so that the first AR or AP row of this bind shows no required-field
    ''' alert. It then fills the child grid with the default account type and no sort.
    ''' </summary>
    Private Sub fp_SplitDetail(ByVal pGridRow As DataGridItem)


        ViewState("SplitOperation") = True

        fp_FillChildGrid(pGridRow, lo_TransactionType)


    End Sub

#End Region

End Class
