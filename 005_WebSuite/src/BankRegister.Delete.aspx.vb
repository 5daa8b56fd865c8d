' Code-behind for the bank register page that deletes a selected transaction, prints register
' reports, exports the grid and re-sorts or re-pages it. Delete first checks the selected grid row
' against several guards, then removes or unlinks rows keyed by the transaction ID across many
' tables, and finally refreshes the grid through fp_FillTransactions. Session, ViewState and grid
' cell values read by column name carry the state between handlers. The sort handlers share the
' fp_toggle flag, and the register sort rebuilds the running balance before rebinding.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class BankRegister
    Inherits BasePage


#Region "Member Variables"

#End Region

#Region "Controls"

#End Region

    ''' <summary>
    ''' Runs the guards in order: a row must be selected, consolidated entries go elsewhere,
    ''' closing-date rows are refused, and the ID must be a GUID. Then it resolves the parent ID,
    ''' settles memorized schedules, updates reimbursements and reconciliations, and issues the
    ''' deletes. Any exception is logged and skips the remaining steps, but statements that already
    ''' ran stay applied.
    ''' </summary>
    Private Sub fp_DeleteTransaction()
        Try
            Dim fr_Row As DataGridItem
            Dim fs_Cells As TableCellCollection
            Dim fs_TransactionID As String
            Dim fs_CheckID As String
            Dim fi_SQLStr As String

            fr_Row = ff_GetSelectedRow()
            If fr_Row Is Nothing Then
                Alert.Show("Please select the row to be deleted.", "alert", False, "MID", "Information")
                Exit Sub
            End If

            fs_Cells = fr_Row.Cells
            ' Consolidated entries are passed to fp_HandleConsolidatedEntries with "deleted" and
            ' are never deleted by the code below.
            If CBool(gf_CleanedHTMLDecode(fs_Cells(gp_GetCellIndex(gridBankRegister, "IS_CONSOLIDATED_ENTRY")).Text)) Then
                fp_HandleConsolidatedEntries("deleted")
                Exit Sub
            End If

            ' The check runs only when both the row date and the session closing date are
            ' non-empty. Because it uses <=, a transaction dated exactly on the closing date is
            ' also refused.
            If CType(fr_Row.FindControl("txtTransDate"), TextBox).Text <> "" AndAlso Not Session("gs_ClosingDate").ToString = "" Then
                If CDate(CType(fr_Row.FindControl("txtTransDate"), TextBox).Text) <= Session("gs_ClosingDate") Then
                    Alert.Show("Transaction with date prior to the closing date cannot be deleted.", "alert", False, "MID", "Information")
                    Exit Sub
                End If
            End If

            fs_Cells = fr_Row.Cells
            fs_TransactionID = fs_Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
            Dim fg_TransactionID As Guid
            ' A row whose APTransactionID cell is not a GUID ends the delete silently, with no
            ' message.
            If Not Guid.TryParse(fs_TransactionID, fg_TransactionID) Then Exit Sub
            ' Appending "" turns a Nothing cell text into an empty string before decoding.
            fs_CheckID = gf_CleanedHTMLDecode(fs_Cells(gp_GetCellIndex(gridBankRegister, "CheckID")).Text & "")

            ' For a part transaction shown under its own parent account, the row's ID is a detail
            ' ID. The lookup below replaces it with the owning APTransactionID, so every later
            ' delete targets the whole transaction.
            If gf_CleanedHTMLDecode(fs_Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text & "") = "1" Then
                If gf_CleanedHTMLDecode(fs_Cells(gp_GetCellIndex(gridBankRegister, "ParentAccountID")).Text & "") = ViewState("BankAccountID") Then
                    'Get the complete transaction 
                    fi_SQLStr = "SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'") & ";"
                    fs_TransactionID = gf_ExecuteQueryScalar(fi_SQLStr, Context.Session("cnGlobal"))
                End If
            End If

            ' Types 4 and -4 are the only ones that trigger gp_UpdateReimbPayExpenses before the
            ' deletes.
            Dim fs_Type As String = CInt(gf_CleanTransactionType(fs_Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text))
            ' The IsSavedTransaction flag gates both the memorized-schedule check and the
            ' reconciliation update.
            Dim fb_Saved As Boolean = CBool(gf_CleanedHTMLDecode(fs_Cells(gp_GetCellIndex(gridBankRegister, "IsSavedTransaction")).Text.Trim & ""))
            If Not String.IsNullOrEmpty(fs_CheckID) Then
                Dim fs_Count As String = ""
                Dim fb_Blnused As Boolean = False
                If fb_Saved Then
                    ' Only a True return lets the delete continue. On False, fs_Count holds the
                    ' message: if fb_Blnused is set it is shown as an alert. Otherwise it becomes
                    ' a confirm prompt tied to hdnCofirmMemorizedDelete, and this call ends
                    ' without deleting.
                    If gf_DeleteMemorizedSchedule(fs_CheckID, 4, fs_Count, fb_Blnused, False) = False Then
                        If fb_Blnused Then
                            Alert.Show(fs_Count, "alert", False, "MID", "Information")
                            Exit Sub
                        End If

                        Confirm(fs_Count, "hdnCofirmMemorizedDelete", "Confirm", "Ok", "Cancel", "false")
                        Exit Sub
                    End If
                End If
            End If

            If fs_Type = 4 OrElse fs_Type = -4 Then
                gp_UpdateReimbPayExpenses(fs_TransactionID)
            End If

            Dim lodt_Updatedata As New DataTable
            If fb_Saved = True Then
                Try

                    Dim fbln_Used As Boolean
                    ' Each row returned carries a reconciliation ID, a change type and amounts,
                    ' which adjust that reconciliation's discrepancy. The empty Catch lets the
                    ' deletion go ahead even if this step fails, and Finally disposes the table
                    ' either way.
                    lodt_Updatedata = gf_CheckAndUpdateSplitEntryRenconciliation(CType(Session("APTransactionDetails"), DataTable), fbln_Used, fs_TransactionID, "Confirmation")
                    If lodt_Updatedata.Rows.Count > 0 Then
                        For Each lodr_dr As DataRow In lodt_Updatedata.Rows
                            gp_UpdateReconDiscrepancy(lodr_dr("ReconID").ToString, lodr_dr.Item("ChangeType"), lodr_dr("APDetailID").ToString, lodr_dr.Item("NewAmount"), lodr_dr.Item("OriginalAmount"))

                        Next

                    End If
                Catch ex As Exception
                Finally
                    lodt_Updatedata.Dispose()
                End Try

            End If

            ' Detail rows are deleted before the header row. Each statement runs as its own call,
            ' so a failure partway leaves the earlier ones applied.
            fi_SQLStr = "DELETE FROM APTransactionDetails WHERE APTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'") & ";"
            gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            fi_SQLStr = "DELETE FROM APTransactionTable WHERE APTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'") & ";"
            gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            ' Expense log entries are kept but marked unpaid and detached from the transaction.
            fi_SQLStr = "UPDATE ExpenseLog Set ELPaid=0, DatePaid=null,APTransactionID=NULL" &
            " Where APTransactionID = " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'")
            gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            '================  Update Time Status 
            fi_SQLStr = "UPDATE TimeEntry Set APTransactionID=NULL" &
            " Where APTransactionID = " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'")
            gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            fi_SQLStr = "DELETE FROM CheckDetails WHERE APTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'") & ";"
            gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            gp_UPDatePaymentAPID(fs_TransactionID)

            Dim DepositTransactionID As String = ""
            ' A deposit tied to this transaction is found first, because its details must be
            ' removed before the deposit row itself.
            fi_SQLStr = "SELECT DepositTransactionID FROM Deposit WHERE APTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'") & ";"
            DepositTransactionID = gf_ExecuteQueryScalar(fi_SQLStr, Context.Session("cnGlobal"))
            ' An empty scalar result means no deposit is linked, so both deposit deletes are
            ' skipped.
            If DepositTransactionID <> "" Then
                fi_SQLStr = "DELETE FROM DepositDetails WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & DepositTransactionID & "}}", " '{" & DepositTransactionID & "}'") & ";"
                gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

                fi_SQLStr = "DELETE FROM Deposit WHERE DepositTransactionID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & DepositTransactionID & "}}", " '{" & DepositTransactionID & "}'") & ";"
                gf_ExecuteQuery(Context.Session("cnGlobal"), fi_SQLStr)

            End If

            ' Removes credit-usage rows in which this transaction acted as the bill credit.
            gf_ExecuteQuery(Context.Session("cnGlobal"), "DELETE FROM APCreditUsed WHERE BillCreditTransactionID= " & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & fs_TransactionID & "}}", " '{" & fs_TransactionID & "}'"))

            ' The event log records the bank account ID, not the deleted transaction's ID.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Bank Account Journal", "Deleted", "Journal Account.  : " & ViewState("BankAccountID"))

            fp_FillTransactions()
        Catch Ex As Exception
            gp_LogExceptionHandler(Ex, False, "")
        End Try
    End Sub

    Private Sub lnkDeleteLineItemYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDeleteLineItemYes.Click
        If Session("AllowDelete_BAR") = False Then
            Alert.Show("You do not have permission to delete transaction.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        ' When the whole-transaction flag is set, the pending line-item IDs are cleared, the flag
        ' is reset and the grid is reloaded before the alert. Otherwise only the permission check
        ' runs.
        If hdnDeleteWholeTrans.Value = "true" Then
            hdnDeleteLintItemIDs.Value = ""
            hdnDeleteWholeTrans.Value = "false"
            fp_FillTransactions()
            Alert.Show("This row cannot be delete as it will invalidate the transaction.", "alert", False, "MID", "Information")
        End If
    End Sub

    Private Sub lnkAccountRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkAccountRegister.Click

        fp_Print("\Accounts Payable\Account Register.rpl")

    End Sub

    Private Sub lnkAccountRegisterSplits_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkAccountRegisterSplits.Click
        fp_Print("\Accounts Payable\Account Register(Splits).rpl")
    End Sub

    Private Sub lnkCheckDetail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkCheckDetail.Click
        fp_Print("\Accounts Payable\Check Details.rpt")
    End Sub

    Private Sub lnkDepositDetail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkDepositDetail.Click
        fp_Print("\Accounts Payable\Deposit Detail.rpt")
    End Sub

    ''' <summary>
    ''' Builds a two-element parameter array and a record selection formula, then hands both to
    ''' gp_PrintReportNET. The count passed is always 2, even when only the first slot is filled.
    ''' </summary>
    Private Sub fp_Print(ByVal reportName As String)
        Dim selectionFormula As String = ""
        Dim fsa_ParamFieldName As String() = New String(1) {}
        Dim fsa_ParamFieldValue As String() = New String(1) {}

        ' These hold the From and To dates. Empty or unparsable text shows a message and nothing
        ' is printed.
        Dim ldt_FrstDayNextMnth As Date
        Dim ldt_LstDayCurrMnth As Date
        If Not Date.TryParse(txtFromDate.Text, ldt_FrstDayNextMnth) OrElse Not Date.TryParse(txtToDate.Text, ldt_LstDayCurrMnth) Then
            Alert.Show("Please enter valid From and To dates.", "alert", False, "MID", "Information")
            Exit Sub
        End If

        ' Check Details filters on the bank account appearing as either the debit or the credit
        ' account, and passes two quoted TRUE flags. All other reports filter by account and date
        ' range.
        If reportName.Contains("Check Details.rpt") Then
            fsa_ParamFieldName(0) = "IsLeftDecrease"
            fsa_ParamFieldName(1) = "IsBankAccount"
            fsa_ParamFieldValue(0) = """" & "TRUE" & """"
            fsa_ParamFieldValue(1) = """" & "TRUE" & """"

            selectionFormula = "({APTransactionDetails.DebitAccountID}='" & Me.ViewState("BankAccountID") & "' OR {APTransactionDetails.CreditAccountID}='" & Me.ViewState("BankAccountID") & "')"


        Else
            fsa_ParamFieldName(0) = "OpeningBalance"
            ' The opening balance comes from Session("AccountID") at the From date, while the
            ' selection formula below uses ViewState("BankAccountID").
            fsa_ParamFieldValue(0) = gf_AccountBalance(Session("AccountID"), CDate(txtFromDate.Text))
            selectionFormula = "({TransactionDetail.AccountID}='" & Me.ViewState("BankAccountID") & "')"
            ' Each parsed date is written as Date(year,month,day), giving an inclusive From TO To
            ' range in the formula.
            selectionFormula = selectionFormula & " AND ({TransactionDetail.Date} IN Date(" & ldt_FrstDayNextMnth.Year & "," & ldt_FrstDayNextMnth.Month & "," & ldt_FrstDayNextMnth.Day & ") TO Date(" & ldt_LstDayCurrMnth.Year & "," & ldt_LstDayCurrMnth.Month & "," & ldt_LstDayCurrMnth.Day & ") )"

        End If

        ' The report names passed in begin with a backslash, so they append directly to the
        ' reports path.
        Dim fs_ReportPath As String = Session("ReportsPath") & reportName

        gp_PrintReportNET("PV", fs_ReportPath, selectionFormula, fsa_ParamFieldName.Length, fsa_ParamFieldName, fsa_ParamFieldValue, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "", "")

    End Sub

    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkJournal.Click
        Dim fs_APTransactionID As String = ""
        Dim fr_Row As DataGridItem = ff_GetSelectedRow()
        ' No selected row or an empty transaction ID ends the handler silently.
        If fr_Row Is Nothing Then Return
        fs_APTransactionID = gf_CleanedHTMLDecode(fr_Row.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text & "")
        If String.IsNullOrEmpty(fs_APTransactionID) = True Then
            Return
        End If

        gp_Journal(fs_APTransactionID)
    End Sub

    Private Sub lnkSendToExcel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSendToExcel.Click
        ' These are grid column indexes 0 to 2 and 11 to 29, so columns 3 through 10 are left out
        ' of the export.
        Dim fia_Cells As Integer() = {0, 1, 2, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29}
        gp_ExportToExcel(gridBankRegister, fia_Cells, "Bank Account - Register")

    End Sub

    Private Sub BankRegister_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        lnkHelp.Attributes.Add("onclick", "javascript: DisplayHelp('/Bank_Account_Register.htm','false');return false;")
    End Sub

    ''' <summary>
    ''' An empty override stops the base page from raising an error when a control such as the grid
    ''' is rendered outside the server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub

    Private Sub gridBankRegister_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridBankRegister.PageIndexChanged
        ' Moving to the new page index alone is not enough; the grid is refilled so the new page
        ' has data.
        gridBankRegister.CurrentPageIndex = e.NewPageIndex
        fp_FillTransactions()
    End Sub

    Private Sub gridBankRegister_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridBankRegister.SortCommand
        ' fp_toggle flips on every sort command and is shared with the split-account grid's sort
        ' handler.
        fp_toggle = Not (fp_toggle)
        If Not Session("fdt_BankAcctDataSource") Is Nothing Then
            ' The running balance restarts from the account balance at the From date, so
            ' fp_CalculateBalance recomputes it for the newly sorted order. Nothing happens when
            ' no data source is cached in the session.
            fdRunningBalance = gf_AccountBalance(ViewState("BankAccountID"), CDate(txtFromDate.Text))
            fdOpenningBalance = fdRunningBalance
            ViewState("fdRunningBalance") = fdRunningBalance
            fp_BindGrid(DirectCast(Session("fdt_BankAcctDataSource"), DataTable), gridBankRegister, e.SortExpression.ToString)
            fp_AddDummyRowInBRGrid()
            fp_CalculateBalance()
        End If
    End Sub

    Protected Sub gridSplitAccount_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs)
        fp_toggle = Not (fp_toggle)
        ' Marks the split grid as the one being sorted before AddNewSplitRow rebuilds it with the
        ' given sort expression.
        ViewState("SortGrid") = "Account"
        AddNewSplitRow(False, e.SortExpression.ToString())
    End Sub

End Class
