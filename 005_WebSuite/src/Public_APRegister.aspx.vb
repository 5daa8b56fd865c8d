' Manages the split lines of the row selected in the AP register grid. It wires client-side lookup
' scripts onto each child grid row, copies edited split values back into a session DataTable, and
' records the transaction once the account, amount and balance checks pass. The parent row's Type
' cell decides which child grid (gridSplitAccount or gridSplitItems) is used, and which columns
' and lookups are shown. Split details live in Session("dt_VenvorBillDetails") and are mirrored
' into the dt_VenvorBillDetails field. UpdateSplitGrid sets the AccountMissing, AmountMissing and
' DeleteLineItemOperation flags and fd_TotalSplitLineItemAmount, and fp_RecordTransaction reads
' them straight afterwards, so the sync must run before those checks.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Linq
Imports System.Web.UI.WebControls
Imports WebSuite.BQENUMS

Partial Public Class APRegister
    Inherits BasePage

#Region "Local Variable Declaration"
#End Region

#Region "AP Split Entry"

    ''' <summary>
    ''' First hides columns for the transaction type, then walks the child rows. Each row gets its
    ''' account display name and the account lookup scripts. BillCredit rows also get project
    ''' lookups, and the three journal types get payee lookups and a bound class dropdown. Any
    ''' exception is logged and swallowed, so a row missing one of these controls stops the wiring
    ''' for that row and every row after it.
    ''' </summary>
    Private Sub fp_BindAJAXToChildGrid(gridChild As DataGrid, ls_TransactionType As mdlAP.TransactionType)
        Try
            fp_VisibleColBasedOnTransType(gridChild, ls_TransactionType)
            For n As Integer = 0 To gridChild.Items.Count - 1
                Dim txtSplitAccountID As TextBox
                Dim imgListSplitAccountID As Web.UI.WebControls.Image
                Dim hdnSplitAccountID As HiddenField

                If gridChild.Items(n).ItemType <> ListItemType.Header AndAlso gridChild.Items(n).ItemType <> ListItemType.Footer Then
                    txtSplitAccountID = gridChild.Items(n).FindControl("txtSplitAccountID")
                    imgListSplitAccountID = gridChild.Items(n).FindControl("imgListSplitAccountID")
                    hdnSplitAccountID = gridChild.Items(n).FindControl("hdnSplitAccountID")
                    ' An empty hidden ID leaves whatever text is already in the box untouched.
                    If hdnSplitAccountID.Value <> "" Then
                        txtSplitAccountID.Text = mdlAP.GetAccountDisplayName(hdnSplitAccountID.Value, False)
                    End If

                    ' The textbox and hidden-field client IDs are embedded in the script so a
                    ' chosen account's text and ID are written back into this specific row rather
                    ' than another one.
                    txtSplitAccountID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','APAcccountIDAJAX',false,'','" & txtSplitAccountID.ClientID & "','" & hdnSplitAccountID.ClientID & "','0',true,'',true);")
                    txtSplitAccountID.Attributes.Add("autocomplete", "off")
                    txtSplitAccountID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" + txtSplitAccountID.ClientID + "')")
                    imgListSplitAccountID.Attributes.Add("onclick", "javascript: GetFullList('WC=" + Session("APAccountID") + "&txtBx=WriteCheckBankAccountAP&pfrmARRegister=true&ReqObj=0&reqtextbxName" + txtSplitAccountID.ClientID + "=txtAccountID&flts=false','divFullList','" + txtSplitAccountID.ClientID + "', false , '" + hdnSplitAccountID.ClientID + "',0 , true,true);")
                    If ls_TransactionType = mdlAP.TransactionType.BillCredit Then
                        ' The project table is rebuilt into session for every BillCredit row; the
                        ' keyup script names the same key, APSplitProjectTableAJAX, that
                        ' fp_BuildAJAXSessions fills.
                        fp_BuildAJAXSessions()
                        Dim txtSplitProjectID As TextBox
                        Dim imgListSplitProjectID As Web.UI.WebControls.Image
                        txtSplitProjectID = gridChild.Items(n).FindControl("txtSplitProjectID")
                        imgListSplitProjectID = gridChild.Items(n).FindControl("imgListSplitProjectID")
                        txtSplitProjectID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','APSplitProjectTableAJAX',false,'','" & txtSplitProjectID.ClientID & "')")
                        txtSplitProjectID.Attributes.Add("autocomplete", "off")
                        txtSplitProjectID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtSplitProjectID.ClientID & "')")
                        imgListSplitProjectID.Attributes.Add("onclick", "JavaScript:GetFullList('txtBx=1&ReqObj=1&reqtextbxName=" & txtSplitProjectID.ClientID & "&EmpMNGR=True&status=1&CRul=False&flts=false&SkipEmployeeControl=" & Session("giVB_SkipEmployeeControl") & "&pfrmARRegister=true','divFullList','" & txtSplitProjectID.ClientID & "', false , 'noDisplayValue',0 , true);")
                    ElseIf ls_TransactionType = mdlAP.TransactionType.GENJRNL Or ls_TransactionType = mdlAP.TransactionType.GENJRNL_Accrual Or ls_TransactionType = mdlAP.TransactionType.GENJRNL_Cash Then
                        ' Passing True builds the payee table under APSplitPayeeTableAJAX, the key
                        ' the payee keyup script below refers to.
                        fp_BuildAJAXSessions(True)
                        Dim txtSplitPayeeID As TextBox
                        Dim imgListSplitPayeeID As Web.UI.WebControls.Image
                        Dim dpClassID As DropDownList
                        txtSplitPayeeID = gridChild.Items(n).FindControl("txtSplitPayeeID")
                        imgListSplitPayeeID = gridChild.Items(n).FindControl("imgListSplitPayeeID")
                        txtSplitPayeeID.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../../TimeExpense/Script/EmpVen_Engine.aspx?','APSplitPayeeTableAJAX',false,'','" + txtSplitPayeeID.ClientID & "')")
                        txtSplitPayeeID.Attributes.Add("autocomplete", "off")
                        txtSplitPayeeID.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','" & txtSplitPayeeID.ClientID & "')")
                        imgListSplitPayeeID.Attributes.Add("onclick", "javascript: GetFullList('frm=tc1&txtBx=PayeeOrderAP&ReqObj=0&reqtextbxName=" + txtSplitPayeeID.ClientID + "&flts=false','divFullList','" & txtSplitPayeeID.ClientID & "', false , 'noDisplayValue',0 , true);")
                        dpClassID = gridChild.Items(n).FindControl("ddSplitClassID")
                        ' The class table is loaded once and kept in ViewState, so later rows and
                        ' postbacks bind from the stored copy instead of calling gf_GetClassTable
                        ' again.
                        If IsNothing(ViewState("ClassIDTable")) Then
                            ViewState("ClassIDTable") = mdlGProc.gf_GetClassTable(False)
                        End If

                        dpClassID.DataTextField = "ClassName"
                        dpClassID.DataValueField = "ClassID"
                        dpClassID.DataSource = ViewState("ClassIDTable")
                        dpClassID.DataBind()
                    Else
                        Continue For
                    End If
                End If
            Next

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Columns are located by header text, so renaming a header in the markup changes what is
    ''' hidden here. BillCredit hides Name and Class, the journal types hide Project ID, and both
    ''' hide AccountType and TransactionType. Any other type leaves every column as it was.
    ''' </summary>
    Private Sub fp_VisibleColBasedOnTransType(ByRef gridChild As DataGrid, ByVal ls_TransactionType As mdlAP.TransactionType)
        Dim column1 As DataGridColumn
        Dim column2 As DataGridColumn
        Try
            If ls_TransactionType = mdlAP.TransactionType.BillCredit Then
                column1 = mdlWebUI.GetColumnByHeaderText(gridChild, "Name")
                column1.Visible = False
                column2 = mdlWebUI.GetColumnByHeaderText(gridChild, "Class")
                column2.Visible = False
                column2 = mdlWebUI.GetColumnByHeaderText(gridChild, "AccountType")
                column2.Visible = False
                column2 = mdlWebUI.GetColumnByHeaderText(gridChild, "TransactionType")
                column2.Visible = False

            ElseIf ls_TransactionType = mdlAP.TransactionType.GENJRNL Or ls_TransactionType = mdlAP.TransactionType.GENJRNL_Accrual Or ls_TransactionType = mdlAP.TransactionType.GENJRNL_Cash Then
                column1 = mdlWebUI.GetColumnByHeaderText(gridChild, "Project ID")
                column1.Visible = False
                column2 = mdlWebUI.GetColumnByHeaderText(gridChild, "AccountType")
                column2.Visible = False
                column2 = mdlWebUI.GetColumnByHeaderText(gridChild, "TransactionType")
                column2.Visible = False
            End If

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the autocomplete source table and stores it in session under the key the matching
    ''' client script passes. Session("gs_DataProvider") must be set, because ToString is called on
    ''' it directly. "JET" in any letter case selects MSAccess, and anything else selects SQL.
    ''' </summary>
    Private Sub fp_BuildAJAXSessions(Optional ByVal IsPayee As Boolean = False)
        Dim AJAX As AJAXEngine.GetDataTables

        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            AJAX = New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQWS_DataBaseType.MSAccess)
        Else
            AJAX = New AJAXEngine.GetDataTables(Context.Session("cnGlobal"), BQWS_DataBaseType.SQL)
        End If

        If Not IsPayee Then
            ' Project mode turns filters on and sets the display text to the project ID and name
            ' joined by " |. ". Payee mode leaves both settings at their defaults.
            AJAX.FiltersONOFF = True
            AJAX.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            Session("APSplitProjectTableAJAX") = AJAX.GetDataTable(BQWS_TableName.Projects, BQWS_Status.Active, BQWS_CallingPage.None, "", 999, True)
        Else 'Payee
            Session("APSplitPayeeTableAJAX") = AJAX.GetDataTable(BQWS_TableName.EmpVenClient, BQWS_Status.Active, BQWS_CallingPage.None, "", 999, False)
        End If

    End Sub

    ''' <summary>
    ''' Saves the current edits through UpdateSplitGrid first, so nothing typed is lost. With a sort
    ''' expression, it only refills the child grid named by ViewState("SortGrid") in that order.
    ''' Without one, it appends a blank detail row and, when a transaction is selected, rebinds
    ''' gridAP, re-ticks that transaction and reopens its split view.
    ''' </summary>
    Private Sub AddNewSplitRow(Optional ByVal pSortExpression As String = "")
        Try
            Dim selectedRow As DataGridItem = ff_GetSelectedRow()
            selectedRow = ff_GetSelectedRow()

            UpdateSplitGrid(selectedRow)
            If pSortExpression <> "" Then
                If ViewState("SortGrid") = "Account" Then
                    fp_FillChildGrid(selectedRow, "gridSplitAccount", lo_TransactionType, pSortExpression)
                Else
                    fp_FillChildGrid(selectedRow, "gridSplitItems", lo_TransactionType, pSortExpression)
                End If

            Else
                ' When no detail table is in session, nothing is added and the grid is not
                ' rebuilt.
                If Session("dt_VenvorBillDetails") IsNot Nothing Then
                    Dim dtDetails As DataTable = CType(Session("dt_VenvorBillDetails"), DataTable)
                    Dim drNew As DataRow = dtDetails.NewRow

                    ' The new row starts with null values. The next UpdateSplitGrid gives it a
                    ' fresh Guid as its ID, because its grid cell is empty.
                    dtDetails.Rows.Add(drNew)
                    Session("dt_VenvorBillDetails") = dtDetails
                    dt_VenvorBillDetails = dtDetails

                    ViewState("FromAddRow") = True
                    If Session("pTransactionID") IsNot Nothing Then
                        ' The running balance is recalculated for the AP account as of
                        ' txtFromDate. CDate throws on unparseable date text, which lands in the
                        ' catch and skips the rebind and reselection.
                        fdRunningBalance = mdlAP.gf_AccountBalance(Session("APAccountID"), CDate(txtFromDate.Text))
                        fdOpenningBalance = fdRunningBalance
                        ViewState("fdRunningBalance") = fdRunningBalance
                        ' A fresh bind recreates the gridAP rows, so the selection is restored by
                        ' ID before lnkSplit_Click reopens the split for the same transaction.
                        Call fp_BindGrid(Session("fdt_APDataSource"), gridAP, "")
                        fp_MakeSelectionForce()
                        Call lnkSplit_Click(Nothing, Nothing)
                    End If

                End If
            End If
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Scans only the rows on gridAP's current page and ticks every one whose decoded ID cell
    ''' equals Session("pTransactionID"); it does not stop at the first match.
    ''' </summary>
    Private Sub fp_MakeSelectionForce()
        For n As Integer = 0 To gridAP.Items.Count - 1
            Dim lcell_Collection As TableCellCollection
            Dim ls_TransactionID As String

            lcell_Collection = gridAP.Items(n).Cells
            ls_TransactionID = mdlGProc.gf_CleanedHTMLDecode(lcell_Collection(gp_GetCellIndex(gridAP, "ID")).Text)
            If Session("pTransactionID") = ls_TransactionID Then

                Dim chkbx As CheckBox = CType(gridAP.Items(n).FindControl("chkSelect"), CheckBox)
                chkbx.Checked = True
            End If

        Next

    End Sub
    ''' <summary>
    ''' Calls fp_FillTransactions once per page, so the number of refills grows with the page count,
    ''' and only the first matching row is ticked.
    ''' </summary>
    Private Sub fp_MakeSelectionForceAccrossPages()
        ' Each page is loaded in turn. gridAP is left on the page holding the match, or on its
        ' last page when there is none.
        For n As Integer = 0 To gridAP.PageCount - 1
            gridAP.CurrentPageIndex = n
            fp_FillTransactions()

            For nn As Integer = 0 To gridAP.Items.Count - 1
                Dim lcell_Collection As TableCellCollection
                Dim ls_TransactionID As String

                lcell_Collection = gridAP.Items(nn).Cells
                ls_TransactionID = mdlGProc.gf_CleanedHTMLDecode(lcell_Collection(gp_GetCellIndex(gridAP, "ID")).Text)
                If Session("pTransactionID") = ls_TransactionID Then

                    Dim chkbx As CheckBox = CType(gridAP.Items(nn).FindControl("chkSelect"), CheckBox)
                    chkbx.Checked = True
                    Return
                End If

            Next
        Next
    End Sub
    ''' <summary>
    ''' Keeps rows whose TransactionType is not 20, plus rows where it is null. The IS NULL clause
    ''' is needed because a &lt;&gt; comparison does not match null values in a DataTable filter.
    ''' For example, types 1, 20 and null leave the rows typed 1 and null. When no row survives, the
    ''' input table is returned as it was, since CopyToDataTable is only reached when at least one
    ''' row matched. Otherwise a new table is returned, so callers must use the return value.
    ''' </summary>
    Private Function fp_ExcludeParentEntries(dt As DataTable) As DataTable
        Dim TransactionTypeJournalParentEntry As Integer = 20
        Dim rows() As DataRow = dt.Select("TransactionType <> " & TransactionTypeJournalParentEntry & " OR TransactionType IS NULL ")
        If rows.Length > 0 Then
            dt = rows.CopyToDataTable
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Copies the parent row's account ID, display name and paid amount into the child grid only
    ''' when the parent has a single account (not "-split-") and the grid holds exactly one line, so
    ''' a freshly bound single split mirrors its parent. AdjustedRow is reset to False first in
    ''' every case. Errors here are discarded without logging.
    ''' </summary>
    Private Sub fp_AcceptChangesIntoChildGrid(ByVal pGridrow As DataGridItem, ByVal gridChild As DataGrid)
        Dim ls_AccountID As String
        Dim txtSplitAccountID As TextBox
        Dim hdnSplitAccountID As HiddenField
        Dim txtAmount As TextBox

        Try
            ViewState("AdjustedRow") = False
            ls_AccountID = CType(pGridrow.FindControl("hdnAccountID"), HiddenField).Value

            If ls_AccountID <> "-split-" And gridChild.Items.Count = 1 Then
                hdnSplitAccountID = gridChild.Items(0).FindControl("hdnSplitAccountID")
                hdnSplitAccountID.Value = ls_AccountID

                txtSplitAccountID = gridChild.Items(0).FindControl("txtSplitAccountID")
                txtSplitAccountID.Text = mdlAP.GetAccountDisplayName(ls_AccountID, False)
                txtAmount = gridChild.Items(0).FindControl("txtAmount")
                txtAmount.Text = CType(pGridrow.FindControl("txtPaid"), TextBox).Text

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds up the txtAmount text of every child row. An empty or non-numeric amount makes the
    ''' Decimal conversion throw, so the caller has to handle that case.
    ''' </summary>
    Private Function GetPreviousGridAmount(gridChild As DataGrid) As Decimal
        Dim ldec_TotalGridChildAmount As Decimal = 0
        Dim txtAmount As TextBox
        For nItem As Integer = 0 To gridChild.Items.Count - 1
            txtAmount = gridChild.Items(nItem).FindControl("txtAmount")
            ldec_TotalGridChildAmount += CType(txtAmount.Text, Decimal)

        Next
        Return ldec_TotalGridChildAmount
    End Function
    ''' <summary>
    ''' hdnDeleteLintItemIDs holds detail IDs joined by Chr(254), and a whole-piece string match
    ''' returns True. For example, the value "A" &amp; Chr(254) &amp; "B" with "B" returns True,
    ''' while "BB" would not match. An empty field splits into one empty piece, so UpdateSplitGrid
    ''' only calls this for non-empty IDs.
    ''' </summary>
    Private Function IsDeletedLineItem(ByVal ls_APTransDetailID As String) As Boolean
        Dim ls_DeletedItemList As String = hdnDeleteLintItemIDs.Value

        Dim ls_ArDeletedItemIDs() As String
        ls_ArDeletedItemIDs = ls_DeletedItemList.Split(Chr(254))

        For n As Integer = 0 To ls_ArDeletedItemIDs.Count - 1
            If ls_ArDeletedItemIDs(n) = ls_APTransDetailID Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Makes the session detail table agree with the selected row's child grid. It picks the grid,
    ''' loads details from the database when session has none, and binds the grid if it is empty. It
    ''' then copies each grid row's ID, account, amount, memo, payee or project text, and type into
    ''' the DataRow at the same position, and totals the amounts into fd_TotalSplitLineItemAmount.
    ''' It stops at the first row with no account, leaving AccountMissing True for the caller.
    ''' </summary>
    Private Sub UpdateSplitGrid(selectedRow As DataGridItem)
        Dim ls_GridID As String
        Dim child_grid As DataGrid
        Dim tranType As mdlAP.TransactionType

        Try
            ViewState("AccountMissing") = False ' THIS VARIABLE IS USED TO STORE A FLAG TO IDENTIFY A NON NULL ACCOUNT VALUE
            ViewState("AmountMissing") = False  ' THIS VARIABLE IS USED TO STORE A FLAG TO IDENTIFY A NON NULL AMOUNT VALUE

            'GET THE TRANSACTION TYPE OF SELECTED ROW
            If String.IsNullOrEmpty(mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "TransactionType")).Text & "")) = True Then
                ' An empty TransactionType cell is treated as a Check.
                tranType = mdlAP.TransactionType.Check
            Else

                ' The raw cell text is parsed, not the decoded text, and must be an enum member
                ' name or a number. Anything else throws, is logged, and ends the method before
                ' any sync takes place.
                tranType = CType([Enum].Parse(GetType(mdlAP.TransactionType), selectedRow.Cells(gp_GetCellIndex(gridAP, "TransactionType")).Text), Short)
            End If


            ls_GridID = ""
            'GET THE TRANSACTION TYPE OF THE CURRENT TRANSACTION
            lo_TransactionType = mdlAP.gf_CleanTransactionType(selectedRow.Cells(gp_GetCellIndex(gridAP, "Type")).Text)
            ' BillCredit uses gridSplitAccount. The journal types use gridSplitAccount only when
            ' the row's TransactionType is JRNL_PARENT_ENTRY, and leave the grid ID empty for
            ' Check. Every other type uses gridSplitItems.
            If lo_TransactionType = mdlAP.TransactionType.BillCredit Then
                ls_GridID = "gridSplitAccount"
            ElseIf lo_TransactionType = mdlAP.TransactionType.GENJRNL Or lo_TransactionType = mdlAP.TransactionType.GENJRNL_Accrual Or lo_TransactionType = mdlAP.TransactionType.GENJRNL_Cash Then
                Select Case tranType
                    Case mdlAP.TransactionType.Check
                        'nothing to do currently
                    Case mdlAP.TransactionType.JRNL_PARENT_ENTRY
                        ls_GridID = "gridSplitAccount"
                End Select

            Else
                ls_GridID = "gridSplitItems"
            End If

            child_grid = Nothing
            child_grid = CType(selectedRow.FindControl(ls_GridID), DataGrid)
            SetVisibilityCssStyle(child_grid, True)

            'GRAB THE INFORMATION FROM THE SELECTED DATABASE DEPENDING ON THE TRANSACTION TYPE
            If Session("dt_VenvorBillDetails") Is Nothing Then
                ' The fill calls are relied on to leave their result in
                ' Session("dt_VenvorBillDetails"), which is read straight after them.
                If lo_TransactionType = mdlAP.TransactionType.BillCredit Then
                    fp_FillGridWithBillCreditDetail(mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text & ""), False)
                Else 'COULD BE GJ OR MISC CHECK
                    fp_FillGridWithAPTransaction(mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text & ""), False)
                End If
                ' Parent entries are stripped as soon as details are loaded, so they never appear
                ' as editable split lines.
                Session("dt_VenvorBillDetails") = fp_ExcludeParentEntries(Session("dt_VenvorBillDetails"))
            End If

            'PROCEED IF THERE ARE ITEMS IN SESSION
            If Session("dt_VenvorBillDetails") IsNot Nothing Then
                ' Stays True when the grid already had rows, meaning the user was editing, and
                ' only then is the parent's txtPaid replaced with the new total.
                Dim lb_BindNeded As Boolean = True
                'COPY SESSION DATA INTO LOCAL DATATABLE
                Dim dtVenderBillDetails As DataTable = CType(Session("dt_VenvorBillDetails"), DataTable)
                Dim lb_LineMissingAccount As Int16 = 0
                fd_TotalSplitLineItemAmount = 0
                ViewState("DeleteLineItemOperation") = False
                'REMOVE THE DELETE LINE ITEM ENTRIES IF ANY

                If hdnDeleteLintItemIDs.Value <> "" Then
                    ' The flag makes the loop below skip deleted IDs, and it makes
                    ' fp_RecordTransaction skip its balance check and adopt the new total.
                    fp_DeleteAccountLine()
                    ViewState("DeleteLineItemOperation") = True
                End If
                If dtVenderBillDetails.Rows.Count > 0 Then
                    If child_grid.Items.Count = 0 Then
                        lb_BindNeded = False
                        ' Binding happens only when the grid has no rows, and the single-line copy
                        ' from the parent runs right after it.
                        fp_BindGrid(fp_ExcludeParentEntries(dtVenderBillDetails), child_grid, "")

                        'LOAD UP THE CHILD GRID
                        fp_AcceptChangesIntoChildGrid(selectedRow, child_grid)
                    End If

                    ' Grid rows are matched to DataTable rows by position alone, so both must keep
                    ' the same order. A grid with more rows than the table makes Rows(nItem)
                    ' throw.
                    For nItem As Integer = 0 To child_grid.Items.Count - 1
                        ' Cell 1 is read as the detail ID, so the ID column must stay second in
                        ' the grid.
                        Dim ls_APTransDetailID As String = mdlGProc.gf_CleanedHTMLDecode(child_grid.Items(nItem).Cells(1).Text & "")
                        If Not String.IsNullOrEmpty(ls_APTransDetailID) Then
                            If ViewState("DeleteLineItemOperation") = True Then
                                If IsDeletedLineItem(ls_APTransDetailID) Then
                                    ' A deleted line is skipped completely: none of its values are
                                    ' copied and its amount is left out of the total.
                                    Continue For
                                Else
                                    dtVenderBillDetails.Rows(nItem).Item("ID") = ls_APTransDetailID
                                End If
                            Else
                                dtVenderBillDetails.Rows(nItem).Item("ID") = ls_APTransDetailID
                            End If
                        Else
                            ' Lines without an ID, such as a newly added blank row, get a new
                            ' Guid.
                            dtVenderBillDetails.Rows(nItem).Item("ID") = Guid.NewGuid.ToString
                        End If

                        ' At the first line with no chosen account, focus moves to its account box
                        ' and its ID is reset to DBNull. The method then returns before storing
                        ' the table back or updating txtPaid, so the total covers only the earlier
                        ' lines.
                        If CType(child_grid.Items(nItem).FindControl("hdnSplitAccountID"), HiddenField).Value = "" Then

                            CType(child_grid.Items(nItem).FindControl("txtSplitAccountID"), TextBox).Focus()
                            ViewState("AccountMissing") = True

                            dtVenderBillDetails.Rows(nItem).Item("ID") = System.DBNull.Value

                            Return
                        End If

                        dtVenderBillDetails.Rows(nItem).Item("AccountID") = CType(child_grid.Items(nItem).FindControl("hdnSplitAccountID"), HiddenField).Value


                        ' An empty amount only raises AmountMissing; the loop continues. A filled
                        ' amount is converted from US number format before being added, so lines
                        ' of 100 and 50.25 give a total of 150.25.
                        If String.IsNullOrEmpty(CType(child_grid.Items(nItem).FindControl("txtAmount"), TextBox).Text & "") = False Then
                            dtVenderBillDetails.Rows(nItem).Item("Amount") = CType(mdlGProc.gf_ConvertUSNumToGlobalDecimal(CType(child_grid.Items(nItem).FindControl("txtAmount"), TextBox).Text), Decimal)
                            fd_TotalSplitLineItemAmount += dtVenderBillDetails.Rows(nItem).Item("Amount")
                        Else
                            ViewState("AmountMissing") = True
                        End If

                        dtVenderBillDetails.Rows(nItem).Item("TransactionMemo") = CType(child_grid.Items(nItem).FindControl("txtSplitMemo"), TextBox).Text
                        ' For journal types with payee text, that text goes into payeeid. In every
                        ' other case the project textbox text is stored in the same payeeid
                        ' column.
                        If (lo_TransactionType = mdlAP.TransactionType.GENJRNL Or lo_TransactionType = mdlAP.TransactionType.GENJRNL_Accrual Or lo_TransactionType = mdlAP.TransactionType.GENJRNL_Cash) AndAlso CType(child_grid.Items(nItem).FindControl("txtSplitPayeeID"), TextBox).Text <> "" Then
                            dtVenderBillDetails.Rows(nItem).Item("payeeid") = CType(child_grid.Items(nItem).FindControl("txtSplitPayeeID"), TextBox).Text
                        Else
                            dtVenderBillDetails.Rows(nItem).Item("payeeid") = CType(child_grid.Items(nItem).FindControl("txtSplitProjectID"), TextBox).Text
                        End If
                        ' Every line is stamped with Session("pTransactionType"), whatever its
                        ' previous type was.
                        dtVenderBillDetails.Rows(nItem).Item("TransactionType") = CType(Session("pTransactionType"), mdlAP.TransactionType)

                    Next
                End If

                'PUT THE NEW DATA INTO UP AGAIN
                Session("dt_VenvorBillDetails") = dtVenderBillDetails
                dt_VenvorBillDetails = dtVenderBillDetails

                If lb_BindNeded = True Then
                    ' Makes the parent's paid amount equal to the split total, for example 150.25
                    ' after the lines above, so the later balance check compares like with like.
                    CType(selectedRow.FindControl("txtPaid"), TextBox).Text = fd_TotalSplitLineItemAmount
                End If

            End If

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    Private Sub lnkRecord_Click(sender As Object, e As EventArgs) Handles lnkRecord.Click
        '-------------------------------------------------------
        ' PURPOSE: this procedure creates a new AP Check if needed
        '          or proceeds with the creation of a new miscellaneous 
        '          check
        '-------------------------------------------------------
        Try
            ' ff_GetSelectedRow can return Nothing, and fp_RecordTransaction returns early in that
            ' case.
            fp_RecordTransaction(ff_GetSelectedRow())

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub
    ''' <summary>
    ''' Records the selected row. Rows with an ID are treated as existing transactions: they need
    ''' update permission, a split sync, a non-empty account and amount on every line, and a balance
    ''' check, and are then passed to fp_ApEntry with False. Rows without an ID go straight to
    ''' fp_ApEntry with True as a miscellaneous check. The list is refreshed only when no check
    ''' returned early.
    ''' </summary>
    Private Sub fp_RecordTransaction(selectedRow As DataGridItem)
        Dim ls_PaidAmount As String
        Dim txtPaid As TextBox
        Dim ls_VendorPOID As String


        Try


            If selectedRow Is Nothing Then
                Return
            End If
            ls_PaidAmount = CType(selectedRow.FindControl("txtPaid"), TextBox).Text
            If ls_PaidAmount <> "" Then
                ' The paid text is rewritten in place, so the CDec call below reads the converted
                ' value.
                CType(selectedRow.FindControl("txtPaid"), TextBox).Text = mdlGProc.gf_ConvertUSNumToGlobalDecimal(ls_PaidAmount)
            End If

            ls_VendorPOID = mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "VendorBillID")).Text)


            ' Reimbursable vendor bills end here silently, with no alert and no refresh.
            If ls_VendorPOID <> "" AndAlso mdlAP.gf_IsReimbursableVB(ls_VendorPOID) Then
                Return
            End If
            If String.IsNullOrEmpty(mdlGProc.gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridAP, "ID")).Text & "")) = False Then
                ' AP Check Situation

                If Session("AllowUpdate_AP") = False Then
                    Alert.Show("You do not have permission to update record", "alert", False, "MID", "Information")
                    Return

                End If

                'FIRST UPDATE THE SPLIT GRID
                UpdateSplitGrid(selectedRow)
                ' Pending deletions are cleared straight after the sync has applied them, so a
                ' later sync does not handle them again.
                hdnDeleteLintItemIDs.Value = ""

                If ViewState("AccountMissing") IsNot Nothing Then
                    If ViewState("AccountMissing") = True Then
                        Alert.Show("Account missing. Please specify an account.", "alert", False, "MID", "Information")
                        ' The flag is reset before returning so the next attempt starts clean,
                        ' even though UpdateSplitGrid also resets it.
                        ViewState("AccountMissing") = False
                        Return
                    End If
                End If


                If ViewState("AmountMissing") = True Then
                    ViewState("AmountMissing") = False
                    Alert.Show("Amount Missing. Please specify an amount for the transaction.", "alert", False, "MID", "Information")
                    Return
                End If

                txtPaid = selectedRow.FindControl("txtPaid")
                ' For example, a paid amount of 150.25 against a split total of 150.00 refills the
                ' list and shows the balance alert. The check is skipped after a deletion, when
                ' the paid amount is set to the new total instead.
                If CDec(txtPaid.Text) <> fd_TotalSplitLineItemAmount AndAlso ViewState("DeleteLineItemOperation") = False Then
                    fp_FillTransactions()
                    Alert.Show("The transaction is not in balance. Please make sure the total amount in the debit side is equal to the total amount of credit side", "alert", False, "MID", "Information")
                    Return
                End If

                If ViewState("DeleteLineItemOperation") = True Then
                    txtPaid.Text = fd_TotalSplitLineItemAmount
                End If
                fp_ApEntry(selectedRow, False)
            Else 'AP misc check situation
                fp_ApEntry(selectedRow, True)
            End If
            ' The refresh runs after both kinds of entry, so the grid shows the recorded state.
            lnkRefresh_Click(Nothing, Nothing)

        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub
    ''' <summary>
    ''' Only rejects the deletion here. Without delete permission, or when the whole transaction is
    ''' flagged, the pending IDs are cleared and an alert is shown. Otherwise hdnDeleteLintItemIDs
    ''' is left filled for the next UpdateSplitGrid to apply.
    ''' </summary>
    Private Sub lnkDeleteLineItemYes_Click(sender As Object, e As EventArgs) Handles lnkDeleteLineItemYes.Click
        If Session("AllowDelete_AP") = False Then
            hdnDeleteLintItemIDs.Value = ""
            Alert.Show("You do not have permission to delete transaction.", "alert", False, "MID", "Information")
            Return
        End If

        ' The exact string "true" is compared, and the flag is set back to "false" so a later
        ' confirmation is not blocked.
        If hdnDeleteWholeTrans.Value = "true" Then
            hdnDeleteLintItemIDs.Value = ""
            hdnDeleteWholeTrans.Value = "false"
            Alert.Show("This row cannot be delete as it will invalidate the transaction.", "alert", False, "MID", "Information")
            Return
        End If

    End Sub
#End Region

End Class
