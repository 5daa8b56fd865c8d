' Deletes, records and prints transactions from the account journal grid. A delete request passes
' a session permission check in lnkDeleteYes_Click before fp_DeleteTransaction reads the selected
' grid row. That method refuses consolidated rows and rows dated on or before the session closing
' date, then resolves the header transaction ID and settles memorized schedules and
' reconciliations. Next it removes or unlinks the records tied to that ID, one statement at a
' time, writes an event log entry and reloads the grid. Each identifier placed into the delete SQL
' passes through ff_GuidLiteral, and fp_Print builds a report selection formula plus parallel
' criteria name and value arrays.
Imports System.Web.HttpContext

Imports System.Data.OleDb
Imports System.Linq

Imports System.Web.UI.WebControls

Imports Microsoft.Exchange.WebServices.Data

Partial Public Class AccountJournal
    Inherits BasePage


    Private Sub lnkRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRecord.Click
        fp_RecordTransaction(ff_GetSelectedRow)
    End Sub
    Private Sub lnkDeleteYes_Click(sender As Object, e As EventArgs) Handles lnkDeleteYes.Click
        If Session("AllowDelete_AJ") = False Then
            Alert.Show("You do not have permission to delete line item.", "alert", False, "MID", "Information")
            Exit Sub
        End If
        fp_DeleteTransaction()
    End Sub
    Private Sub fp_DeleteTransaction()
        Dim AJTypeCell As DataGridItem
        Dim CheckIDCell, APTransIDCell As TableCell
        Dim dr As DataRow

        Dim TransactionID As String
        Dim CheckID As String
        Dim strSQL As String
        Dim DepositTransactionID As String

        Try
            AJTypeCell = Me.ff_GetSelectedRow
            If AJTypeCell Is Nothing Then
                Alert.Show("Please select the row to be deleted.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            ' Consolidated entries are handed to fp_HandleConsolidatedEntries with the word
            ' "deleted", and nothing else in this method runs for them.
            If CBool(mdlGProc.gf_CleanedHTMLDecode(AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "IS_CONSOLIDATED_ENTRY")).Text)) = True Then
                Me.fp_HandleConsolidatedEntries("deleted")
                Exit Sub
            End If

            'Check if date is prior to closing date
            If TryCast(AJTypeCell.FindControl("txtTransDate"), TextBox).Text <> "" AndAlso Session("gs_ClosingDate").ToString <> "" Then
                ' The comparison is inclusive, so a transaction dated on the closing date itself
                ' is also refused.
                If CDate(TryCast(AJTypeCell.FindControl("txtTransDate"), TextBox).Text) <= Session("gs_ClosingDate") Then
                    Alert.Show("Transaction with date prior to the closing date cannot be deleted.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
            End If

            APTransIDCell = AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID"))
            TransactionID = APTransIDCell.Text
            CheckIDCell = AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "CheckID"))
            CheckID = mdlGProc.gf_CleanedHTMLDecode(CheckIDCell.Text + "")
            '============================================================================================
            'check if Transaction Level 1: need to clear all the details tran level2
            If mdlGProc.gf_CleanedHTMLDecode(AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "PartTransaction")).Text + "") = "1" Then

                'take parent account ID
                If mdlGProc.gf_CleanedHTMLDecode(AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "ParentAccountID")).Text + "") = ViewState.Item("AccountID_AJ") Then
                    ' A level-1 part row whose ParentAccountID equals the journal's account has an
                    ' ID that is looked up as an APTransDetailID, and its owning APTransactionID
                    ' replaces it. Every later statement uses this resolved ID.
                    Dim strsql1 As String = "SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID="
                    strsql1 = strsql1 & ff_GuidLiteral(TransactionID) + ";"
                    TransactionID = gf_ExecuteQueryScalar(strsql1, Context.Session.Item("cnGlobal"))
                End If
            End If

            ' The numeric type is stored as a string and converted back for the 4 and -4
            ' comparison that triggers gp_UpdateReimbPayExpenses.
            Dim AJTypeV As String = CInt(mdlAP.gf_CleanTransactionType(AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text))

            '=========================================================================
            Dim IsSavedTransaction As Boolean = mdlGProc.gf_CleanedHTMLDecode(AJTypeCell.Cells(gp_GetCellIndex(gridAcctJournal, "IsSavedTransaction")).Text.Trim + "")

            Dim sCheckOccurence As String
            Dim bIsLastScheduled As Boolean
            ' The memorized schedule step applies only to saved transactions that carry a CheckID.
            ' If gf_DeleteMemorizedSchedule returns False, the request ends with either a plain
            ' alert, when bIsLastScheduled is set, or a confirm dialog tied to
            ' hdnCofirmMemorizedDelete. In both cases nothing is deleted during this postback.
            If Not String.IsNullOrEmpty(CheckID) Then
                sCheckOccurence = ""
                bIsLastScheduled = False
                If IsSavedTransaction Then
                    If Not mdlAP.gf_DeleteMemorizedSchedule(CheckID, 4, sCheckOccurence, bIsLastScheduled, False) Then
                        If bIsLastScheduled Then
                            Alert.Show(sCheckOccurence, "alert", False, "MID", "Information")
                            Exit Sub
                        Else
                            BQJavaScriptGlobalLib.Confirm(sCheckOccurence, "hdnCofirmMemorizedDelete", "Confirm", "Ok", "Cancel", "false")
                            Exit Sub
                        End If
                    End If
                End If
            End If
            '============================================================================================


            If AJTypeV = 4 OrElse AJTypeV = -4 Then
                'Update ReimbPayExpense table
                gp_UpdateReimbPayExpenses(TransactionID)
            End If


            '------------------------------------------------

            ' Check if transaction is split entry transaction
            Dim fiNewdt As New DataTable
            ' An exception while updating reconciliations shows an alert and stops the delete.
            If IsSavedTransaction Then
                ' Rethrowing hands control to the outer Catch, so none of the delete statements
                ' below run after a reconciliation failure. Finally disposes fiNewdt on both
                ' paths.
                Try
                    Dim dtInput As DataTable = Session.Item("APTransactionDetails_AJ")
                    fiNewdt = mdlAP.gf_CheckAndUpdateSplitEntryRenconciliation(dtInput, False, TransactionID, "Confirmation")
                    'Update reconciliations if any
                    '=========================================================================
                    If fiNewdt.Rows.Count > 0 Then
                        For Each dr In fiNewdt.Rows
                            ' Each returned row describes one reconciliation change, and its
                            ' ReconID, ChangeType, detail ID and new and original amounts are
                            ' passed through unchanged.
                            mdlAP.gp_UpdateReconDiscrepancy(dr("ReconID").ToString, dr("ChangeType"), dr("APDetailID").ToString, dr("NewAmount"), dr("OriginalAmount"))
                        Next
                    End If
                Catch ex As Exception
                    Alert.Show("Reconciliation records could not be updated. The transaction was not deleted.", "alert", False, "MID", "Information")
                    Throw
                Finally
                    fiNewdt.Dispose()
                End Try
            End If
            '------------------------------------------------

            '========================================================
            strSQL = "DELETE FROM APTransactionDetails WHERE APTransactionID= "
            ' Detail rows are deleted before the header row in APTransactionTable. Each statement
            ' is sent separately, so statements that already ran stay applied if a later one
            ' throws.
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ";"
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

            strSQL = "DELETE FROM APTransactionTable WHERE APTransactionID= "
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ";"
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

            'ExpenseLog

            strSQL = "UPDATE ExpenseLog Set ELPaid=0, DatePaid=null,APTransactionID=NULL Where APTransactionID = "
            ' Linked expense log rows are kept but reset to unpaid, with no paid date and no
            ' transaction link. The TimeEntry step below only clears the link.
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ""
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

            'TimeEntry 
            strSQL = "UPDATE TimeEntry Set APTransactionID=NULL Where APTransactionID = "
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ""
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

            strSQL = "DELETE FROM CheckDetails WHERE APTransactionID= "
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ";"
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

            'Clear PaymentAPID for Invoices
            mdlAP.gp_UPDatePaymentAPID(TransactionID)
            'Deposit
            DepositTransactionID = ""
            strSQL = "SELECT DepositTransactionID FROM Deposit WHERE APTransactionID= "
            strSQL = strSQL + ff_GuidLiteral(TransactionID) + ";"
            ' If the scalar query finds no deposit, the empty or Nothing result compares equal to
            ' "" in VB, so the deposit deletes are skipped. Otherwise deposit details are removed
            ' before the deposit row.
            DepositTransactionID = gf_ExecuteQueryScalar(strSQL, Context.Session.Item("cnGlobal"))
            If DepositTransactionID <> "" Then
                strSQL = "DELETE FROM DepositDetails WHERE DepositTransactionID="
                strSQL = strSQL + ff_GuidLiteral(DepositTransactionID) + ";"
                gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)

                strSQL = "DELETE FROM Deposit WHERE DepositTransactionID="
                strSQL = strSQL + ff_GuidLiteral(DepositTransactionID) + ";"
                gf_ExecuteQuery(Context.Session.Item("cnGlobal"), strSQL)
            End If

            ''Remove check from Bill or Credits Used
            gf_ExecuteQuery(Context.Session.Item("cnGlobal"), "DELETE FROM APCreditUsed WHERE BillCreditTransactionID= " + ff_GuidLiteral(TransactionID))

            ' The log entry records the journal account ID, not the deleted transaction ID.
            WriteToEventLogFile(Session.Item("gs_UserID").ToString, "Bank Account Journal", "Deleted", "Journal Account.  : " & ViewState.Item("AccountID_AJ"))

            fp_FillTransactions()

        Catch ex As Exception
            ' A FormatException from ff_GuidLiteral, or any database error, ends up here and is
            ' only logged. The grid is not reloaded on this path.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' Nothing or any text that Guid.TryParse rejects raises FormatException, so only GUID-shaped
    ''' text is spliced into SQL. The result starts with a space so callers can append it directly
    ''' after "=". For example, "0f8fad5b-d9cb-469f-a165-70867728950e" becomes " {guid
    ''' {0f8fad5b-...}}" under the JET provider and " '{0f8fad5b-...}'" under any other provider.
    ''' </summary>
    Private Function ff_GuidLiteral(ByVal id As String) As String
        Dim parsed As Guid
        If id Is Nothing OrElse Not Guid.TryParse(id, parsed) Then
            Throw New FormatException("Invalid transaction identifier.")
        End If
        If UCase(Session("gs_DataProvider")) = "JET" Then
            Return " {guid {" + id + "}}"
        End If
        Return " '{" + id + "}'"
    End Function
    Private Sub lnkDeleteLineItemYes_Click(sender As Object, e As EventArgs) Handles lnkDeleteLineItemYes.Click
        If Session("AllowDelete_AJ") = False Then
            Alert.Show("You do not have permission to delete transaction.", "alert", False, "MID", "Information")
            Exit Sub
        End If
        ' When the whole-transaction flag is set, the pending line item IDs and the flag are
        ' cleared and the grid is reloaded before the alert, so the next postback starts clean.
        If hdnDeleteWholeTrans.Value = "true" Then
            hdnDeleteLintItemIDs.Value = ""
            hdnDeleteWholeTrans.Value = "false"
            fp_FillTransactions()
            Alert.Show("This row cannot be delete as it will invalidate the transaction.", "alert", False, "MID", "Information")
            Exit Sub
        End If


    End Sub
    Private Sub lnkAcctRegister_Click(sender As Object, e As EventArgs) Handles lnkAcctRegister.Click
        fp_Print("\Accounts Payable\Account Quick Report.rpl")
    End Sub
    Private Sub lnkAcctRegisterSplits_Click(sender As Object, e As EventArgs) Handles lnkAcctRegisterSplits.Click
        fp_Print("\Accounts Payable\Account Register(Splits).rpl")
    End Sub
    ''' <summary>
    ''' Both criteria arrays have five slots, indexes 0 to 4. Only the first three, or four for the
    ''' splits report, are filled, yet vCriteria.Length of 5 is passed, so the unfilled slots reach
    ''' the report as Nothing.
    ''' </summary>
    Private Sub fp_Print(reportName As String)
        fAccountID = ViewState.Item("AccountID_AJ")
        Dim whereClause As String = ""
        Dim vCriteria(4) As String
        Dim vCriteriaV(4) As String

        ' CDate throws if either date box holds unparseable text, and this method has no handler
        ' of its own.
        Dim FromDate As Date = CDate(txtFromDate.Text)
        Dim ToDate As Date = CDate(txtToDate.Text)
        If Not reportName.Contains("Deposit Detail.rpt") Then
            vCriteria(0) = "IsLeftDecrease" '1 TRUE if do ,0 FALSE if so, bank has to be 0 charge will be 0 credit will be 1
            vCriteria(1) = "IsBankAccount"
            vCriteria(2) = "IsCreditCardAccount"

            If ViewState.Item("fIsDebitAccount") IsNot Nothing AndAlso ViewState.Item("fIsDebitAccount") = True Then
                ' Criteria values are sent as literal double-quoted strings, so the report
                ' receives "TRUE" or "FALSE" with the quote marks included.
                vCriteriaV(0) = """" + "TRUE" + """"
            Else
                vCriteriaV(0) = """" + "FALSE" + """"
            End If
            ' IsBankAccount is always "FALSE" on this path, whatever the account type.
            vCriteriaV(1) = """" + "FALSE" + """"
            If ViewState.Item("fbIsCreditCard") IsNot Nothing AndAlso ViewState.Item("fbIsCreditCard") = True Then
                vCriteriaV(2) = """" + "TRUE" + """"
            Else
                vCriteriaV(2) = """" + "FALSE" + """"
            End If
            If reportName.Contains("Account Register(Splits).rpl") Then
                whereClause = "({TransactionDetail.AccountID}='" + fAccountID + "')"
                ' The selection formula limits detail rows to the account and to the inclusive
                ' From to To range. Year, month and day are written as unpadded integers inside
                ' Date(...).
                whereClause = whereClause + " AND ({TransactionDetail.Date} IN Date(" + CStr(FromDate.Year) + "," + CStr(FromDate.Month) + "," + CStr(FromDate.Day) + ") " +
                                           "TO Date(" + CStr(ToDate.Year) + "," + CStr(ToDate.Month) + "," + CStr(ToDate.Day) + ") )"
                vCriteria(3) = "OpeningBalance"


                ' The opening balance is computed as of the From date, so the register's running
                ' balance starts from the right figure for that range.
                vCriteriaV(3) = CStr(gf_AccountBalance(fAccountID, CDate(txtFromDate.Text)))
            Else
                ' The quick report filters only by account, so the date boxes are parsed but do
                ' not limit that report.
                whereClause = "{AccountList.AccountID}='" + fAccountID + "'"
            End If

        Else
            ' The deposit report filters on the account deposits were made to, and none of the
            ' criteria slots are filled for it.
            whereClause = "({Deposit.DepositToAccountID}='" + fAccountID + "')"
        End If


        '=========================================================================================================
        gp_PrintReportNET("PV", Session("ReportsPath") & reportName, whereClause, vCriteria.Length, vCriteria, vCriteriaV, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub
    Private Sub lnkPrintWithoutOptions_Click(sender As Object, e As EventArgs) Handles lnkPrintWithoutOptions.Click
        fp_PrintWithoutOptions()
    End Sub
End Class
