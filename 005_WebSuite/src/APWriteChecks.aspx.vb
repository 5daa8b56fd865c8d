' Keeps a check's expense-account lines and item lines in DataTables held in ViewState. Before
' rows are added or deleted, the values typed into each grid are copied back into those tables,
' and the grid is then rebound. Saved rows that the user removes are gathered into separate
' ViewState tables, and DeleteAccounts and DeleteItems later remove them through
' mdlAP.APWriteChecks. The page also applies a per-bill discount to the paid-bills grid, saves and
' restores each user's bank account as a "display|ID" settings string, and lists reimbursable
' expense-log entries in a paged grid with every row pre-checked.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services

Partial Public Class APWriteChecks
    Inherits BasePage



    ''' <summary>
    ''' Applies the discount posted in hdnDiscountAmt and hdnDiscountAcct to the bill named in
    ''' hdnVendorBillID. ApplyDiscountInWC becomes True only when both fields are non-empty;
    ''' otherwise it stays False and nothing else changes. At the end both hidden fields are
    ''' cleared, so a later call finds them empty and does nothing.
    ''' </summary>
    Private Sub fp_SaveDiscountAmtPerBill()
        Try
            ViewState("ApplyDiscountInWC") = False
            If Not ViewState("DiscountTableInWC") Is Nothing Then
                ldt_Discount = ViewState("DiscountTableInWC")
            End If

            If hdnDiscountAmt.Value <> String.Empty AndAlso hdnDiscountAcct.Value <> "" Then
                Dim insStr As String = ""
                Dim objAPDiscount As New APDiscount
                objAPDiscount.VendorBillID = hdnVendorBillID.Value
                ' The amount is parsed with the invariant culture, so the field must use "." as
                ' its decimal separator, as in "12.50". A malformed value throws, and the Catch
                ' logs it.
                objAPDiscount.DiscountAmt = Double.Parse(hdnDiscountAmt.Value, System.Globalization.CultureInfo.InvariantCulture)
                objAPDiscount.DiscountAccount = hdnDiscountAcct.Value

                ViewState("ApplyDiscountInWC") = True

                ' The object works on the table restored from ViewState. On the first discount no
                ' table exists yet, so its structure is built and fetched back into ldt_Discount.
                objAPDiscount.DiscountTable = ldt_Discount
                If ldt_Discount Is Nothing Then
                    objAPDiscount.DiscountTableStructure()
                    ldt_Discount = objAPDiscount.GetDiscountTable
                End If

                ' Quotes in the bill ID are doubled so the filter stays a valid string literal. A
                ' match means the bill already has an entry, which is edited rather than added
                ' again.
                Dim lstrselect As String = "VendorBillID='" & hdnVendorBillID.Value.Replace("'", "''") & "'"
                If ldt_Discount.Select(lstrselect).Length = 0 Then
                    objAPDiscount.AddNewDiscountEntry()
                Else
                    objAPDiscount.EditDiscountEntry()


                End If

                ViewState("DiscountTableInWC") = objAPDiscount.DiscountTable

                ' Only grid rows whose VendorBillID cell equals the hidden bill ID are changed.
                ' Their pay amount becomes amount due minus discount, so 100.00 due with a 12.50
                ' discount gives 87.50, written back in the user's number format.
                For liRowIndex As Int16 = 0 To gridPaidBills.Rows.Count - 1
                    Dim lCells As TableCellCollection = gridPaidBills.Rows(liRowIndex).Cells
                    Dim lstrVendorBillID As String = lCells(gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
                    If lstrVendorBillID = hdnVendorBillID.Value Then
                        Dim lstramountdue As String = lCells(gp_GetCellIndex(gridPaidBills, "Amount Due")).Text

                        Dim ltxtPayAmtGrid As TextBox = CType(gridPaidBills.Rows(liRowIndex).FindControl("txtPayAmtGrid"), TextBox)
                        lblDiscount.Text = gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)
                        Dim lldTempVar As Double
                        ' The cell text and the label are both in display format, so each is
                        ' converted to US form before subtracting.
                        lldTempVar = gf_ConvertNumToUSDecimal(lstramountdue) - gf_ConvertNumToUSDecimal(lblDiscount.Text)
                        ltxtPayAmtGrid.Text = gf_ConvertUSNumToGlobalDecimal(lldTempVar)

                    End If

                Next
                hdnDiscountAmt.Value = String.Empty
                hdnDiscountAcct.Value = String.Empty

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the bank account twice with the same account. The two calls differ only in the last
    ''' argument, 0 and then 1.
    ''' </summary>
    Private Sub gridsInitialization()

        fp_fillBankAccount(hdnPayAcctID.Value,-1,False,0)
        fp_fillBankAccount(hdnPayAcctID.Value,-1,False,1)
    End Sub

    ''' <summary>
    ''' Copies every grid row's control values into the DataTable row at the same index, so edits
    ''' made since the last bind survive the rebind. This depends on the grid and the table having
    ''' the same rows in the same order. With AddNewRecord set, one blank row is appended. If
    ''' ViewState holds no table, nothing happens.
    ''' </summary>
    Private Sub AddNewAccountRow(Optional ByVal AddNewRecord As Boolean = False)
        'Set Datatable as ViewState

        Dim ldtAccounts As DataTable
        If Not ViewState("fdt_AccountsSource") Is Nothing Then
            ldtAccounts = ViewState("fdt_AccountsSource")
            If ldtAccounts.Rows.Count > 0 Then
                For i As Integer = 0 To ldtAccounts.Rows.Count - 1
                    ldtAccounts.Rows(i)("DebitAccountID") = CType(gridAccountss.Rows(i).FindControl("hdnAccountID"), HiddenField).Value
                    ldtAccounts.Rows(i)("TransactionMemo") = CType(gridAccountss.Rows(i).FindControl("txtMemo"), TextBox).Text
                    ' An empty amount box is stored as 0 instead of failing the Double conversion.
                    ldtAccounts.Rows(i)("DebitAmount") = CType(If(CType(gridAccountss.Rows(i).FindControl("txtAccountAmount"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(CType(gridAccountss.Rows(i).FindControl("txtAccountAmount"), TextBox).Text)), Double)
                    ' An empty class selection is stored as DBNull, and cell 6 then shows an empty
                    ' string for it.
                    ldtAccounts.Rows(i)("CLassID") = If(CType(gridAccountss.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue <> "", CType(gridAccountss.Rows(i).FindControl("ddClassAcct"), DropDownList).SelectedValue, DBNull.Value)
                    gridAccountss.Rows(i).Cells(6).Text = ldtAccounts.Rows(i)("CLassID").ToString

                    ldtAccounts.Rows(i)("Mode") = CType(gridAccountss.Rows(i).FindControl("hdnOperationMode"), HiddenField).Value
                    ldtAccounts.Rows(i)("AccountLineID") = CType(gridAccountss.Rows(i).FindControl("txtName"), TextBox).Text
                Next
            End If
            If AddNewRecord = True Then
                Dim j As Integer
                ' This loop runs exactly once, so exactly one row is added.
                For j = 0 To 0
                    Dim drNew As DataRow = ldtAccounts.NewRow
                    ' This new GUID is the key DeleteAccountRow later uses to find the row.
                    drNew("APTransDetailID") = System.Guid.NewGuid
                    drNew("Mode") = "Add"
                    ldtAccounts.Rows.Add(drNew)
                Next
            End If
            ViewState("fdt_AccountsSource") = ldtAccounts
            fp_BindGrid(ldtAccounts, gridAccountss)
        End If
    End Sub

    ''' <summary>
    ''' Does the same as AddNewAccountRow for item lines: grid values are copied back by row index,
    ''' and one blank row is appended when AddNewRecord is set. New rows start with ItemBillable
    ''' False.
    ''' </summary>
    Private Sub AddNewItemRow(Optional ByVal AddNewRecord As Boolean = False)
        Dim ldtItems As DataTable
        'Set Datatable as ViewState
        If Not ViewState("fdt_ItemsSource") Is Nothing Then
            ldtItems = ViewState("fdt_ItemsSource")
            If ldtItems.Rows.Count > 0 Then
                For i As Integer = 0 To ldtItems.Rows.Count - 1
                    ldtItems.Rows(i)("ItemID") = CType(gridItems.Rows(i).FindControl("txtItemID"), TextBox).Text
                    ldtItems.Rows(i)("ItemDescription") = CType(gridItems.Rows(i).FindControl("txtDescription"), TextBox).Text
                    ldtItems.Rows(i)("ProjectID") = CType(gridItems.Rows(i).FindControl("txtProjectID"), TextBox).Text
                    ldtItems.Rows(i)("ItemQuantity") = CType(If(CType(gridItems.Rows(i).FindControl("txtQuantity"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(CType(gridItems.Rows(i).FindControl("txtQuantity"), TextBox).Text)), Double)
                    ldtItems.Rows(i)("ItemCost") = CType(If(CType(gridItems.Rows(i).FindControl("txtCost"), TextBox).Text = "", "0", gf_ConvertUSNumToGlobalDecimal(CType(gridItems.Rows(i).FindControl("txtCost"), TextBox).Text)), Double)
                    ' The amount is recomputed as quantity times cost, rounded to the session's
                    ' DecimalPlacesForAmounts with midpoints rounded away from zero. At two
                    ' places, quantity 1 and cost 2.125 give 2.13.
                    ldtItems.Rows(i)("ItemAmount") = Decimal.Round(ldtItems.Rows(i)("ItemQuantity") * ldtItems.Rows(i)("ItemCost"), CInt(HttpContext.Current.Session("DecimalPlacesForAmounts")), MidpointRounding.AwayFromZero)
                    ldtItems.Rows(i)("ItemBillable") = CType(gridItems.Rows(i).FindControl("chkBillable"), CheckBox).Checked
                    ldtItems.Rows(i)("Account") = CType(gridItems.Rows(i).FindControl("hdnExpenseAccountID"), HiddenField).Value
                    ldtItems.Rows(i)("CLassID") = If(CType(gridItems.Rows(i).FindControl("ddItemClass"), DropDownList).SelectedValue <> "", CType(gridItems.Rows(i).FindControl("ddItemClass"), DropDownList).SelectedValue, DBNull.Value)
                    ldtItems.Rows(i)("ItemType") = CType(gridItems.Rows(i).FindControl("hdnItemType"), HiddenField).Value

                    ldtItems.Rows(i)("Mode") = CType(gridItems.Rows(i).FindControl("hdnItemOperationMode"), HiddenField).Value
                    ' Cell 11 mirrors the class ID, which is empty when no class is selected.
                    gridItems.Rows(i).Cells(11).Text = ldtItems.Rows(i)("CLassID").ToString
                Next

            End If
            If AddNewRecord = True Then
                Dim j As Integer
                For j = 0 To 0
                    Dim drNew As DataRow = ldtItems.NewRow
                    drNew("ItemBillable") = False
                    drNew("ItemRecordID") = System.Guid.NewGuid
                    drNew("Mode") = "Add"
                    ldtItems.Rows.Add(drNew)
                Next
            End If
            ViewState("fdt_ItemsSource") = ldtItems
            fp_BindGrid(ldtItems, gridItems)
        End If
    End Sub

    ''' <summary>
    ''' Calls AddNewItemRow without adding a row, so pending grid edits are kept before a row is
    ''' removed. A removed row whose Mode is "Edit" is copied into the deleted-items table, which
    ''' takes a cloned schema on first use, so it can later be removed from storage. Rows in other
    ''' modes are simply dropped.
    ''' </summary>
    Private Sub DeleteItemRow(ByVal ItemRecordID As String)
        Dim ldtItems As DataTable
        Dim ldr As DataRow

        AddNewItemRow()

        If Not ViewState("fdt_ItemsSource") Is Nothing Then
            ldtItems = ViewState("fdt_ItemsSource")

            If Not ViewState("fdt_DeletedItems") Is Nothing Then
                dt_DeleteItems = ViewState("fdt_DeletedItems")
            Else
                dt_DeleteItems = ldtItems.Clone
            End If

            If ldtItems.Rows.Count > 1 Then
                For i As Integer = 0 To ldtItems.Rows.Count - 1
                    ' ItemRecordID must be a GUID string; Guid.Parse throws on anything else.
                    If CType(ldtItems.Rows(i)("ItemRecordID"), System.Guid) = System.Guid.Parse(ItemRecordID) Then
                        If ldtItems.Rows(i)("Mode") = "Edit" Then
                            dt_DeleteItems.ImportRow(ldtItems.Rows(i))
                        End If
                        ' AcceptChanges right after Delete removes the row from the collection.
                        ' Exit For then stops the loop before it reaches the changed indexes.
                        ldtItems.Rows(i).Delete()
                        ldtItems.AcceptChanges()
                        Exit For
                    End If
                Next
            Else
                ' When the table holds one row, that row is removed whatever ID was passed. A
                ' fresh blank "Add" row replaces it, so the grid is never left empty.
                If ldtItems.Rows(0)("Mode") = "Edit" Then
                    dt_DeleteItems.ImportRow(ldtItems.Rows(0))
                End If
                ldtItems.Rows(0).Delete()
                ldtItems.AcceptChanges()
                For j As Integer = 0 To 0
                    ldr = ldtItems.NewRow()
                    ldr("ItemBillable") = False
                    ldr("ItemRecordID") = System.Guid.NewGuid
                    ldr("Mode") = "Add"
                    ldtItems.Rows.Add(ldr)
                Next
            End If
            ViewState("fdt_DeletedItems") = dt_DeleteItems
            ViewState("fdt_ItemsSource") = ldtItems
            fp_BindGrid(ldtItems, gridItems)

        End If

    End Sub

    ''' <summary>
    ''' Works like DeleteItemRow for account lines: it syncs the grid first, keys rows by
    ''' APTransDetailID, keeps removed "Edit" rows in fdt_DeletedAccounts, and swaps the last
    ''' remaining row for a blank one.
    ''' </summary>
    Private Sub DeleteAccountRow(ByVal ApTransID As String)
        Dim ldtAccounts As DataTable
        Dim ldr As DataRow
        AddNewAccountRow()
        If Not ViewState("fdt_AccountsSource") Is Nothing Then
            ldtAccounts = ViewState("fdt_AccountsSource")
            If Not ViewState("fdt_DeletedAccounts") Is Nothing Then
                dt_DeleteAccount = ViewState("fdt_DeletedAccounts")
            Else
                dt_DeleteAccount = ldtAccounts.Clone
            End If
            If ldtAccounts.Rows.Count > 1 Then
                For i As Integer = 0 To ldtAccounts.Rows.Count - 1
                    If CType(ldtAccounts.Rows(i)("APTransDetailID"), System.Guid) = System.Guid.Parse(ApTransID) Then
                        If ldtAccounts.Rows(i)("Mode") = "Edit" Then
                            dt_DeleteAccount.ImportRow(ldtAccounts.Rows(i))
                        End If
                        ldtAccounts.Rows(i).Delete()
                        ldtAccounts.AcceptChanges()
                        Exit For
                    End If
                Next
            Else
                If ldtAccounts.Rows(0)("Mode") = "Edit" Then
                    dt_DeleteAccount.ImportRow(ldtAccounts.Rows(0))
                End If
                ldtAccounts.Rows(0).Delete()
                ldtAccounts.AcceptChanges()
                For j As Integer = 0 To 0
                    ldr = ldtAccounts.NewRow()
                    ldr("APTransDetailID") = System.Guid.NewGuid
                    ldr("Mode") = "Add"
                    ldtAccounts.Rows.Add(ldr)
                Next
            End If

            ViewState("fdt_AccountsSource") = ldtAccounts
            ViewState("fdt_DeletedAccounts") = dt_DeleteAccount
            fp_BindGrid(ldtAccounts, gridAccountss)
        End If

    End Sub

    ''' <summary>
    ''' Removes each given account line through DeleteLineItem, passing the bank account from
    ''' hdnPayAcctID and True for account lines. Items pass False. Before each delete, the account
    ''' ID is checked with fp_PutAccountLineDetails; a result of 0 also calls
    ''' fp_DeleteVendorCheckCredit for the transaction.
    ''' </summary>
    Private Sub DeleteAccounts(ByVal acntsDT As DataTable, ByVal apTransId As String)
        Dim objAPWriteCheck As New mdlAP.APWriteChecks
        Dim bankAcctId As String = hdnPayAcctID.Value

        For Each ldr As DataRow In acntsDT.Rows
            ' Only the text before the first "." of the stored account is passed, so "ID . Name"
            ' becomes "ID".
            If fp_PutAccountLineDetails(ldr("DebitAccountID").ToString.Split(".")(0).Trim, String.Empty, False, "", True) = 0 Then
                fp_DeleteVendorCheckCredit(apTransId)
            End If
            objAPWriteCheck.DeleteLineItem(apTransId, ldr("APTransDetailID").ToString, CDbl(ldr("DebitAmount")), bankAcctId, True)
        Next
    End Sub

    ''' <summary>
    ''' Removes each given item line by ItemRecordID and ItemAmount through the same DeleteLineItem
    ''' call, with the account-line flag False.
    ''' </summary>
    Private Sub DeleteItems(ByVal itemsDT As DataTable, ByVal apTransId As String)
        Dim objAPWriteCheck As New mdlAP.APWriteChecks
        Dim bankAcctId As String = hdnPayAcctID.Value

        For Each ldr As DataRow In itemsDT.Rows
            objAPWriteCheck.DeleteLineItem(apTransId, ldr("ItemRecordID").ToString, CDbl(ldr("ItemAmount")), bankAcctId, False)
        Next
    End Sub

    ''' <summary>
    ''' The setting is keyed per user by the upper-cased user ID. It is first written empty and then
    ''' written with the new value. Text that already contains "." is kept as it is; otherwise it
    ''' becomes "ID . text". With ID 1010 and text "Checking", the stored value is "1010 .
    ''' Checking|1010", the form GetDisplaySettings reads back.
    ''' </summary>
    Private Sub SaveDisplaySettings()
        Try
            Dim lsVendorBillDisplayType As String = UCase(Session("gs_UserID"))

            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "WriteChecks_DisplaySettings", "", True, lsVendorBillDisplayType)

            Dim lsBankAccount As String = txtBankAccount.Text
            Dim lsPayAcountID As String = hdnPayAcctID.Value
            Dim lsValue As String = ""
            If lsBankAccount.Split(".").Length > 1 Then
                lsValue = lsBankAccount
            Else
                lsValue = hdnPayAcctID.Value & " . " & lsBankAccount.Trim
            End If
            lsValue = lsValue & "|" & lsPayAcountID
            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "WriteChecks_DisplaySettings", lsValue, True, lsVendorBillDisplayType)

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the saved value on "|". When hdnAcctDisplayType is "-1", the text after the first "."
    ''' is shown, so "1010 . Checking|1010" shows "Checking". Otherwise the ID part is shown and
    ''' expanded by SetBankAccountForVendorBills. In both cases hdnPayAcctID is then taken from the
    ''' second part.
    ''' </summary>
    Private Sub GetDisplaySettings()
        Try

            Dim lsVendorBillDisplayType As String = UCase(Session("gs_UserID"))

            Dim lsTagSettings As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "WriteChecks_DisplaySettings", "", True, lsVendorBillDisplayType)

            If (lsTagSettings <> "") Then
                Dim laStr() As String = Split(lsTagSettings, "|")
                If laStr.Length > 0 Then
                    If hdnAcctDisplayType.Value = "-1" Then
                        txtBankAccount.Text = laStr(0).Split(".")(1).Trim
                    Else
                        txtBankAccount.Text = laStr(1).Trim
                        SetBankAccountForVendorBills()
                    End If
                    hdnPrevBankAccount.Value = txtBankAccount.Text
                    hdnPayAcctID.Value = laStr(1)

                End If
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the typed text into hdnPayAcctID first. Unless the display type is "-1", it searches
    ''' the session bank-account table for IDs containing the text. It replaces the textbox with the
    ''' first entry whose part before "." equals the text exactly. Typing "1010" picks "1010 .
    ''' Checking" but not an entry beginning "21010".
    ''' </summary>
    Private Sub SetBankAccountForVendorBills()

        hdnPayAcctID.Value = txtBankAccount.Text
        If hdnAcctDisplayType.Value <> "-1" Then
            Dim ldtBankAccount As DataTable = CType(Session("WriteCheckBankAccounts"), DataTable)

            Dim drBankAccount() = ldtBankAccount.Select("ID like '%" & fp_EscapeLikeValue(txtBankAccount.Text) & "%'")

            Dim lsID As String

            If drBankAccount.Length > 0 AndAlso txtBankAccount.Text <> "" Then
                For i As Integer = 0 To drBankAccount.Length - 1
                    lsID = drBankAccount(i)(0).ToString.Split("|")(0)

                    If lsID <> "" Then
                        If txtBankAccount.Text.Trim = lsID.Split(".")(0).Trim Then
                            txtBankAccount.Text = lsID.Trim
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Escapes text for use inside a DataTable LIKE pattern. Wildcard and bracket characters are
    ''' wrapped in brackets so they match literally, and single quotes are doubled to keep the
    ''' literal closed. For example, "50%" becomes "50[%]".
    ''' </summary>
    Private Shared Function fp_EscapeLikeValue(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Hides the prompt and shows the expense panel at a fixed position. The bottom panel is
    ''' disabled while the expense panel is open, then the data is loaded and bound.
    ''' </summary>
    Protected Sub BtnOkPnlMsgOnbilled_Click(sender As Object, e As EventArgs) Handles BtnOkPnlMsgOnbilled.Click
        pnlfrmTE.Style.Add("top", "130px")
        pnlfrmTE.Style.Add("left", "130px")
        PnlUnbilledTes.Visible = False
        pnlfrmTE.Visible = True
        pnlBottom.Enabled = False
        GetOpenAsUnbilledSystemVB()
        fp_fillTEGrid()

    End Sub

    ''' <summary>
    ''' Sets hdnCancel2 to 1 and hdnCancel to 0, re-enables the bottom panel and hides the prompt.
    ''' </summary>
    Protected Sub BtnCancelPnlMsgOnbilled_Click(sender As Object, e As EventArgs) Handles BtnCancelPnlMsgOnbilled.Click
        hdnCancel2.Value = 1
        hdnCancel.Value = 0
        pnlBottom.Enabled = True
        PnlUnbilledTes.Visible = False
    End Sub

    ''' <summary>
    ''' Binds the session's reimbursable-expense table to a paged grid. When the project custom
    ''' label is set, column 2's header is renamed; the concatenation with "" turns a missing
    ''' session value into an empty string.
    ''' </summary>
    Private Sub fp_fillTEGrid()
        Try

            If Not Session("dtReImbExpenseDataInWC") Is Nothing Then

                Dim ldtsource = CType(Session("dtReImbExpenseDataInWC"), DataTable)

                If Session("gs_Project_CusLabels_0") & "" <> "" Then
                    grdFrmTE.Columns(2).HeaderText = Session("gs_Project_CusLabels_0") + " ID"
                End If


                grdFrmTE.VirtualItemCount = ldtsource.Rows.Count
                grdFrmTE.PageSize = CInt(ddRows.SelectedValue)

                Dim MaxcurrIndex As Int16 = 0
                If ldtsource.Rows.Count > 0 Then
                    ' Resets to the first page when the current page is past the last one. With 25
                    ' rows and a page size of 10, the last index is floor(24/10) = 2.
                    MaxcurrIndex = CShort(Math.Floor((ldtsource.Rows.Count - 1) / grdFrmTE.PageSize))
                    If Me.grdFrmTE.CurrentPageIndex > MaxcurrIndex Then
                        Me.grdFrmTE.CurrentPageIndex = 0
                    End If
                End If

                grdFrmTE.DataSource = ldtsource

                grdFrmTE.DataBind()
                If grdFrmTE.Items.Count > 0 Then
                    ' Every bound row starts checked, and hdnRemTotal receives the sum of the
                    ' whole table's Cost column, not only the visible page.
                    For j As Integer = 0 To grdFrmTE.Items.Count - 1
                        grdFrmTE.SelectedIndex = j
                        CType(grdFrmTE.Items(j).FindControl("chkSels"), CheckBox).Checked = True

                    Next
                    Dim TotUnBillcost As String
                    TotUnBillcost = ldtsource.Compute("SUM(Cost)", "")
                    hdnRemTotal.Value = TotUnBillcost
                End If
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Queries unpaid reimbursable expense-log lines linked to vendor bills. Columns are aliased to
    ''' the item-grid names, such as ItemID, ItemCost and ItemAmount, so the rows match the item
    ''' table's shape. The employee comes from hdnPayeeId with quotes doubled. The result is stored
    ''' in ViewState even when empty, and True is returned only when at least one row came back.
    ''' </summary>
    Private Function ff_unbilledTE(ByVal _vendorID As String) As Boolean
        Try
            Dim lstrSQLQuery As String
            lstrSQLQuery = "SELECT ExpID AS ItemID,ELDescription AS ItemDescription,ELBillable AS ItemBillable,ELCost AS ItemCost,ELUnits AS ItemQuantity,"
            Dim lstrnumberformat As String = CStr(Session("NumberFormat")).Replace(",", ".")
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                ' Under the SQL provider, the amount is rounded in the query to the session's
                ' decimal places. Other providers format it with the session number format, after
                ' any commas in it are replaced by dots.
                lstrSQLQuery += " ROUND(CAST(ELCost*ELUnits AS DECIMAL(32,4))," & HttpContext.Current.Session("DecimalPlacesForAmounts") & ") AS ItemAmount,"
            Else
                lstrSQLQuery = lstrSQLQuery + "FORMAT(ELCost*ELUnits,'" + lstrnumberformat + "') AS ItemAmount,"
            End If
            ' Constant columns tag every row with DATATbl 'EL', SavedEntry 1 and HasTE -1.
            lstrSQLQuery = lstrSQLQuery + " ProjectID,ELID AS ItemRecordID,'EL' AS DATATbl,1 AS SavedEntry,ExpenseAccountID AS Account,ClassID"
            lstrSQLQuery = lstrSQLQuery + ",-1 AS HasTE"
            lstrSQLQuery = lstrSQLQuery + " FROM ExpenseLog INNER JOIN VendorBill ON ExpenseLog.VendorBillID=VendorBill.VendorBillID"
            lstrSQLQuery = lstrSQLQuery + " WHERE IsSystem=-1"
            lstrSQLQuery = lstrSQLQuery + " AND Reimbursable=-1"
            lstrSQLQuery = lstrSQLQuery + " AND ELPaid = 0 "
            lstrSQLQuery = lstrSQLQuery + " AND EmployeeID='" + hdnPayeeId.Value.Replace("'", "''") + "' AND ExpenseLog.ApprovalStatus=2 "
            lstrSQLQuery = lstrSQLQuery + " AND APTransactionID IS NOT NULL;"
            Dim ldt_ReImbExpense As DataTable
            ldt_ReImbExpense = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), lstrSQLQuery)
            Me.ViewState("AllReImbursable") = ldt_ReImbExpense
            If Not ldt_ReImbExpense Is Nothing AndAlso ldt_ReImbExpense.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Function

End Class
