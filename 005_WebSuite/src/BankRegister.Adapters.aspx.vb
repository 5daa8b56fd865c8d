' Moves bank register edits between the page's grids, in-memory tables and the database. For one
' register row, the split grid's lines are copied into dt_SplitGridDetails, after any flagged
' lines are deleted, and the table is stored back in Session("APTransactionDetails"). The save
' methods then take the ViewState("APTransaction") table and that session table and write them
' through the OleDb adapters kept in Session: first the header row, then a full rewrite of the
' detail rows. Split lines need to be synced into the session table before the detail save, or the
' save writes the older lines. DataTable filter literals go through ff_EscapeFilterValue, and SQL
' GUID literals are built in Jet or non-Jet form from Session("gs_DataProvider").
Imports System.Drawing.Color
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.HttpContext
Imports System.Math
Imports System.Web.UI.WebControls
Partial Public Class BankRegister
    Inherits BasePage

#Region " Local Methods"

    ''' <summary>
    ''' Purpose: Update the split details table from the split grid of a bank register row</summary>
    ''' <param name="pGridrow"></param>
    ''' <remarks></remarks>
    Private Sub fp_UpdateChildGridTable(ByVal pGridrow As DataGridItem, _
                                                                         Optional ByVal IsApDetailsExist As Boolean = True)
        'This method gets called every time the row gets updated
        'This also adds any newly added split lines 
        Try
            'Set the missing amount to false
            ViewState("AmountMissing") = False
            ' AmountIn is set only when ViewState has no value, so the first row that reaches here
            ' decides it for later calls while ViewState keeps it. It becomes Payment only when
            ' Payment is filled and Deposit is empty: payment "50" with deposit "" gives Payment,
            ' and both filled or both empty gives Deposit.
            If ViewState("AmountIn") Is Nothing Then
                'First check if any value is in the PMT column. If it does then set AmountIn as Payment
                If Not String.IsNullOrEmpty(CType(pGridrow.FindControl("txtPayment"), TextBox).Text) AndAlso _
                    String.IsNullOrEmpty(CType(pGridrow.FindControl("txtDeposit"), TextBox).Text) Then
                    ViewState("AmountIn") = "Payment"
                Else
                    'Default AmountIn
                    ViewState("AmountIn") = "Deposit"
                End If
            End If

            Dim AccountType As String = ""
            Dim dg As DataGrid = Nothing
            dg = CType(pGridrow.FindControl("gridSplitAccount"), DataGrid)
            SetVisibilityCssStyle(dg, True)

            ' The transaction ID and type come from the register row's own cells, found by column
            ' name, and are stamped onto every split line written below.
            Dim APTransactionID As String = gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text)
            Dim TransactionId As TransactionType
            TransactionId = gf_CleanTransactionType(pGridrow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text)
            ' Counts the lines in this row whose account type is Accounts Payable or Accounts
            ' Receivable. It is reset here, so it covers only the current row.
            AP_AP_AccountCtr = 0
            ' When no details table is in Session, nothing is copied and the flags set above are
            ' the only effect.
            If (Session("APTransactionDetails") IsNot Nothing) Then

                fp_APDetailsFilter(APTransactionID)
                fp_UpdateAmountColumn(TransactionId, pGridrow)

                ' The count check and the loop below work on dt_SplitGridDetails as it stands
                ' after these two calls.
                If dt_SplitGridDetails.Rows.Count > 0 Then
                    ' The grid is bound from the table only when it has no items, so lines already
                    ' in the grid are not replaced. Parent journal entries are left out of that
                    ' binding.
                    If dg.Items.Count = 0 Then
                        fp_BindGrid((fp_ExcludeParentEntries(dt_SplitGridDetails)), dg, "")
                    End If

                    fp_AcceptChangesIntoChildGrid(pGridrow, dg)

                    ' Deletions are applied before the loop. The flag lets the loop skip grid
                    ' items whose rows were just removed, because the grid still shows them but
                    ' the table no longer holds them.
                    ViewState("DeleteLineItemOperation") = False
                    If (hdnDeleteLintItemIDs.Value <> "") Then
                        fp_DeleteAccountLine()
                        ViewState("DeleteLineItemOperation") = True
                    End If

                    ' Table position is tracked apart from the grid index ctr. Skipped grid items
                    ' do not advance it, and a parent journal row pushes it one ahead, so grid
                    ' items map in order onto the remaining table rows.
                    Dim ChildGridRowIndex As Integer = 0
                    For ctr As Integer = 0 To dg.Items.Count - 1
                        Dim APTransDetailIDStr As String = gf_CleanedHTMLDecode(dg.Items(ctr).Cells(gp_GetCellIndex(dg, "APTransDetailID")).Text & "")
                        Dim txtAmount As TextBox = CType(dg.Items(ctr).FindControl("txtAmount"), TextBox)

                        ' A grid item with no detail ID is a newly added line. It is ignored
                        ' unless it has both an amount and an account. Otherwise a blank table row
                        ' is appended and accepted, and it is filled through ChildGridRowIndex
                        ' below.
                        If String.IsNullOrEmpty(APTransDetailIDStr) Then
                            If txtAmount.Text = "" Or CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value = "" Then
                                Continue For
                            End If
                            Dim newRow As DataRow
                            newRow = dt_SplitGridDetails.NewRow()
                            dt_SplitGridDetails.Rows.Add(newRow)
                            dt_SplitGridDetails.AcceptChanges()
                        End If

                        ' Only the row at the current index is checked. If row 0 is a
                        ' JRNL_PARENT_ENTRY and the index is 0, the index moves to 1 before any
                        ' values are written.
                        If ChildGridRowIndex < dt_SplitGridDetails.Rows.Count AndAlso _
                            Not IsDBNull(dt_SplitGridDetails.Rows(ChildGridRowIndex)("TransactionType")) AndAlso _
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("TransactionType") = TransactionType.JRNL_PARENT_ENTRY Then
                            'In the case of the JRNL_PARENT_ENTRY, the first split row is the parent. If user is adding a line item, make sure its the 2nd row that gets affected
                            ChildGridRowIndex += 1
                        End If

                        Dim debitAccountID As String
                        Dim creditAccountID As String
                        Dim Amount As Decimal
                        If Not String.IsNullOrEmpty(APTransDetailIDStr) Then
                            ' An existing line with no table row left at the current index is
                            ' skipped without writing anything.
                            If dt_SplitGridDetails.Rows.Count = ChildGridRowIndex Then Continue For
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("APTransDetailID") = APTransDetailIDStr

                            'check if this line item is not a deleted line item
                            If (ViewState("DeleteLineItemOperation") IsNot Nothing AndAlso ViewState("DeleteLineItemOperation") = True AndAlso IsDeletedLineItem(APTransDetailIDStr) = True) Then
                                Continue For
                            End If
                        Else
                            ' New lines get a fresh GUID and their audit fields here. Existing
                            ' lines keep their stored ID and creation time.
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("APTransDetailID") = Guid.NewGuid.ToString
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("LastUpdated") = DateTime.UtcNow
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("LastUpdatedBy") = Session("gs_UserID")
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreatedOn") = DateTime.UtcNow
                        End If

                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("APTransactionID") = APTransactionID
                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("PayeeID") = CType(pGridrow.FindControl("hdnPayeeID"), HiddenField).Value
                        ' Payee type accepts either the name or the numeric code: "Employee" or
                        ' "1" gives EMPLOYEE, "Vendor" or "0" gives VENDOR, and "Client" or "2"
                        ' gives CLIENT. Any other value, including empty, stores DBNull.
                        If CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("PayeeType") = PayeeType.EMPLOYEE
                        ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("PayeeType") = PayeeType.VENDOR
                        ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("PayeeType") = PayeeType.CLIENT
                        Else
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("PayeeType") = DBNull.Value
                        End If
                        'Find APTransaction Table for the Current Grid Row and obtain the transaction type and the transaction DATE
                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("TransactionType") = TransactionId
                        ' The date is stored as the text typed in the row's date box.
                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("TransactionDate") = (CType(pGridrow.FindControl("txtTransDate"), System.Web.UI.WebControls.TextBox).Text)

                        ' A line with no account stops the whole method. It focuses the account
                        ' box and sets AccountMissing, and later grid items are not copied. The
                        ' table is also not stored back into Session on this call.
                        If CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value = "" Then
                            CType(dg.Items(ctr).FindControl("txtSplitAccountID"), TextBox).Focus()
                            ViewState("AccountMissing") = True
                            Exit Sub
                        End If

                        ' The adjustment sums across every processed line and is not reset in this
                        ' method.
                        If CType(dg.Items(ctr).FindControl("hdnfGNJRNLNEGADJ"), HiddenField).Value <> "" Then
                            fGNJRNLNEGADJ += CDec(CType(dg.Items(ctr).FindControl("hdnfGNJRNLNEGADJ"), HiddenField).Value)
                        End If

                        '5/12/2011 Ticket # 1643 Start
                        Amount = 0
                        ' The amount box is normalised with the global decimal conversion before
                        ' it is parsed. An empty box leaves Amount at 0 and sets AmountMissing,
                        ' but the line is still written with 0.
                        txtAmount.Text = gf_ConvertUSNumToGlobalDecimal(txtAmount.Text)
                        If txtAmount.Text <> "" Then
                            Amount = txtAmount.Text
                        Else
                            ViewState("AmountMissing") = True
                        End If
                        debitAccountID = CType(dg.Items(ctr).FindControl("hdnDebitAccountID"), HiddenField).Value
                        creditAccountID = CType(dg.Items(ctr).FindControl("hdnCreditAccountID"), HiddenField).Value
                        ' In Deposit mode, a negative amount on a line that has a debit account is
                        ' stored on the debit side. For example, -25 with hdnDebitAccountID set
                        ' gives DebitAccountID = split account and DebitAmount = -25, with both
                        ' credit fields null. A positive 25 goes to the credit side instead. In
                        ' Payment mode every line goes to the debit side.
                        If ViewState("AmountIn") IsNot Nothing AndAlso ViewState("AmountIn") = "Deposit" Then
                            'If the amount is in Deposit, amount should be in Credit column while saving.
                            'This is because the bank register for the split line, deposit is taken from credit column
                            'Handle the case for when the split line entry is on the left hand side which means that amount has been entered in the Debit column 
                            'In the LHS, this amount (Debit), actually represents negative of the Deposit side (since this is the bank register and every line gets reversed. SImilar to the Purchases UI).
                            'In the LHS, we are actually saving the Credit account and amount as debit account and amount respectively. This handling allows us to do that. 
                            'There is another handling added at flat rate, refer to that for details too
                            If Not String.IsNullOrEmpty(debitAccountID) And Amount < 0 Then
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAccountID") = CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAmount") = Amount
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAccountID") = DBNull.Value
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAmount") = DBNull.Value
                            Else
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAccountID") = CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAmount") = Amount
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAccountID") = DBNull.Value
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAmount") = DBNull.Value
                            End If
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("Amount") = Amount
                        Else
                            'If the amount is in payment then the payment always goes in Debit and deposit in Credit column
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAccountID") = CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("DebitAmount") = Amount
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("Amount") = Amount
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAccountID") = DBNull.Value
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("CreditAmount") = DBNull.Value
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("Amount") = Amount
                        End If
                        ' The running total adds each line's signed Amount and is not reset here,
                        ' so it keeps growing across calls unless it is cleared elsewhere.
                        fd_TotalSplitLineItemAmount += dt_SplitGridDetails.Rows(ChildGridRowIndex).Item("Amount")
                        '05/12/2011 Ticket # 1643 End

                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("Account") = CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value
                        ' Account and ThisAccountID both receive the split account ID.
                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("ThisAccountID") = CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value
                        dt_SplitGridDetails.Rows(ChildGridRowIndex)("TransactionMemo") = CType(dg.Items(ctr).FindControl("txtSplitMemo"), TextBox).Text

                        ' An empty class selection and the all-zero GUID selection are both stored
                        ' as DBNull.
                        If CType(dg.Items(ctr).FindControl("ddSplitClassID"), DropDownList).SelectedValue <> "" Then
                            If CType(dg.Items(ctr).FindControl("ddSplitClassID"), DropDownList).SelectedValue <> Guid.Empty.ToString Then
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("ClassID") = CType(dg.Items(ctr).FindControl("ddSplitClassID"), DropDownList).SelectedValue
                            Else
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("ClassID") = DBNull.Value
                            End If
                        Else
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("ClassID") = DBNull.Value
                        End If

                        ' The account type is looked up only when the hidden field is empty. The
                        ' result is cached back into that field so later passes over the same grid
                        ' skip the lookup.
                        AccountType = CType(dg.Items(ctr).FindControl("hdnAccountType"), HiddenField).Value
                        If String.IsNullOrEmpty(AccountType) Then
                            AccountType = CStr(gf_GetAccountTypeNameofAccount(CType(dg.Items(ctr).FindControl("hdnSplitAccountID"), HiddenField).Value))
                            CType(dg.Items(ctr).FindControl("hdnAccountType"), HiddenField).Value = AccountType
                        End If

                        ' AP lines take their AccountLineID from the payee box, and AR lines take
                        ' it from the project box. A missing payee or project only raises a
                        ' ViewState flag; the line is still kept. Every other account type clears
                        ' AccountLineID.
                        If AccountType.ToUpper = "ACCOUNTS PAYABLE" Then
                            If String.IsNullOrEmpty(CType(dg.Items(ctr).FindControl("txtSplitPayeeID"), TextBox).Text) Then
                                ViewState("APVendorMissing") = True
                            Else
                                'Update the vendor id
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("AccountLineID") = CType(dg.Items(ctr).FindControl("txtSplitPayeeID"), TextBox).Text
                            End If
                            AP_AP_AccountCtr += 1
                        ElseIf AccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then
                            If String.IsNullOrEmpty(CType(dg.Items(ctr).FindControl("txtSplitProjectID"), TextBox).Text) Then
                                ViewState("ARProjectMissing") = True
                            Else
                                'Update the Project id
                                dt_SplitGridDetails.Rows(ChildGridRowIndex)("AccountLineID") = CType(dg.Items(ctr).FindControl("txtSplitProjectID"), TextBox).Text
                            End If
                            AP_AP_AccountCtr += 1
                        Else
                            dt_SplitGridDetails.Rows(ChildGridRowIndex)("AccountLineID") = DBNull.Value
                        End If
                        ' The index advances only after a line has been written, which keeps grid
                        ' items and table rows aligned.
                        ChildGridRowIndex = ChildGridRowIndex + 1
                    Next
                    'Update the dt_SplitGridDetails table into the session  
                    Session("APTransactionDetails") = dt_SplitGridDetails
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so the caller sees no error, and any flags
            ' or rows already changed stay as they are.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Gets executed when there is a need to delete a split item line
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_DeleteAccountLine()
        Dim DeletedLineItemIDs As String()
        Dim i As Integer
        Dim dv As DataView
        Try
            ' The hidden field holds detail IDs separated by Chr(254). An ID with no matching row
            ' makes the (0) index throw. The Catch logs it, so the IDs after it are not deleted
            ' and the table is neither accepted nor stored.
            DeletedLineItemIDs = hdnDeleteLintItemIDs.Value.Split(Chr(254))
            dv = New DataView(dt_SplitGridDetails)

            For i = 0 To DeletedLineItemIDs.Length - 1
                dt_SplitGridDetails.Select("APTransDetailID='" & ff_EscapeFilterValue(DeletedLineItemIDs(i)) & "'")(0).Delete()
            Next

            ' AcceptChanges removes the deleted rows from the table, so the positional loop in
            ' fp_UpdateChildGridTable no longer sees them.
            dt_SplitGridDetails.AcceptChanges()
            Session("APTransactionDetails") = dt_SplitGridDetails
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub


    ''' <summary>Saves the APTransaction row of the transaction</summary>
    ''' <param name="pAPTransactionID"></param>
    ''' <remarks></remarks>
    Private Sub fp_UpdateAdapter(ByRef pAPTransactionID As String)
        Try
            ' The first Fill runs the adapter's existing SelectCommand and gives the table its
            ' columns. Those rows are then cleared and replaced by a query for this one
            ' transaction.
            daAPTransaction_Update = CType(Session("daAPTransaction_Update"), OleDb.OleDbDataAdapter)
            dsAP = New DataSet

            daAPTransaction_Update.Fill(dsAP, "APTransaction_1")
            ' Single quotes are doubled and closing braces are removed before wrapping. An ID
            ' "AB}" becomes {guid {AB}} for Jet and '{AB}' otherwise.
            Dim sqlTransactionID As String = Replace(Replace(pAPTransactionID, "'", "''"), "}", "")
            Dim strSQL As String = "SELECT * FROM APTransactionTable WHERE APTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & sqlTransactionID & "}}", " '{" & sqlTransactionID & "}'") & ";"
            daAPTransaction_Update.SelectCommand.CommandText = strSQL
            dsAP.Tables("APTransaction_1").Clear()
            daAPTransaction_Update.Fill(dsAP, "APTransaction_1")

            ' If the transaction already has a stored row, that row is updated; otherwise the else
            ' branch builds a new row and inserts it.
            Dim drAP() As DataRow = dsAP.Tables("APTransaction_1").Select("APTransactionID='" & ff_EscapeFilterValue(pAPTransactionID) & "'")
            Dim drAPTrans() As DataRow
            If drAP.Length > 0 Then
                drAP(0).BeginEdit()

                drAPTrans = (CType(ViewState("APTransaction"), DataTable)).Select("APTransactionID='" & ff_EscapeFilterValue(pAPTransactionID) & "'")

                ' Column names differ between the two tables. TRANSACTIONTYPE comes from Type, REF
                ' from NUM, TRANSACTIONDATE from Transaction Date, PAYEEID from PAYEE, and
                ' TRANSACTIONMEMO from TRANSACTION MEMO. LINKEDRECORDID is never overwritten.
                ' Every other column is copied by its own name, so the ViewState table needs a
                ' column with each of those names.
                For Each col As DataColumn In dsAP.Tables("APTransaction_1").Columns
                    If col.Caption.ToUpper = "TRANSACTIONTYPE" Then
                        drAP(0)("TRANSACTIONTYPE") = drAPTrans(0)("Type")
                    ElseIf col.Caption.ToUpper = "REF" Then
                        drAP(0)("REF") = drAPTrans(0)("NUM")
                    ElseIf col.Caption.ToUpper = "TRANSACTIONDATE" Then
                        drAP(0)("TRANSACTIONDATE") = drAPTrans(0)("Transaction Date")
                    ElseIf col.Caption.ToUpper = "PAYEEID" Then
                        drAP(0)("PAYEEID") = drAPTrans(0)("PAYEE")
                    ElseIf col.Caption.ToUpper = "TRANSACTIONMEMO" Then
                        drAP(0)("TRANSACTIONMEMO") = drAPTrans(0)("TRANSACTION MEMO")
                    ElseIf col.Caption.ToUpper = "LINKEDRECORDID" Then
                        Continue For
                    Else
                        drAP(0)(col.Caption) = drAPTrans(0)(col.Caption)
                    End If
                Next
                drAP(0).EndEdit()

                ' Passing the single row sends only that row's changes through the adapter.
                daAPTransaction_Update.Update(drAP)
            Else
                Dim drNew As DataRow
                drNew = dsAP.Tables("APTransaction_1").NewRow

                drNew.BeginEdit()

                ' The insert path uses the same column mapping as the update path. LINKEDRECORDID
                ' is left at its default on the new row.
                drAPTrans = (CType(ViewState("APTransaction"), DataTable)).Select("APTransactionID='" & ff_EscapeFilterValue(pAPTransactionID) & "'")

                For Each col As DataColumn In dsAP.Tables("APTransaction_1").Columns
                    If col.Caption.ToUpper = "TRANSACTIONTYPE" Then
                        drNew("TRANSACTIONTYPE") = drAPTrans(0)("Type")
                    ElseIf col.Caption.ToUpper = "REF" Then
                        drNew("REF") = drAPTrans(0)("NUM")
                    ElseIf col.Caption.ToUpper = "TRANSACTIONDATE" Then
                        drNew("TRANSACTIONDATE") = drAPTrans(0)("Transaction Date")
                    ElseIf col.Caption.ToUpper = "PAYEEID" Then
                        drNew("PAYEEID") = drAPTrans(0)("PAYEE")
                    ElseIf col.Caption.ToUpper = "TRANSACTIONMEMO" Then
                        drNew("TRANSACTIONMEMO") = drAPTrans(0)("TRANSACTION MEMO")
                    ElseIf col.Caption.ToUpper = "LINKEDRECORDID" Then
                        Continue For
                    Else
                        drNew(col.Caption) = drAPTrans(0)(col.Caption)
                    End If
                Next

                drNew.EndEdit()
                dsAP.Tables("APTransaction_1").Rows.Add(drNew)

                daAPTransaction_Update.Update(dsAP.Tables("APTransaction_1"))

            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>Rewrites the APTransactionDetails rows of the transaction</summary>
    ''' <param name="pAPTransactionID"></param>
    ''' <remarks></remarks>
    Private Sub fp_UpdateAdapter_Details(ByRef pAPTransactionID As String)
        Try

            ' The adapter comes from Session, and its first Fill gives the dataset the detail
            ' table's columns.
            daAPTransactionDetails_Update = CType(Session("daAPTransactionDetails_Update"), OleDb.OleDbDataAdapter)
            dsAP = New DataSet

            daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")


            ' All detail rows of this transaction are deleted before the current lines are
            ' inserted below, so saving twice does not duplicate lines. If the later Update
            ' throws, the rows deleted here are not restored by this method: the error is passed
            ' on, so the save is not reported done and the lines can be saved again.
            Dim sqlTransactionID As String = Replace(Replace(pAPTransactionID, "'", "''"), "}", "")
            gf_ExecuteQuery(CType(Session("cnGlobal"), OleDb.OleDbConnection), "delete from APTransactionDetails where ApTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & sqlTransactionID & "}}", " '{" & sqlTransactionID & "}'"))

            If Not dsAP.Tables("APTransaction") Is Nothing Then
                dsAP.Tables("APTransaction").Select("ApTransactionID= '" & ff_EscapeFilterValue(pAPTransactionID) & "'")(0).delete()
                dsAP.Tables("APTransaction").AcceptChanges()
            End If

            ' A WHERE 1=2 query returns no rows but keeps the schema. Every row added afterwards
            ' is therefore new, and the Update call inserts all of them.
            Dim strSQL As String = "SELECT * FROM APTransactionDetails WHERE 1=2;"
            daAPTransactionDetails_Update.SelectCommand.CommandText = strSQL

            If Not dsAP.Tables("APTransactionDetails_1") Is Nothing Then
                dsAP.Tables("APTransactionDetails_1").Clear()
            End If

            daAPTransactionDetails_Update.Fill(dsAP, "APTransactionDetails_1")
            ' The lines to save are taken from the session table, filtered to this transaction.
            ' Only columns with a matching name in that table are copied; the rest stay at their
            ' defaults.
            Dim drAP() As DataRow = CType(Session("APTransactionDetails"), DataTable).Select("APTransactionID='" & ff_EscapeFilterValue(pAPTransactionID) & "'")

            For Each drAPTrans As DataRow In drAP

                Dim drNew As DataRow
                drNew = dsAP.Tables("APTransactionDetails_1").NewRow

                drNew.BeginEdit()
                For Each col As DataColumn In dsAP.Tables("APTransactionDetails_1").Columns
                    If CType(Session("APTransactionDetails"), DataTable).Columns.Contains(col.Caption) Then
                        drNew(col.Caption) = drAPTrans(col.Caption)
                    End If
                Next
                drNew.EndEdit()
                dsAP.Tables("APTransactionDetails_1").Rows.Add(drNew)
            Next

            ' All rebuilt lines are inserted here, after the earlier delete has removed the stored
            ' ones.
            daAPTransactionDetails_Update.Update(dsAP.Tables("APTransactionDetails_1"))
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            ' Unlike the other methods in this region, the error is rethrown after logging so the
            ' caller knows the detail save failed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Looks the ID up in the employee, client and client contact tables. Their columns are aliased
    ''' to shared names so the UNION yields one address shape, and the result holds a row from
    ''' whichever tables contain that ID. On an exception the error is logged and the function
    ''' returns Nothing.
    ''' </summary>
    Private Function ff_GetPayeeAddress(ByVal PayeeID As String) As DataTable
        Try
            Dim sqlPayeeID As String = Replace(PayeeID, "'", "''")
            Dim strSQL As String = String.Empty
            strSQL = "select e.EmpCompany as company,e.EmpStreet as street1,e.EmpStreet2 as street2,e.EmpCity as city,e.EmpState as state,e.EmpZip as zip,e.EmpCountry as country,e.EmpFName AS FName,e.EmpMI AS MI,e.EmpLName AS LName from Employee as e where e.EmployeeID='" & sqlPayeeID & "'"
            strSQL = strSQL & " union "
            strSQL = strSQL & "select c.ClientCompany as company,c.ClientStreet as street1,c.ClientStreet2 as street2,c.ClientCity as city,c.ClientState as state, c.ClientZip as zip,c.ClientCountry as country,c.ClientFName AS FName,c.ClientMI AS MI,c.ClientLName AS LName from Client as c where c.ClientID='" & sqlPayeeID & "'"
            strSQL = strSQL & " union "
            strSQL = strSQL & "select cc.CliConCompany as company,cc.CliConStreet as street1,cc.CliConStreet2 as street2,cc.CliConCity as city,cc.CliConState as state,cc.CliConZip as zip,cc.CliConCountry as country,cc.CliConFName AS FName,cc.CliConMI AS MI,cc.CliConLName as LName from ClientContact as cc where cc.CliConID='" & sqlPayeeID & "'"
            Return gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), strSQL, True)
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>Quotes a value for use inside a single-quoted DataTable filter literal</summary>
    Private Shared Function ff_EscapeFilterValue(ByVal pValue As String) As String
        ' Doubling single quotes keeps a value inside a quoted filter literal, so "a'b" becomes
        ' "a''b".
        Return Replace(pValue, "'", "''")
    End Function
#End Region

End Class
