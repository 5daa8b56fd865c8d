Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Partial Public Class BankRegister
    Inherits BasePage

    'Added "fGNJRNLNEGADJ" global varible to take care of RE#11813 .

    Private Sub fp_EditTransaction(ByVal selectedRow As DataGridItem)
        ' Builds the client-side onclick script for the row's edit button. It first resolves which
        ' APTransaction the row belongs to, then maps the Type cell to a TransactionType and picks
        ' the popup page for that type. Any exception is logged and swallowed, so the button keeps
        ' whatever attributes were set before the failure.
        Try

            Dim lsAPTransactionIDColumnIndex As Integer = gp_GetCellIndex(gridBankRegister, "APTransactionID")
            ' The ID cell is read as raw text, without the HTML decoding applied to the other
            ' cells.
            Dim lsAPTransactionID As String = selectedRow.Cells(lsAPTransactionIDColumnIndex).Text
            Dim lsTransactionBankAccountID As String = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridBankRegister, "ParentAccountID")).Text)

            Dim lb_PartTransaction As Boolean
            ' The PartTransaction text becomes a Boolean by implicit conversion, so "True" or
            ' "False" parse, and empty or missing text means False. Any other text throws and ends
            ' up in the outer Catch.
            If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text)) Then
                lb_PartTransaction = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text)
            Else
                lb_PartTransaction = False
            End If

            ' For a part transaction shown in the register of its own parent bank account, the
            ' APTransactionID cell holds a detail ID. That ID is looked up in APTransactionDetails
            ' to find the parent transaction ID.
            If lb_PartTransaction = True AndAlso lsTransactionBankAccountID = ViewState("BankAccountID") Then
                Dim ls_APTransactionID As String
                Dim lgAPTransDetailID As Guid
                If Guid.TryParse(lsAPTransactionID, lgAPTransDetailID) Then
                    ' The "D" format gives the hyphenated GUID without braces; the braces are
                    ' added in the SQL text.
                    Dim lsAPTransDetailID As String = lgAPTransDetailID.ToString("D")
                    ' The JET provider takes a {guid {...}} literal, while other providers get a
                    ' quoted, braced string compared as text.
                    Dim lsDetailSQL As String = "SELECT  TOP 1 APTransactionID FROM APTransactionDetails WHERE APTransDetailID=" & If(UCase(Session("gs_DataProvider")) = "JET", " {guid {" & lsAPTransDetailID & "}}", " '{" & lsAPTransDetailID & "}'") & ";"
                    ls_APTransactionID = gf_ExecuteQueryScalar(lsDetailSQL, Session("cnGlobal"))
                Else
                    ' Text that is not a GUID yields an empty ID, which later makes the edit
                    ' button do nothing.
                    ls_APTransactionID = ""
                End If
                lsAPTransactionID = ls_APTransactionID
            End If

            Dim lsTransactionType As String = gf_CleanedHTMLDecode(selectedRow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text)

            ' The register shows some type names with spaces, but Enum.Parse needs the exact
            ' member name. For example, "GENJRNL Cash" becomes "GENJRNL_Cash". Any other text must
            ' already match a member name, or the parse throws.
            If Not String.IsNullOrEmpty(lsTransactionType) Then
                If lsTransactionType = "GENJRNL Accrual" Then
                    lsTransactionType = "GENJRNL_Accrual"
                End If

                If lsTransactionType = "GENJRNL Cash" Then
                    lsTransactionType = "GENJRNL_Cash"
                End If

                If lsTransactionType = "Retainer Applied" Then
                    lsTransactionType = "Retainer_Applied"
                End If
                If lsTransactionType = "JRNL PARENT ENTRY" Then
                    lsTransactionType = "JRNL_PARENT_ENTRY"
                End If
                ' lo_TransactionType is a page field shared with other methods. When the Type cell
                ' is empty it is not reset here and keeps the value from an earlier call.
                lo_TransactionType = [Enum].Parse(GetType(mdlAP.TransactionType), lsTransactionType)

            End If

            Dim objImgButton As Web.UI.WebControls.LinkButton = selectedRow.FindControl("imgEditTransButton")

            ' The script finds the clicked row and aborts for the blank new-entry row. It then
            ' opens a page under AccountsPayable; the page name and query string are appended
            ' below.
            Dim lsURL As String = "javascript: var selectedRow = $(this).closest('tr');    if (IsNewEmptyRow(selectedRow) == true) { return false; } var Nwnd= window.open('../../AccountsPayable/"
            ' Without a transaction ID there is nothing to open, so the button is neutralised and
            ' the method returns early.
            If lsAPTransactionID = "" Then
                objImgButton.Attributes.Add("onclick", "javascript: return false;")
                lsURL = ""
                Return
            End If
            ' PayExpense and Bill clear the URL, so no editor opens for them. Discount and BillPay
            ' share the check page with Check, and the three journal variants share
            ' GeneralJournal.aspx.
            Select Case lo_TransactionType
                Case mdlAP.TransactionType.PayExpense, mdlAP.TransactionType.Bill
                    lsURL = ""
                Case mdlAP.TransactionType.Discount, mdlAP.TransactionType.BillPay
                    lsURL += "WriteChecks.aspx?"
                Case mdlAP.TransactionType.BillCredit
                    lsURL += "EnterCredits.aspx?"
                Case mdlAP.TransactionType.Check
                    lsURL += "WriteChecks.aspx?"
                Case mdlAP.TransactionType.Transfer
                    lsURL += "TransferFunds.aspx?"
                Case mdlAP.TransactionType.GENJRNL,
                     mdlAP.TransactionType.GENJRNL_Accrual,
                     mdlAP.TransactionType.GENJRNL_Cash
                    lsURL += "GeneralJournal.aspx?"
                Case mdlAP.TransactionType.Deposit
                    lsURL += "MakeDeposits.aspx?"
                Case mdlAP.TransactionType.CCCHARGE, mdlAP.TransactionType.CCCREDIT
                    lsURL += "CreditCard.aspx?"
            End Select

            If lsURL <> "" Then
                ' The target page receives the register flag, the resolved transaction ID and the
                ' type in its underscore form.
                lsURL += "&pRegister=true&apTransID=" & lsAPTransactionID & "&transType=" & lsTransactionType

                ' The final "return false" stops the LinkButton from posting back after the popup
                ' opens.
                lsURL += "','Edit Transaction','status=0,top=300,left=250,toolbar=0,height=850,scrollbars=1,resizable=0, width=990'); Nwnd.focus();return false;"
                objImgButton.Attributes.Add("onclick", lsURL)
            Else
                objImgButton.Attributes.Add("onclick", "javascript: return false;")
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Empty date boxes are filled with today's date so that gp_selStaticDate always receives two
    ''' dates with the chosen period name. The register is then reloaded through the refresh handler
    ''' as if the link had been clicked.
    ''' </summary>
    Private Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged
        If txtFromDate.Text = "" Then
            txtFromDate.Text = Now.ToShortDateString
        End If
        If txtToDate.Text = "" Then
            txtToDate.Text = Now.ToShortDateString
        End If
        gp_selStaticDate(ddPeriod.SelectedItem.Text, txtFromDate.Text, txtToDate.Text)

        lnkRefresh_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns False when the row posts to an Accounts Payable or Accounts Receivable account and
    ''' the matching required-field flag from the page is "true". In that case the split child grid
    ''' is shown and filled, and the row is checked, so the user can complete the splits first. It
    ''' also stores the row's transaction ID in Session("pAPTransactionID").
    ''' </summary>
    Private Function fp_ValidateAccountAP_AR(ByRef pGridRow As DataGridItem) As Boolean
        Dim lsAccountType As String
        Dim lsAPTransactionID As String
        ' The payee type defaults to VENDOR when the hidden field is empty, so an A/P row without
        ' a payee type never opens the split grid.
        Dim liPayeeType As mdlAP.PayeeType = mdlAP.PayeeType.VENDOR

        If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value <> "" Then
            ' "Client Contact" is not an enum member name and is mapped by hand. Other values are
            ' upper-cased before parsing, so "Employee" becomes EMPLOYEE.
            If CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value = "Client Contact" Then
                liPayeeType = mdlAP.PayeeType.CLIENT
            Else
                liPayeeType = [Enum].Parse(GetType(mdlAP.PayeeType), CType(pGridRow.FindControl("hdnPayeeType"), HiddenField).Value.ToUpper)
            End If
        End If

        lsAccountType = CType(pGridRow.FindControl("hdnAccountType"), HiddenField).Value
        ' Spaces in the Type cell become underscores to match the enum members, and the result is
        ' stored in the shared lo_TransactionType field.
        lo_TransactionType = [Enum].Parse(GetType(mdlAP.TransactionType), gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text).Replace(" ", "_"))
        lsAPTransactionID = gf_CleanedHTMLDecode(pGridRow.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text)

        Session("pAPTransactionID") = Nothing
        Session("pAPTransactionID") = lsAPTransactionID

        ' Account types are compared in upper case, so the comparison ignores letter case.
        If lsAccountType.ToUpper = "ACCOUNTS PAYABLE" Then
            If liPayeeType <> mdlAP.PayeeType.VENDOR Then
                ViewState("ShowCol") = True
                fp_FillChildGrid(pGridRow, lo_TransactionType, lsAccountType, "")

                CType(pGridRow.FindControl("chkSelect"), CheckBox).Checked = True
                If hdnAPRequiredField.Value = "true" Then
                    Return False
                End If
            End If
        ElseIf lsAccountType.ToUpper = "ACCOUNTS RECEIVABLE" Then
            ViewState("ShowCol") = True
            fp_FillChildGrid(pGridRow, lo_TransactionType, lsAccountType, "")

            CType(pGridRow.FindControl("chkSelect"), CheckBox).Checked = True
            If hdnARRequiredField.Value = "true" Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves one register row and returns True only after the whole sequence has finished. Each
    ''' validation stop shows an alert and returns False, and exceptions are logged. Existing rows
    ''' ("-1") are first updated in memory and checked against reconciliation; new rows are first
    ''' inserted. Both paths then share the missing-field checks, memorized-schedule handling,
    ''' amount adjustment, balance check, adapter updates and reconciliation updates.
    ''' </summary>
    Private Function fp_SaveTransaction(ByRef rw As DataGridItem, ByVal isNewEntry As Boolean) As Boolean

        Try
            'Master Credit Card will also be trapped by this flag value.

            If fIsInvalidTransferAccounts = -1 Then
                Alert.Show("A Transfer needs Balance Sheet Accounts on both sides. Please change the transaction account.", "alert", False, "MID", "Information")
                ' Transfers with invalid accounts are rejected before any row data is read.
                Return False
            End If

            Dim liType As mdlAP.TransactionType
            Dim lb_IsPartTransaction As Boolean
            Dim lsAPTransactionID As String = ""
            ' Appending "" turns Nothing into an empty string before trimming. The value "-1"
            ' selects the update path below; any other value takes the new-entry path.
            Dim lsIsSavedTransaction As String = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "IsSavedTransaction")).Text.Trim & "")
            Dim lsCheckID As String
            liType = gf_CleanTransactionType(rw.Cells(gp_GetCellIndex(gridBankRegister, "Type")).Text)
            Dim lsAccountCatg As String = ""

            If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text)) Then
                lb_IsPartTransaction = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "PartTransaction")).Text)
            Else
                lb_IsPartTransaction = False
            End If
            lsAccountCatg = gf_GetAccountTypeNameofAccount(CType(rw.FindControl("hdnAccountID"), HiddenField).Value)


            ' A row that is already saved and is a part transaction is handed to
            ' fp_HandlePartTransactions and never saved here.
            If lsIsSavedTransaction <> "" AndAlso lsIsSavedTransaction <> "0" Then
                If lb_IsPartTransaction = True Then
                    fp_HandlePartTransactions(rw)
                    Return False
                End If
            End If

            Dim lbIsConsolidatedEntry As Boolean
            Dim lsIsConsolidatedEntry As String = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "IS_CONSOLIDATED_ENTRY")).Text)
            ' Convert.ToBoolean accepts "True" or "False", and empty text counts as False.
            ' Consolidated entries are never saved through this method.
            lbIsConsolidatedEntry = If(Not String.IsNullOrEmpty(lsIsConsolidatedEntry), Convert.ToBoolean(lsIsConsolidatedEntry), False)

            If lbIsConsolidatedEntry = True Then
                Return False
            End If

            ' The table starts empty, so for new entries the reconciliation loop near the end has
            ' no rows to process.
            Dim ldtAPTRANSACTIONSVoid As New DataTable
            If lsIsSavedTransaction = "-1" Then
                Dim lbIsVoid As Boolean = False
                If Not String.IsNullOrEmpty(gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "IsVoid")).Text.Trim & "")) Then
                    lbIsVoid = rw.Cells(gp_GetCellIndex(gridBankRegister, "IsVoid")).Text.Trim
                    ' Voided rows are refused. The register is reloaded first so that it shows the
                    ' stored values again.
                    If lbIsVoid = True Then
                        fp_FillTransactions()
                        Alert.Show("Check transactions that are voided cannot be updated.", "alert", False, "MID", "Information")
                        Return False
                    End If
                End If
                lsAPTransactionID = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text & "")
                ' Copies the grid values into the in-memory header row; this can raise the AR and
                ' AP missing flags that are checked next. Each flag is reset after its alert so
                ' that the next postback starts clear.
                fp_UpdateEntryInApTransaction(rw, False)
                If Not ViewState("ARProjectMissing") Is Nothing AndAlso ViewState("ARProjectMissing") = True Then
                    Alert.Show("Accounts Receivable entries require an associated " & Session("gs_Project_CusLabels_0") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                    ViewState("ARProjectMissing") = False
                    Return False
                End If
                If Not ViewState("APVendorMissing") Is Nothing AndAlso ViewState("APVendorMissing") = True Then
                    Alert.Show("Accounts Payable entries require an associated " & Session("VNDRCustonLabel") & " ID. Please provide one in the splits.", "alert", False, "MID", "Information")
                    ViewState("APVendorMissing") = False
                    Return False
                End If

                Try
                    'Even in entry mode, reconciliation changes have to be done post save and the recon changes table needs to be populated with post-save info.
                    hdnReconcileMode.Value = "Save"
                    ' The reconciliation helper returns the reconciliation changes to apply after
                    ' the save. When it sets bCancel to TriState.True, the user must confirm
                    ' first, so fb_ReconEntry is set and the save stops.
                    ldtAPTRANSACTIONSVoid = mdlAP.gf_CheckAndUpdateSplitEntryRenconciliation(Session("APTransactionDetails"), bCancel, lsAPTransactionID, "Confirmation")
                    If bCancel = TriState.True Then
                        fb_ReconEntry = True
                        Return False
                    End If
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                Finally
                    ldtAPTRANSACTIONSVoid.Dispose()
                End Try
            Else 'new entry
                'The Below If condition Present so that it checks whether we reiterating the same code of whether it came the first time in case of finding ar or ap account

                If ViewState("AP_AREntryInProcess") IsNot Nothing AndAlso ViewState("AP_AREntryInProcess") = True Then
                    ' A True AP_AREntryInProcess flag means this is a second pass after the A/R or
                    ' A/P split prompt. The row was already inserted on the first pass, so its
                    ' existing ID is reused instead of creating a duplicate.
                    lsAPTransactionID = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text & "")
                Else
                    ' First pass: a new GUID is written into the grid cell so that every later
                    ' lookup by that cell finds the row. The insert then creates the header row
                    ' and its two detail rows.
                    lsAPTransactionID = Guid.NewGuid.ToString
                    rw.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text = lsAPTransactionID
                    fp_InsertEntryInToApTransaction(rw)
                End If


                ' Stops here when the split grid still needs input for an A/R or A/P account.
                If fp_ValidateAccountAP_AR(rw) = False Then
                    Return False
                End If

                ' On the second pass, the edits are applied to the ViewState copy of the table
                ' (useViewState True) and the flag is cleared.
                If ViewState("AP_AREntryInProcess") = True Then
                    fp_UpdateEntryInApTransaction(rw, True)
                    ViewState("AP_AREntryInProcess") = False
                End If
            End If

            ' Each missing-data flag is cleared once it has been reported, so it does not block
            ' the next attempt.
            If Not ViewState("AccountMissing") Is Nothing AndAlso ViewState("AccountMissing") = True Then
                Alert.Show("Account missing. Please specify an account.", "alert", False, "MID", "Information")
                ViewState("AccountMissing") = False
                Return False
            End If
            If ViewState("AmountMissing") = True Then
                ViewState("AmountMissing") = False
                Alert.Show("Amount Missing. Please specify an amount for the transaction.", "alert", False, "MID", "Information")
                Return False
            End If
            ' AP_AP_AccountCtr counts the A/R or A/P lines in the transaction, and more than one
            ' is refused.
            If AP_AP_AccountCtr > 1 Then
                Alert.Show("You cannot use more than one A/R or A/P account in the same transaction", "alert", False, "MID", "Information")
                Return False
            End If

            mdlAP.gp_UpdateRefNumber(lsAPTransactionID)

            lsCheckID = gf_CleanedHTMLDecode(rw.Cells(gp_GetCellIndex(gridBankRegister, "CheckID")).Text & "")

            ' Only for existing non-check transactions that carry a CheckID. If deleting the
            ' memorized schedule fails, an alert-only result stops the save. Otherwise a
            ' confirmation is raised into hdnCofirmMemorizedDelete and SaveMemorizedCheck is set
            ' so the save can resume after the answer.
            If lsIsSavedTransaction = "-1" AndAlso liType <> mdlAP.TransactionType.Check AndAlso Not String.IsNullOrEmpty(lsCheckID) Then
                Dim lsErrMsg As String = ""
                Dim lbIsAlertOnly As Boolean = False

                If mdlAP.gf_DeleteMemorizedSchedule(lsCheckID, 4, lsErrMsg, lbIsAlertOnly, False) = False Then
                    If lbIsAlertOnly Then
                        Alert.Show(lsErrMsg, "alert", False, "MID", "Information")
                        Return False
                    End If
                    ViewState("SaveMemorizedCheck") = True
                    BQJavaScriptGlobalLib.Confirm(lsErrMsg, "hdnCofirmMemorizedDelete", "Confirm", "Ok", "Cancel", "false")
                    Return False
                End If

            End If

            Dim ldrAPTransactionDetailsRows() As DataRow
            Dim lsAPSplitTransactionID As String = rw.Cells(gp_GetCellIndex(gridBankRegister, "APTransactionID")).Text
            ' The header row comes from the ViewState table, and element 0 must exist.
            Dim ldrAPTransactionRows() As DataRow = CType(ViewState("APTransaction"), DataTable).Select("APTransactionID='" & lsAPSplitTransactionID & "'")

            ' Recomputes the total of a part transaction whose share was edited: new total =
            ' original + (current − share) − fGNJRNLNEGADJ, and the original is reset to it.
            ' Example: original 1000, share 400, current 450, adjustment 0 gives 1000 + 50 = 1050.
            If ldrAPTransactionRows(0).Item("OriginalTransAmount") IsNot DBNull.Value AndAlso ldrAPTransactionRows(0).Item("OriginalTransAmount") <> 0 AndAlso ldrAPTransactionRows(0).Item("EntryPartShare") IsNot DBNull.Value AndAlso ldrAPTransactionRows(0).Item("EntryPartShare") <> ldrAPTransactionRows(0).Item("OriginalTransAmount") _
            AndAlso ldrAPTransactionRows(0).Item("OriginalTransAmount") <> ldrAPTransactionRows(0).Item("TransactionAmount") Then
                ldrAPTransactionRows(0).Item("TransactionAmount") = ldrAPTransactionRows(0).Item("OriginalTransAmount") + (ldrAPTransactionRows(0).Item("TransactionAmount") - ldrAPTransactionRows(0).Item("EntryPartShare"))
                ldrAPTransactionRows(0).Item("TransactionAmount") -= fGNJRNLNEGADJ
                ldrAPTransactionRows(0).Item("OriginalTransAmount") = ldrAPTransactionRows(0).Item("TransactionAmount")
            End If


            ' A check without a number is marked "To Print".
            If ldrAPTransactionRows(0).Item("Type") = mdlAP.TransactionType.Check AndAlso ldrAPTransactionRows(0).Item("Num") & "" = "" Then
                ldrAPTransactionRows(0).Item("Num") = "To Print"
            End If


            Dim srcBuyAPSplitDetails() As DataRow = CType(Session("APTransactionDetails"), DataTable).Select("APTransactionID='" & lsAPSplitTransactionID & "'")
            ' The split lines for this transaction must balance against the header amount.
            ' Otherwise Exit Function returns the default False.
            Dim linea = mdlAP.gf_IsBalancedEntry(srcBuyAPSplitDetails, ldrAPTransactionRows(0).Item("TransactionAmount"))
            If linea = False Then
                Alert.Show("This transaction has errors and cannot be saved. Please review the transaction before saving.", "alert", False, "MID", "Information")
                Exit Function
            End If

            ' The header is saved before the details. The details lookup uses the same transaction
            ' ID and needs at least one detail row.
            fp_UpdateAdapter(ldrAPTransactionRows(0).Item("APTransactionID").ToString)
            'copy it for Details
            ldrAPTransactionDetailsRows = CType(Session("APTransactionDetails"), DataTable).Select("APTransactionID='" & lsAPSplitTransactionID & "'")
            fp_UpdateAdapter_Details(ldrAPTransactionDetailsRows(0).Item("APTransactionID").ToString)

            'Update RenconReason and insert notes in the table
            fp_UpdateAuxiliaryTables(rw)

            ' Reconciliation changes collected before the save are applied only after the
            ' transaction and its details have been written.
            If ldtAPTRANSACTIONSVoid.Rows.Count > 0 Then
                For Each drAPTRANSACTIONSVoid As DataRow In ldtAPTRANSACTIONSVoid.Rows
                    mdlAP.gp_UpdateReconDiscrepancy(drAPTRANSACTIONSVoid("ReconID").ToString, drAPTRANSACTIONSVoid("ChangeType"), drAPTRANSACTIONSVoid("APDetailID").ToString, drAPTRANSACTIONSVoid("NewAmount"), drAPTRANSACTIONSVoid("OriginalAmount"))
                Next
            End If


            ' Cleared after use so the next save does not subtract the adjustment again.
            fGNJRNLNEGADJ = 0

            'Update refNumber in AccountList
            gf_ExecuteQuery(Session("cnGlobal"), "UPDATE AccountList SET LastJournalEntryNumber='" _
                            & CType(rw.FindControl("txtRefNumber"), TextBox).Text.Trim.Replace("'", "''") _
                            & "' WHERE AccountID='" & ViewState("BankAccountID") & "';")

            Return True
        Catch ex As Exception
            ' Logs the error, then falls through to the end of the function, which returns the
            ' default False.
            gp_LogExceptionHandler(ex, False, "")
        End Try


    End Function

End Class
