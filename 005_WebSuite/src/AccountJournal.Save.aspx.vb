' Saves one row of the account journal grid as a transaction header plus its split details.
' fp_SaveTransaction reads the row's hidden cells and stops early for invalid transfers, saved
' part entries and consolidated parents. A row marked "-1" is updated in place and then jumps past
' the insert. Any other row gets a GUID and is inserted through fp_InsertEntryInToApTransaction.
' Both paths meet at a shared label that checks ViewState flags, adjusts the amount for part
' shares, confirms the splits balance and pushes the header and details through the adapters.
' State is shared through ViewState ("APTransaction" and the missing-data flags), Session (the
' details table and header adapter) and page fields such as fGNJRNLNEGADJ and AP_AP_AccountCtr.
Imports BQI.AccountingGateway2014
Imports System.Web.UI.WebControls

Partial Public Class AccountJournal
    Inherits BasePage

    ''' <summary>
    ''' Returns True only after the whole save has run. Every early exit, including a caught
    ''' exception, yields the default False. The grid row is passed ByRef and its APTransactionID
    ''' cell may be rewritten with a new id.
    ''' </summary>
    Private Function fp_SaveTransaction(ByRef rw As DataGridItem, ByVal isNewEntry As Boolean) As Boolean
        Try
            Dim ls_APTransactionNo As String = ""
            Dim lb_isParentEntry As Boolean
            Dim lo_TempTransactionType As mdlAP.TransactionType
            Dim ls_IsConsolidatedEntry As String
            Dim lb_2002 As Boolean
            Dim lv_APTransactionID As String
            Dim lstr_AccountType As String
            Dim HasPartEntry As Boolean
            Dim pvDT_Recon As DataTable
            Dim ls_APTransactionID As String

            ' This cell decides the route: "-1" marks an existing row to update, and any value
            ' other than empty or "0" allows the part-transaction hand-off below. Appending ""
            ' keeps the text from being Nothing.
            ls_APTransactionID = mdlGProc.gf_CleanedHTMLDecode((rw.Cells(gp_GetCellIndex(gridAcctJournal, "IsSavedTransaction")).Text.Trim() & ""))
            lo_TempTransactionType = mdlAP.gf_CleanTransactionType(rw.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)
            ' The transfer check runs before any row data is read further, so a -1 result stops
            ' the save with no database work.
            If fIsInvalidTransferAccounts = -1 Then
                Alert.Show("A Transfer needs Balance Sheet Accounts on both sides. Please change the transaction account.", "alert", False, "MID", "Information")
                Return False
            End If

            lstr_AccountType = ""
            '30 March 2011

            If Not String.IsNullOrEmpty(mdlGProc.gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text)) Then
                ' The decoded text is converted implicitly to Boolean, so it must read as True or
                ' False. Other text throws and ends in the outer Catch, which returns False.
                HasPartEntry = mdlGProc.gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text)
            Else
                HasPartEntry = False
            End If

            '======================================
            lstr_AccountType = mdlAP.gf_GetAccountTypeNameofAccount((CType(rw.FindControl("hdnAccountID"), HiddenField)).Value)

            '30 March 2011
            '21 June 2011
            If ls_APTransactionID <> "" AndAlso ls_APTransactionID <> "0" Then
                ' Saved part transactions go to fp_HandlePartTransactions instead, and False tells
                ' the caller this method did not complete the save.
                If HasPartEntry Then
                    fp_HandlePartTransactions(rw)
                    Return False
                End If
            End If

            '====================================================
            'Code added for ticket No. 2011
            'To avoid update the consolidated entry from AJ screen

            ls_IsConsolidatedEntry = mdlGProc.gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridAcctJournal, "IS_CONSOLIDATED_ENTRY")).Text)
            ' Empty text counts as not consolidated. A true value ends the save without changes,
            ' so consolidated entries are not updated from this grid.
            lb_isParentEntry = If(Not String.IsNullOrEmpty(ls_IsConsolidatedEntry), CBool(ls_IsConsolidatedEntry), False)

            If lb_isParentEntry Then
                Return False
            End If

            ' Created up front so the reconciliation loop near the end can read Rows.Count on the
            ' insert path, where the reconciliation check never runs and the table stays empty.
            pvDT_Recon = New DataTable

            If ls_APTransactionID = "-1" Then
                Dim lv_IsVoid As Boolean = False
                ' A voided check cannot be edited. The grid is refilled before the alert so it
                ' shows the stored values again.
                If Not String.IsNullOrEmpty(mdlGProc.gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridAcctJournal, "IsVoid")).Text.Trim() & "")) Then
                    lv_IsVoid = rw.Cells(gp_GetCellIndex(gridAcctJournal, "IsVoid")).Text.Trim()
                    If lv_IsVoid Then
                        fp_FillTransactions()
                        Alert.Show("Check transactions that are voided cannot be updated.", "alert", False, "MID", "Information")
                        Return False
                    End If
                End If
                ls_APTransactionNo = mdlGProc.gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text & "")
                ' The update is called with False here, and with True on the AR/AP path below. The
                ' flags checked next are read from ViewState right after it.
                fp_UpdateEntryInApTransaction(rw, False)

                ' Each flag is reset when it fires, so its alert appears once and the next save
                ' starts clear.
                If ViewState("ARProjectMissing") IsNot Nothing Then
                    If ViewState("ARProjectMissing") = True Then
                        Alert.Show("Accounts Receivable entries require an associated " & Session("gs_Project_CusLabels_0") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                        ViewState("ARProjectMissing") = False
                        Return False
                    End If
                End If

                If ViewState("APVendorMissing") IsNot Nothing Then
                    If ViewState("APVendorMissing") = True Then
                        Alert.Show("Accounts Payable entries require an associated " & Session("VNDRCustonLabel") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                        ViewState("APVendorMissing") = False
                        Return False
                    End If
                End If

                'Fetch APTransactionDetails and call fp_UpdateAdapter_Details function to update spilts into APTransactionDetails table.
                Try

                    'To Accomodate Recon Entry Update
                    hdnReconcileMode.Value = "Save"

                    'Store Recon Details for Main Transaction
                    pvDT_Recon = mdlAP.gf_CheckAndUpdateSplitEntryRenconciliation(CType(Session("APTransactionDetails_AJ"), DataTable), lb_2002, ls_APTransactionNo, "Confirmation")
                    ' lb_2002 is passed into the reconciliation check and read afterwards. When it
                    ' is true, fb_ReconEntry is set to True and the save stops with False.
                    If lb_2002 Then
                        fb_ReconEntry = True
                        Return False
                    End If
                Catch ex As Exception
                    ' Exceptions from the reconciliation step are logged, and the save goes on to
                    ' the shared checks.
                    mdlGProc.gp_LogExceptionHandler(ex, False, "")
                Finally
                    pvDT_Recon.Dispose()
                End Try

                ' The update path skips both the new-row insert and fp_ValidateAccountAP_AR, and
                ' resumes at the shared checks.
                GoTo InsertEntryInToAPTransactionTbl
            Else
                ' When an AR/AP entry is already in process, no new row is inserted. The row is
                ' validated below and then updated through fp_UpdateEntryInApTransaction with
                ' True.
                If Me.ViewState("AP_AREntryInProcess") IsNot Nothing AndAlso Me.ViewState("AP_AREntryInProcess") = True Then
                    'AR/AP entry already in process: it is validated below
                Else
                    Dim lo_GUID As Guid = Guid.NewGuid()
                    ls_APTransactionNo = lo_GUID.ToString()
                    ' The GUID is written back into the grid cell before inserting. The insert
                    ' reads the id from this cell, and the lookup further down reads it again to
                    ' find the header row in ViewState.
                    rw.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text = ls_APTransactionNo
                    fp_InsertEntryInToApTransaction(rw)
                End If
            End If

            If fp_ValidateAccountAP_AR(rw) = False Then
                Return False
            End If

            ' AP_AREntryInProcess is cleared after the deferred update, so the next new row takes
            ' the normal insert branch.
            If ViewState("AP_AREntryInProcess") = True Then
                fp_UpdateEntryInApTransaction(rw, True)
                ViewState("AP_AREntryInProcess") = False
            End If
InsertEntryInToAPTransactionTbl:

            ' These flags are checked after both paths meet. The first one set decides the message
            ' and is cleared when shown.
            If ViewState("AccountMissing") IsNot Nothing Then
                If ViewState("AccountMissing") = True Then
                    Alert.Show("Account missing. Please specify an account.", "alert", False, "MID", "Information")
                    ViewState("AccountMissing") = False
                    Return False
                End If
            End If

            If ViewState("AmountMissing") = True Then
                ViewState("AmountMissing") = False
                Alert.Show("Amount Missing. Please specify an amount for the transaction.", "alert", False, "MID", "Information")
                Return False
            End If

            ' A transaction with more than one A/R or A/P account is rejected, and the grid is
            ' refilled with its stored data.
            If AP_AP_AccountCtr > 1 Then
                Alert.Show("You cannot use more than one A/R or A/P account in the same transaction", "alert", False, "MID", "Information")
                fp_FillTransactions()
                Return False
            End If

            'VALIDATE ENTRY IN APTransactionDetails TABLE WITH SPLITS
            'IF BALANCED THEN
            mdlAP.gp_UpdateRefNumber(ls_APTransactionNo)
            lv_APTransactionID = rw.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
            ' rows(0) is the header row. On the insert path, fp_InsertEntryInToApTransaction
            ' stored this table in ViewState with the new id in it.
            Dim rows() As DataRow = CType(Me.ViewState("APTransaction"), DataTable).Select("APTransactionID='" & lv_APTransactionID & "'")

            '________________________
            '12 JULY 2011
            '14 July 2011
            If Not rows(0)("OriginalTransAmount") Is DBNull.Value Then
                ' Part-share adjustment, applied only when a nonzero original amount differs from
                ' both the part share and the current amount. The new amount is original + (amount
                ' − share) − fGNJRNLNEGADJ, and it also becomes the new original. Example:
                ' original 100, share 40, amount 70 and adjustment 5 give 100 + 30 − 5 = 125 for
                ' both fields.
                If rows(0)("OriginalTransAmount") <> 0 Then
                    If Not rows(0)("EntryPartShare") Is DBNull.Value Then
                        If rows(0)("EntryPartShare") <> rows(0)("OriginalTransAmount") Then
                            If rows(0)("OriginalTransAmount") <> rows(0)("TransactionAmount") Then
                                rows(0)("TransactionAmount") = rows(0)("OriginalTransAmount") + (rows(0)("TransactionAmount") - rows(0)("EntryPartShare"))
                                rows(0)("TransactionAmount") = rows(0)("TransactionAmount") - fGNJRNLNEGADJ
                                rows(0)("OriginalTransAmount") = rows(0)("TransactionAmount")
                            End If
                        End If
                    End If
                End If
            End If


            'TO GET CHK CHECK NO ASSIGN NOW indicating check is to be printed
            If rows(0)("Type") = mdlAP.TransactionType.Check Then
                ' A check with an empty Ref is marked "To Print".
                If rows(0)("Ref") & "" = "" Then
                    rows(0)("Ref") = "To Print"
                End If
            End If
            'For Ticket 764 in WELLEZA
            Dim row_Details() As DataRow = CType(Session("APTransactionDetails_AJ"), DataTable).Select("APTransactionID='" & lv_APTransactionID & "'")

            ' The splits for this id in the session details table must balance against the header
            ' amount. Exit Function then returns the default False before either adapter runs.
            If Not mdlAP.gf_IsBalancedEntry(row_Details, rows(0)("TransactionAmount")) Then
                Alert.Show("This transaction has errors and cannot be saved. Please review the transaction before saving.", "alert", False, "MID", "Information")
                Exit Function
            End If

            ' The header is written before its details.
            fp_UpdateAdapter(rows(0)("APTransactionID").ToString())

            ' rows is reused for the detail rows. rows(0) needs at least one split with this id;
            ' with none, the index throws and the outer Catch logs it and returns False.
            rows = CType(Session("APTransactionDetails_AJ"), DataTable).Select("APTransactionID='" & lv_APTransactionID & "'")
            fp_UpdateAdapter_Details(rows(0)("APTransactionID").ToString())

            '_________________
            'To update recon descrepancy
            fp_UpdateAuxiliaryTables(rw)

            ' Applies each reconciliation change collected on the update path, passing the recon
            ' id, change type, detail id and the new and original amounts.
            If pvDT_Recon.Rows.Count > 0 Then
                For Each L_DR As DataRow In pvDT_Recon.Rows
                    mdlAP.gp_UpdateReconDiscrepancy(L_DR.Item("ReconID").ToString(), L_DR.Item("ChangeType"), L_DR.Item("APDetailID").ToString(), L_DR.Item("NewAmount"), L_DR.Item("OriginalAmount"))
                Next
            End If

            ' The adjustment is cleared only after a full save, so it is not applied again to the
            ' next row.
            fGNJRNLNEGADJ = 0

            Return True
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds a header row from the grid row's cells and controls and writes it through the session
    ''' adapter. It then inserts the split details for that header.
    ''' </summary>
    Private Sub fp_InsertEntryInToApTransaction(ByRef pGridRow As DataGridItem)

        Try
            ' The adapter and dataset are loaded from Session on first use and reused on later
            ' calls.
            If daAPTransaction Is Nothing Then
                daAPTransaction = CType(Session("daAPTransaction_AJ"), OleDb.OleDbDataAdapter)
                dsAP = New DataSet
                daAPTransaction.Fill(dsAP, "APTransaction")
            End If

            Dim lrowNew As DataRow
            lrowNew = dsAP.Tables("APTransaction").NewRow


            With lrowNew
                ' The id comes from the grid cell that fp_SaveTransaction has just set to a new
                ' GUID.
                .Item("APTransactionID") = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text
                .Item("Payee") = CType(pGridRow.FindControl("hdnPayeeID"), HiddenField).Value
                .Item("Transaction Date") = CType(pGridRow.FindControl("txtTransDate"), TextBox).Text
                .Item("CheckID") = DBNull.Value
                .Item("Transaction Memo") = mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "Transaction Memo")).Text)
                .Item("TransactionAmount") = pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text
                .Item("Type") = [Enum].Parse(GetType(mdlAP.TransactionType), mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "Type")).Text))
                .Item("Balance") = DBNull.Value
                .Item("Ref") = CType(pGridRow.FindControl("txtRefernce"), TextBox).Text
                ' PayeeType accepts either the name or its numeric code, so "Vendor" and "0" both
                ' map to VENDOR. Any other value stores null.
                If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
                    .Item("PayeeType") = mdlAP.PayeeType.EMPLOYEE
                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
                    .Item("PayeeType") = mdlAP.PayeeType.VENDOR
                ElseIf CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
                    .Item("PayeeType") = mdlAP.PayeeType.CLIENT
                Else
                    .Item("PayeeType") = DBNull.Value
                End If

                .Item("CreatedOn") = DateTime.UtcNow
                .Item("LastUpdatedBy") = Session("gs_UserID")
                .Item("LastUpdated") = DateTime.UtcNow

                ' Increase keeps the text as typed, while Decrease goes through CDec. When both
                ' boxes hold text, Decrease runs second and wins for AmountIn and
                ' OriginalTransAmount.
                If Not String.IsNullOrEmpty((CType(pGridRow.FindControl("txtIncrease"), TextBox).Text)) Then
                    Me.ViewState("AmountIn") = "Increase"
                    .Item("Increase") = CType(pGridRow.FindControl("txtIncrease"), TextBox).Text
                    .Item("OriginalTransAmount") = .Item("Increase")
                Else
                    .Item("Increase") = DBNull.Value
                End If

                If Not String.IsNullOrEmpty((CType(pGridRow.FindControl("txtDecrease"), TextBox).Text)) Then
                    Me.ViewState("AmountIn") = "Decrease"
                    .Item("Decrease") = CDec(CType(pGridRow.FindControl("txtDecrease"), TextBox).Text)
                    .Item("OriginalTransAmount") = .Item("Decrease")
                Else
                    .Item("Decrease") = DBNull.Value
                End If

                .Item("IsParentEntry") = DBNull.Value
                ' The parent account is the journal's account held in ViewState. The part-share,
                ' consolidation, void and recon fields start empty and PartTransaction starts at
                ' 0, so later checks treat the new row as a plain entry.
                .Item("ParentAccountID") = ViewState("AccountID_AJ")
                .Item("EntryPartShare") = DBNull.Value

                If CType(pGridRow.FindControl("chkClearTransactions"), CheckBox).Checked Then
                    .Item("Cleared") = True
                Else
                    .Item("Cleared") = False
                End If
                .Item("ReconID") = DBNull.Value
                .Item("PartTransaction") = 0
                .Item("IS_CONSOLIDATED_ENTRY") = DBNull.Value
                .Item("IsVoid") = DBNull.Value
                .Item("Account") = CType(pGridRow.FindControl("hdnAccountID"), HiddenField).Value
            End With

            dsAP.Tables("APTransaction").Rows.Add(lrowNew)

            'Update Database with Adapter for APTransaction Table
            dsAP.Tables("APTransaction").AcceptChanges()
            daAPTransaction.Update(dsAP.Tables("APTransaction"))
            ' The adapter goes back to Session and the table goes to ViewState, where
            ' fp_SaveTransaction looks up this row by its id.
            Session("daAPTransaction_AJ") = daAPTransaction
            Me.ViewState("APTransaction") = dsAP.Tables("APTransaction")

            ' The parsed type is kept in lo_TransactionType and passed to both details inserts.
            lo_TransactionType = [Enum].Parse(GetType(mdlAP.TransactionType), mdlGProc.gf_CleanedHTMLDecode(pGridRow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "Type")).Text))

            'In case of AR AP Entry
            fp_InsertEntryInToApTransactionDetailsTable(lrowNew, pGridRow, lo_TransactionType, False)
            ' Details are inserted twice with the same row and type: first with the last argument
            ' False, then with True.
            fp_InsertEntryInToApTransactionDetailsTable(lrowNew, pGridRow, lo_TransactionType, True)

        Catch ex As Exception
            ' Failures are logged and not rethrown, so fp_SaveTransaction carries on to its own
            ' validation.
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Class
