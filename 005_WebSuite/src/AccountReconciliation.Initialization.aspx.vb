Imports System.Security.AccessControl
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Security
Imports System.Linq
Imports System.Drawing
Imports BQTimeClockNETWebService.TimeClockAuthenticationService
Partial Public Class AccountReconciliation : Inherits BasePage
#Region " Global scope variables "
#End Region

#Region " Page controls "
#End Region


#Region "Custom Code Defined here"

#Region " Declare Reconciliation object that will be used on the page.  "

    ''' <summary>
    ''' Reconcile Bank Statement
    ''' </summary>
    ''' <param name="pIsDraft">true for SAVE AS DRAFT, false for SAVE RECONCILED</param>
    ''' <param name="pIsClosing">true when Save as Draft called from clsing page</param>
    Private Sub fp_InitReconiliation(ByRef pIsDraft As Boolean,
                                     Optional ByRef pIsClosing As Boolean = False)
        ' Order matters: remove the old draft, insert the header row, copy the grid ticks into
        ' dsAP, set the draft or final state, write the transactions, and on a final save add the
        ' charge entries.
        Dim SQLN As String = ""
        Dim msg As String = ""
        Try
            'Delete all previous Draft Recon statuses for the account
            SQLN = "DELETE FROM Reconciliation WHERE IsDraftRecon=-1  AND AccountID='" & Replace(fsCurrentReconAccountID, "'", "''") & "'"
            gf_ExecuteQuery(Session("cnGlobal"), SQLN)

            ' Create insert statement from the datatable from datagrid
            SQLN = "INSERT INTO Reconciliation "
            SQLN += "(ReconID,AccountID,StatementDate,TransactionDate,BeginningBalance,EndingBalance,ReconSerial,"
            SQLN += "Debits,Credits,ServiceAccountID,ServiceAmount,InterestAccountID,InterestAmount,FCAccountID,FCAmount,IsDraftRecon) "

            SQLN += " VALUES ("
            'ReconID
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Jet and the other providers take a GUID literal in different forms. The same
                ' choice is made wherever ReconID is compared, so both forms must stay in step.
                SQLN &= " {guid {" & fReconID.ToString & "}},"
            Else
                SQLN &= " '{" & fReconID.ToString & "}',"
            End If

            'AccountID
            SQLN &= "'" & Replace(fsCurrentReconAccountID, "'", "''") & "',"
            'Statement Date
            SQLN &= gf_GetDecimalDate(CDate(txtStatementDate.Text)) & ","
            'Current Date
            SQLN = SQLN & gf_GetDecimalDate(Now()) & ","
            'Beginning Balances
            SQLN = SQLN & gf_CleanNumber(CDbl(lblBeginningBalanceValue.Text).ToString) & ","
            'Ending Balance
            SQLN = SQLN & gf_CleanNumber(CDbl(lblEndingBalance.Text).ToString) & ","
            'Reconcilliation Number
            SQLN = SQLN & fCurrentReconNumber & ","
            'Debits Total
            SQLN = SQLN & gf_CleanNumber(CDbl(lblDebitsTotal.Text).ToString) & ","
            'Credits Total
            SQLN = SQLN & gf_CleanNumber(CDbl(lblCreditsTotal.Text).ToString) & ","

            'Check for service charge & interest
            If (hdnServiceChargeAccountID.Value & "" <> "") Then
                SQLN = SQLN & "'" & Replace(hdnServiceChargeAccountID.Value, "'", "''") & "',"  'ServiceAccountID
                ' The service amount is stored as its absolute value. Interest and finance amounts
                ' keep the sign their label shows.
                SQLN = SQLN & gf_CleanNumber(Math.Abs(CDbl(lblServChg.Text)).ToString) & "," 'Sevice Amount
            Else
                SQLN = SQLN & "NULL,NULL,"
            End If

            If (hdnInterestEarnedAccountID.Value & "" <> "") Then
                SQLN = SQLN & "'" & Replace(hdnInterestEarnedAccountID.Value, "'", "''") & "',"  'InterestAccountID
                SQLN = SQLN & gf_CleanNumber(CDbl(lblIntEarned.Text).ToString) & "," 'Interest Amount
            Else
                SQLN = SQLN & "NULL,NULL,"
            End If

            'Check for Finance charge & Balance Adjustment
            If (hdnFinanceChargeAccountID.Value & "" <> "") Then
                SQLN = SQLN & "'" & Replace(hdnFinanceChargeAccountID.Value, "'", "''") & "',"
                SQLN = SQLN & gf_CleanNumber(If(txtFinanceCharge.Text & "" = "", 0.0, CDbl(txtFinanceCharge.Text)).ToString) & ","
            Else
                SQLN = SQLN & "NULL,NULL,"
            End If

            ' CInt(True) is -1 in VB, so a draft row stores IsDraftRecon=-1 and a final row stores
            ' 0. The DELETE at the top of this method matches on -1 for that reason.
            SQLN = SQLN & CInt(pIsDraft).ToString()

            SQLN = SQLN & ")"

            gf_ExecuteQuery(Session("cnGlobal"), SQLN)

            'Update APTransactionDetails table
            fp_UpdateMissingReconID()

            'Update the datasetDS
            fp_AcceptGridData()

            'Set the Recon part of APTransaction Details (Credits & Debits Table in dsAP
            'Set Recon status to "NotReconciled" Clear = 2
            If pIsDraft Then
                ' A draft turns every non-zero Clear into 2 and drops its ReconID. The ticks
                ' survive in the table without being tied to a reconciliation.
                fp_SetReconTransientState(False)
            Else
                ' When a loaded draft becomes final, the rows held at 2 go back to 1. Without a
                ' draft, the 1/0 values from fp_AcceptGridData are written as they are.
                If fbIsDraftRecon Then
                    'Reset All cleared transactions to be NOTCLEAR again
                    fp_SetReconTransientState(True)
                End If
            End If
            'Update the APtransactionDetails table
            daCreditRenconcile.Update(dsAP.Tables("Credits"))
            daDebitRenconcile.Update(dsAP.Tables("Debits"))

            'Reset Confirm Dialog
            If Not pIsDraft Then
                ' Debit accounts get service charge and interest entries, and other accounts get
                ' only a finance charge. Blank or zero amounts add no entry, and drafts never add
                ' any.
                If fbIsDebitAccount Then
                    'Service Charge & Interest
                    If hdnServiceChargeAccountID.Value & "" <> "" AndAlso
                        txtServiceCharge.Text & "" <> "" Then
                        If CDbl(txtServiceCharge.Text) <> 0.0 Then _
                            Me.fp_MakeAPTablesEntry(False, "Service charge", CDbl(txtServiceCharge.Text),
                                hdnServiceChargeAccountID.Value, CDbl(txtServiceCharge.Text))
                    End If
                    If hdnInterestEarnedAccountID.Value & "" <> "" AndAlso
                        txtInterestEarned.Text & "" <> "" Then
                        If CDbl(txtInterestEarned.Text) <> 0.0 Then
                            Me.fp_MakeAPTablesEntry(False, "Interest earned", CDbl(txtInterestEarned.Text),
                                hdnInterestEarnedAccountID.Value, , CDbl(txtInterestEarned.Text))
                        End If
                    End If
                Else
                    'Financing & Balance Adjustment
                    If hdnFinanceChargeAccountID.Value & "" <> "" AndAlso
                        txtFinanceCharge.Text & "" <> "" Then
                        If CDbl(txtFinanceCharge.Text) <> 0.0 Then _
                            Me.fp_MakeAPTablesEntry(False, "Finance charge", CDbl(txtFinanceCharge.Text),
                                hdnFinanceChargeAccountID.Value, CDbl(txtFinanceCharge.Text))
                    End If
                End If

                msg = TimeLockRegLic.gs_ProdName & " has successfully reconciled your account balance for this account."
                msg += "All the selected transactions have been marked cleared in the account register."
                msg += "-Choose Report to view the current reconciliation report."
                msg += "-Choose Close && New to reconcile another account."
                msg += "-Choose Close to close the current reconciliation process."

                lblconformationTextVal.InnerText = msg
                btnYes.Text = "Report"
                btnNo.Text = "Close and New"
                btnCancel.Text = "Close"

                fsReconciliationStatus = "COMPLETE"
                Session("fsReconciliationStatus") = fsReconciliationStatus
                Me.HideConfirmationPanel(False)
            Else
                ' Saving a draft while closing leaves fReconSaved and its session copy untouched.
                If Not pIsClosing Then
                    'set on ok click
                    fReconSaved = True
                    Session("fReconSaved") = True
                End If
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("The reconciliation could not be saved.", "alert", False, "MID", "Information")
        End Try
    End Sub

    ''' <summary>
    ''' Undo Previous Reconciliation
    ''' 1- Delete the last reconciliation from the recon table
    ''' 2- Set cleared = False on all transactions from the last recon
    ''' 3- Delete any recon discrepancies that are attached to the last reconciliation
    ''' </summary>
    ''' <remarks>Added 29 Jan 2015</remarks>
    Private Sub fp_UndoPreviousReconciliation()
        Dim deletedTransactionsValue As String = "0"
        Dim Msg As String = ""
        Try
            'A account must be chosen
            If hdnReconciliationAccountID.Value & "" = "" Then
                Msg = "Please choose an account to reconcile before attempting an undo reconciliation process"
                Alert.Show(Msg, "alert", False, "MID", "Information")
                Exit Sub
            End If

            'Check we have previous recons to Delete
            If fCurrentReconNumber = 1 Then
                Msg = "There are no previous reconciliations for this account."
                Alert.Show(Msg, "alert", False, "MID", "Information")
                Exit Sub
            End If

            'Retrieve the beginning balance of the previous reconciliation
            deletedTransactionsValue = gf_ExecuteQueryScalar("SELECT BeginningBalance " _
                & "FROM Reconciliation WHERE AccountID='" & Replace(hdnReconciliationAccountID.Value, "'", "''") _
                & "' AND ReconSerial=" & fCurrentReconNumber - 1 & ";", Context.Session("cnGlobal"))

            ' An empty result means no row matched. It becomes "0" so the CDbl call below does not
            ' fail.
            If deletedTransactionsValue = "" Then
                deletedTransactionsValue = "0"
            End If

            'Confirmation dialog to check with user
            Msg = "Undoing the previous reconciliation will have the following effect on your account beginning balance.\n"
            Msg += "Current Beginning Balance:  " & lblBeginningBalanceValue.Text & "\n"
            Msg += "Previous Beginning Balance:  " & CDbl(deletedTransactionsValue).ToString("c") & "\n"
            Msg += "Undoing a previous reconciliation also removes the cleared status of all transactions, service charges, interest and balance adjustments.\n"
            Msg += "You will need to reconcile your previous statement again."
            BQJavaScriptGlobalLib.Confirm(Msg, "hdnUndoPreviousReconciliation", "Account Reconciliation",
                                          "Ok", "Cancel", "false")

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Confirm previous recon undo
    ''' </summary>
    ''' <remarks>Added 29 Jan 2015</remarks>
    Private Sub fp_ConfirmUndo()
        Dim sqln As String = ""
        Dim Msg As String = ""
        Dim selectSQL = ""
        Dim ReconDeletedGUID As String = ""
        Try
            'Deleted previous Recon & Discrepancies & Remove Transaction Cleared flags
            selectSQL = "SELECT ReconID FROM Reconciliation WHERE AccountID='" & Replace(hdnReconciliationAccountID.Value, "'", "''") & "' AND ReconSerial=" & fCurrentReconNumber - 1 & ";"
            ' Read the ReconID before anything is deleted, because each later statement finds its
            ' rows by this value.
            ReconDeletedGUID = gf_ExecuteQueryScalar(selectSQL, Context.Session("cnGlobal"))

            ' Delete the last recon from the recon table
            sqln = "DELETE FROM Reconciliation WHERE ReconID="
            ' This uses the same GUID literal format as the insert in fp_InitReconiliation.
            sqln += IIf(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ReconDeletedGUID & "}}", " '{" & ReconDeletedGUID & "}'")
            gf_ExecuteQuery(Context.Session("cnGlobal"), sqln)

            'Updates the serial of the previous last recons
            sqln = "Update Reconciliation " & _
                    " Set ReconSerial=ReconSerial-1 " & _
                    " WHERE AccountID='" & Replace(hdnReconciliationAccountID.Value, "'", "''") & "' " & _
                    " and ReconSerial>" & fCurrentReconNumber - 1
            gf_ExecuteQuery(Context.Session("cnGlobal"), sqln)

            'Clear the cleared flags and Reconciliation IDs in APTransactionDetails
            sqln = "UPDATE APTransactionDetails SET IsCleared=0,ReconID=NULL WHERE ReconID="
            sqln += IIf(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ReconDeletedGUID & "}}", " '{" & ReconDeletedGUID & "}'")
            gf_ExecuteQuery(Context.Session("cnGlobal"), sqln)

            'Remove the discrepancy entries for the deleted reconciliation
            sqln = "DELETE FROM ReconDiscrepancies WHERE ReconID="
            sqln += IIf(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & ReconDeletedGUID & "}}", " '{" & ReconDeletedGUID & "}'")
            gf_ExecuteQuery(Context.Session("cnGlobal"), sqln)

            'Message + set recon
            Msg = "Previous reconciliation for this account has been undone.\n"
            ' Only the reconciliation row, the flags and the discrepancies go. Charge entries
            ' added by the final save stay in the register.
            Msg += "Please note that service charges, interest and balance adjustments have not been removed.\n"
            Msg += "If you want to reconcile from scratch you must manually remove these entries from the account register."
            Alert.Show(Msg, "Undo Previous Reconciliation Complete", False, "MID", "Information")

            'Set up for New Reconciliation after undo is completed
            fp_NewStatement(hdnReconciliationAccountID.Value)
            fsCurrentReconAccountID = ""
            Session("fsCurrentReconAccountID") = ""
            Exit Sub

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
            Alert.Show("The previous reconciliation could not be fully undone.", "alert", False, "MID", "Information")
        End Try
    End Sub

    ''' <summary>
    ''' Copy back the datagrid data into the dataset
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub fp_AcceptGridData()
        Dim intPageOffset As Integer
        Dim iCntr As Integer
        Try
            'CREDITS
            'Get current page offset
            intPageOffset = gridCredits.PageSize * gridCredits.PageIndex

            'Set value of Recon from check box.  Credit grid
            For iCntr = 0 To dsAP.Tables("Credits").Rows.Count - 1
                'True if in current page
                If iCntr > intPageOffset - 1 AndAlso _
                   iCntr - intPageOffset < gridCredits.Rows.Count Then

                    'Set checkbox value
                    dsAP.Tables("Credits").Rows(iCntr).BeginEdit()
                    If DirectCast(gridCredits.Rows(iCntr - intPageOffset).FindControl("chkSelected"), CheckBox).Checked Then
                        ' Clear holds 0, 1 or the transient 2 set by fp_SetReconTransientState, so
                        ' it cannot be a boolean.
                        dsAP.Tables("Credits").Rows(iCntr)("Clear") = 1 'DO NOT CONVERT TO BOOLEAN: SPECIFIC HANDLING
                        dsAP.Tables("Credits").Rows(iCntr)("IsCleared") = 1
                    Else
                        dsAP.Tables("Credits").Rows(iCntr)("Clear") = 0
                        dsAP.Tables("Credits").Rows(iCntr)("IsCleared") = 0
                    End If

                    'Set Recon ID, blank if not cleared
                    If gridCredits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text = String.Empty Then
                        dsAP.Tables("Credits").Rows(iCntr)("ReconID") = DBNull.Value
                    Else
                        'collapse the ID to null
                        If gridCredits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text.Replace("&nbsp;", "").Trim = "" Then
                            dsAP.Tables("Credits").Rows(iCntr)("ReconID") = DBNull.Value
                        Else
                            dsAP.Tables("Credits").Rows(iCntr)("ReconID") = gridCredits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridCredits, "ReconID")).Text
                        End If
                    End If
                    dsAP.Tables("Credits").Rows(iCntr).EndEdit()
                End If
            Next

            'DEBITS
            'Get current page offset
            intPageOffset = gridDebits.PageSize * gridDebits.PageIndex

            'Set value of Recon from check box.  Debit grid
            For iCntr = 0 To dsAP.Tables("Debits").Rows.Count - 1
                'True if in current page
                If iCntr > intPageOffset - 1 AndAlso _
                   iCntr - intPageOffset < gridDebits.Rows.Count Then

                    'Set checkbox value
                    dsAP.Tables("Debits").Rows(iCntr).BeginEdit()
                    If DirectCast(gridDebits.Rows(iCntr - intPageOffset).FindControl("chkSelected"), CheckBox).Checked Then
                        dsAP.Tables("Debits").Rows(iCntr)("Clear") = 1 'DO NOT CONVERT TO BOOLEAN: SPECIFIC PATTERN HANDLING
                        dsAP.Tables("Debits").Rows(iCntr)("IsCleared") = 1
                    Else
                        dsAP.Tables("Debits").Rows(iCntr)("Clear") = 0
                        dsAP.Tables("Debits").Rows(iCntr)("IsCleared") = 0
                    End If

                    'Set Recon ID, blank if not cleared
                    If gridDebits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text = String.Empty Then
                        dsAP.Tables("Debits").Rows(iCntr)("ReconID") = DBNull.Value
                    Else
                        'collpase to null empty
                        If gridDebits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text.Replace("&nbsp;", "").Trim = "" Then
                            dsAP.Tables("Debits").Rows(iCntr)("ReconID") = DBNull.Value
                        Else
                            dsAP.Tables("Debits").Rows(iCntr)("ReconID") = gridDebits.Rows(iCntr - intPageOffset).Cells(gp_GetCellIndex(gridDebits, "ReconID")).Text
                        End If
                    End If
                    dsAP.Tables("Debits").Rows(iCntr).EndEdit()
                End If
            Next

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Set Reconciliation State for datasetDS
    ''' </summary>
    ''' <param name="pIsReverse"></param>
    ''' <remarks>True if op is reverse of the action.  Same subroutine used for
    ''' reset of state and UNDO of that state.</remarks>
    Private Sub fp_SetReconTransientState(Optional ByRef pIsReverse As Boolean = False)
        Try
            Dim drTemp As DataRow
            Dim drDebit As DataRow
            For Each drTemp In dsAP.Tables("Credits").Rows
                ' A null Clear becomes "" here and is treated as cleared, like 1 or 2. Only an
                ' explicit 0 is skipped.
                If drTemp("Clear") & "" <> "0" Then
                    If Not pIsReverse Then
                        drTemp("Clear") = 2
                        drTemp("ReconID") = DBNull.Value
                    Else
                        ' The reverse pass restores Clear to 1 but leaves ReconID as it is, so IDs
                        ' dropped by an earlier forward pass stay null.
                        drTemp("Clear") = 1
                    End If
                End If
            Next

            For Each drDebit In dsAP.Tables("Debits").Rows
                If drDebit("Clear") & "" <> "0" Then
                    If Not pIsReverse Then
                        drDebit("Clear") = 2
                        drDebit("ReconID") = DBNull.Value
                    Else
                        drDebit("Clear") = 1
                    End If
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

#End Region


#End Region

End Class
