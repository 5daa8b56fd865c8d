Imports BQTimeLock2017Netx64
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.OleDb
Imports BQAccounting2017
Imports BQJavaScriptGlobalLib

Partial Public Class APWriteChecks
    Inherits BasePage

#Region " After Try catch global codes... "

    ''' <summary>
    ''' Handles discount journal lines, check voiding, grid sorting and panel visibility for the
    ''' check-writing page, working through the session connection "cnGlobal" and the provider flag
    ''' "gs_DataProvider", which picks the Jet or SQL syntax for each query. fp_Discount first
    ''' refreshes ds_DiscountAPTD by calling fp_FillDiscountTable in save mode. Then, for each
    ''' checked paid bill, it either adds a debit/credit pair of discount rows to
    ''' ds_TransactionDetails or updates the existing debit row and has fp_UpdateDiscountCreditEntry
    ''' rewrite the credit row in the database. lnkVoid_Click voids or un-voids across two
    ''' postbacks, stopping for a client confirmation held in hdnVoidMemorized before it removes a
    ''' memorized schedule. The sorting handlers rebind grids from tables kept in ViewState.
    ''' </summary>
    Private Sub fp_FillDiscountTable(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APCheckID As String = "", Optional ByVal FromSave As Boolean = False)
        Dim lstr_Sql As String
        Dim lint_Ctr As Integer
        Dim dr As DataRow
        Dim str_DebitAccount As String

        lstr_Sql = "SELECT APTransactionDetails.*"
        lstr_Sql += " FROM (APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID = CheckDetails.CheckID) INNER JOIN APTransactionDetails ON APTransactionTable.APTransactionID = APTransactionDetails.APTransactionID "
        ' WHERE 1=2 matches no rows, so Fill only builds the column schema. The WHERE 1=1 branch
        ' lets every later clause start with AND, including the two appended after this If for
        ' both branches.
        If lb_SchemaOnly = True Then
            lstr_Sql += " WHERE 1=2 "
        Else
            lstr_Sql += " WHERE 1=1 "
            '------------ Adjust for Checks in APCheckID
            If APCheckID <> "" Then
                lstr_Sql += " AND CheckDetails.CheckID = "
                ' This is a case-sensitive test, so any provider value other than exactly "SQL"
                ' gets the Jet GUID literal. Guid.Parse throws a FormatException when APCheckID is
                ' not a GUID.
                If Session("gs_DataProvider") = "SQL" Then
                    lstr_Sql += "'" & Replace(APCheckID, "'", "''") & "'"
                Else
                    lstr_Sql += "{guid {" & System.Guid.Parse(APCheckID).ToString() & "}}"
                End If
            End If

        End If

        lstr_Sql = lstr_Sql & " AND APTransactionDetails.TransactionType =" & TransactionType.Discount
        lstr_Sql += " AND APTransactionDetails.DebitAccountID IS NOT NULL;"

        ' The command builder derives insert, update and delete commands from this SELECT. With
        ' OverwriteChanges, updates match on the key only, so the last write wins.
        da_DiscountAPTD = New OleDbDataAdapter(lstr_Sql, CType(Session("cnGlobal"), OleDbConnection))
        Dim cmv_APTranDescriptions As New OleDbCommandBuilder(da_DiscountAPTD)
        cmv_APTranDescriptions.ConflictOption = ConflictOption.OverwriteChanges

        ' Clearing first stops repeated calls from piling up rows from earlier fills in the same
        ' table.
        If Not ds_DiscountAPTD.Tables("DiscountAPTD") Is Nothing Then ds_DiscountAPTD.Tables("DiscountAPTD").Rows.Clear()
        da_DiscountAPTD.Fill(ds_DiscountAPTD, "DiscountAPTD")

        ' Save mode only refreshes ds_DiscountAPTD. dt_Discount keeps the rows it got from
        ' ViewState, so fp_Discount does not get duplicate discount rows.
        If FromSave = True Then
            Exit Sub
        End If

        ''DT_dISCOUNT
        For lint_Ctr = 0 To ds_DiscountAPTD.Tables("DiscountAPTD").Rows.Count - 1
            dr = dt_Discount.NewRow
            dr("VendorBillID") = ds_DiscountAPTD.Tables("DiscountAPTD").Rows(lint_Ctr)("VendorBillID")
            dr("DiscountAmount") = ds_DiscountAPTD.Tables("DiscountAPTD").Rows(lint_Ctr)("DebitAmount")
            str_DebitAccount = "SELECT CreditAccountID FROM APTransactionDetails WHERE APTransactionID="
            ' Jet takes a {guid {...}} literal, while other providers get the braced GUID as a
            ' quoted string.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                str_DebitAccount += "{guid {" & ds_DiscountAPTD.Tables("DiscountAPTD").Rows(lint_Ctr)("APTransactionID").ToString & "}}"
            Else
                str_DebitAccount += "'{" & ds_DiscountAPTD.Tables("DiscountAPTD").Rows(lint_Ctr)("APTransactionID").ToString & "}'"
            End If
            str_DebitAccount += " AND VendorBillID=" & gf_GetBackendCompatibleGuidString(ds_DiscountAPTD.Tables("DiscountAPTD").Rows(lint_Ctr)("VendorBillID").ToString)
            str_DebitAccount += " AND TransactionType=" & TransactionType.Discount
            str_DebitAccount += "  AND CreditAccountID IS NOT NULL;"
            ' Concatenating with "" turns a Nothing scalar result into an empty AccountID instead
            ' of leaving the field unset.
            dr("AccountID") = gf_ExecuteQueryScalar(str_DebitAccount, Session("cnGlobal")) & ""
            dt_Discount.Rows.Add(dr)

        Next
    End Sub
    ''' <summary>
    ''' Builds or refreshes the two discount journal lines for each checked paid bill, then pushes
    ''' the pending changes to APTransactionDetails through da_TransactionDetails.
    ''' </summary>
    Private Sub fp_Discount()
        Dim lint_Ctr As Short
        Dim ldr_SourceRows As DataRow()
        Dim lstr_VendorBillID As String
        Dim ltxt_payamtGrid As TextBox
        Dim ldr_TransactionDtlRow1, ldr_TransactionDtlRow2 As DataRow
        Try
            dt_Discount = ViewState("DiscountTableWC")
            ' This runs before the discount refresh on the next line, so ds_DiscountAPTD is
            ' re-read against the current check in hdnCheckId.
            fp_APTransactionDetails()
            '----------- Fill Discount Details from APTransactionDetails Table
            fp_FillDiscountTable(, hdnCheckId.Value, True)

            ' Bills are only processed while the paid-bills grid is shown. Otherwise the method
            ' ends without updating anything.
            If gridPaidBills.Visible = True Then
                For lint_Ctr = 0 To gridPaidBills.Rows.Count - 1
                    If CType(gridPaidBills.Rows(lint_Ctr).FindControl("chkSelPaidBill"), CheckBox).Checked = True Then
                        ' The column is found by header text through gp_GetCellIndex, so
                        ' reordering the grid columns does not break this lookup.
                        lstr_VendorBillID = gridPaidBills.Rows(lint_Ctr).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
                        ' lblAmtDue and lblDiscount are overwritten on each checked row, so after
                        ' the loop they show the last checked bill.
                        lblAmtDue.Text = gridPaidBills.Rows(lint_Ctr).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
                        ltxt_payamtGrid = gridPaidBills.Rows(lint_Ctr).FindControl("txtPayAmtGrid")
                        ' An existing debit-side discount row for this bill and this transaction
                        ' means the pair was saved before and only needs updating.
                        ldr_SourceRows = ds_DiscountAPTD.Tables("DiscountAPTD").Select("VendorBillID='" & lstr_VendorBillID & "' AND ApTransactionID='" & hdnAPTransID.Value & "'")
                        If ldr_SourceRows.Length > 0 Then
                            lblDiscount.Text = ldr_SourceRows(0)("DebitAmount").ToString & ""
                        Else
                            lblDiscount.Text = "0"
                        End If
                        '--------------To Add New Rows for Debit and Credit Entry
                        If ldr_SourceRows.Length = 0 Then
                            ' With no discounts recorded at all, this returns from the whole
                            ' method. Later checked rows are then skipped, and no Update runs for
                            ' this iteration.
                            If dt_Discount.Rows.Count = 0 Then
                                Exit Sub
                            End If

                            ' The two new rows form a balanced pair. Row 1 is the debit side and
                            ' row 2 the credit side, and they share the transaction, date, type,
                            ' reference, payee and bill.
                            ldr_TransactionDtlRow1 = ds_TransactionDetails.Tables("TransactionDetails").NewRow
                            ldr_TransactionDtlRow2 = ds_TransactionDetails.Tables("TransactionDetails").NewRow
                            ldr_TransactionDtlRow1("APTransDetailID") = System.Guid.NewGuid.ToString
                            ldr_TransactionDtlRow2("APTransDetailID") = System.Guid.NewGuid.ToString
                            ldr_TransactionDtlRow1("APTransactionID") = hdnAPTransID.Value
                            ldr_TransactionDtlRow2("APTransactionID") = hdnAPTransID.Value
                            ldr_TransactionDtlRow1("TransactionDate") = txtPaymentDate.Text
                            ldr_TransactionDtlRow2("TransactionDate") = txtPaymentDate.Text
                            ldr_TransactionDtlRow1("TransactionType") = TransactionType.Discount
                            ldr_TransactionDtlRow2("TransactionType") = TransactionType.Discount
                            ' This reads the reference from a fixed cell position, unlike the
                            ' header-based lookups above, so moving grid column 1 changes what is
                            ' stored.
                            ldr_TransactionDtlRow1("Ref") = gridPaidBills.Rows(lint_Ctr).Cells(1).Text
                            ldr_TransactionDtlRow2("Ref") = gridPaidBills.Rows(lint_Ctr).Cells(1).Text
                            ldr_TransactionDtlRow1("PayeeType") = hdnPayeeType.Value
                            ldr_TransactionDtlRow2("PayeeType") = hdnPayeeType.Value
                            ldr_TransactionDtlRow1("PayeeID") = hdnPayeeId.Value
                            ldr_TransactionDtlRow2("PayeeID") = hdnPayeeId.Value
                            ldr_TransactionDtlRow1("isCleared") = 0
                            ldr_TransactionDtlRow2("isCleared") = 0

                            ' The debit account comes from GetDebitAccountID for this transaction
                            ' and bill. ThisAccountID mirrors it so the row is tied to its own
                            ' account.
                            Dim str_DebitAccountId As String = GetDebitAccountID(hdnAPTransID.Value, lstr_VendorBillID)
                            ldr_TransactionDtlRow1("DebitAccountID") = str_DebitAccountId
                            ldr_TransactionDtlRow1("ThisAccountID") = str_DebitAccountId


                            ' Compute takes MAX over the dt_Discount rows for this bill. For
                            ' example, amounts 10 and 15 for the same bill give 15, and a bill
                            ' with no rows gives DBNull.
                            ldr_TransactionDtlRow2("CreditAccountID") = dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & lstr_VendorBillID & "'")
                            ldr_TransactionDtlRow2("ThisAccountID") = dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & lstr_VendorBillID & "'")

                            ldr_TransactionDtlRow1("DebitAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & lstr_VendorBillID & "'")
                            ldr_TransactionDtlRow2("CreditAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & lstr_VendorBillID & "'")
                            ldr_TransactionDtlRow1("LastUpdated") = System.DateTime.UtcNow
                            ldr_TransactionDtlRow2("LastUpdated") = System.DateTime.UtcNow
                            ldr_TransactionDtlRow1("LastUpdatedBy") = Session("gs_UserID")
                            ldr_TransactionDtlRow2("LastUpdatedBy") = Session("gs_UserID")
                            ldr_TransactionDtlRow1("CreatedOn") = System.DateTime.UtcNow
                            ldr_TransactionDtlRow2("CreatedOn") = System.DateTime.UtcNow
                            ldr_TransactionDtlRow1("VendorBillID") = lstr_VendorBillID
                            ldr_TransactionDtlRow2("VendorBillID") = lstr_VendorBillID
                            ' Only the debit row carries AccountLineID and AccountLineIDType; the
                            ' credit row leaves them unset.
                            ldr_TransactionDtlRow1("AccountLineID") = hdnPayeeId.Value
                            ldr_TransactionDtlRow1("AccountLineIDType") = hdnPayeeType.Value
                            ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(ldr_TransactionDtlRow1)
                            ds_TransactionDetails.Tables("TransactionDetails").Rows.Add(ldr_TransactionDtlRow2)

                        ElseIf Not IsDBNull(dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & lstr_VendorBillID & "'")) Then
                            ' This branch runs only when dt_Discount has an amount for the bill.
                            ' It updates the in-memory debit row (CreditAccountID null), and the
                            ' call after the If rewrites the credit row directly in the database.
                            ldr_SourceRows = ds_TransactionDetails.Tables("TransactionDetails").Select("VendorBillID='" & lstr_VendorBillID & "' AND ApTransactionID='" & hdnAPTransID.Value & "' AND TransactionType= " & TransactionType.Discount & " AND CreditAccountID Is NULL")

                            If ldr_SourceRows.Length > 0 Then
                                ldr_SourceRows(0)("DebitAmount") = dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & lstr_VendorBillID & "'")
                                ldr_SourceRows(0)("LastUpdated") = System.DateTime.UtcNow.ToString
                                ldr_SourceRows(0)("LastUpdatedBy") = Session("gs_UserID")
                                Dim str_DebitAccountId As String = GetDebitAccountID(hdnAPTransID.Value, lstr_VendorBillID)
                                ldr_SourceRows(0)("DebitAccountID") = str_DebitAccountId
                                ldr_SourceRows(0)("ThisAccountID") = str_DebitAccountId
                            End If
                            '-----------------Update Credit Entry to APTransActionDetails
                            fp_UpdateDiscountCreditEntry(dt_Discount.Compute("MAX(DiscountAmount)", "VendorBillID='" & lstr_VendorBillID & "'"), dt_Discount.Compute("MAX(AccountID)", "VendorBillID='" & lstr_VendorBillID & "'"), lstr_VendorBillID)

                        End If

                    End If
                    ' Update runs once per grid row, checked or not, and sends any pending inserts
                    ' and edits through the builder's commands.
                    da_TransactionDetails.Update(ds_TransactionDetails, "TransactionDetails")
                Next

            End If

        Catch lexp_Exception As Exception
            ' Errors are logged and not rethrown, so the caller carries on as if the discount step
            ' had succeeded.
            gp_LogExceptionHandler(lexp_Exception)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the credit half of a discount pair in APTransactionDetails with one UPDATE
    ''' statement instead of going through the data adapter. Any error is logged and rethrown, so
    ''' when fp_Discount is the caller it is logged a second time there.
    ''' </summary>
    Private Sub fp_UpdateDiscountCreditEntry(ByVal creditAmount As String, ByVal creditAccountID As String, ByVal VendorBillID As String)
        Dim lstr_Query, lstr_currentdate As String
        Try
            ' DateTime.Now is converted to a string here, and MakeUSDATE then reformats it for the
            ' date literal.
            lstr_currentdate = DateTime.Now()
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Jet date literals are delimited by #, while other providers take a quoted
                ' string.
                lstr_currentdate = "#" & MakeUSDATE(lstr_currentdate) & "#"
            Else
                lstr_currentdate = "'" & MakeUSDATE(lstr_currentdate) & "'"
            End If
            lstr_Query = "Update APTransactionDetails SET CreditAmount=" & creditAmount & ", CreditAccountID='" & Replace(creditAccountID, "'", "''") & "', ThisAccountID = '" & Replace(creditAccountID, "'", "''") & "', LastUpdated=" & lstr_currentdate & ", LastUpdatedBy='" & Session("gs_UserID") & "'"
            lstr_Query += " WHERE ApTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' Guid.Parse throws on a value that is not a GUID, which ends up in the catch
                ' block and is rethrown.
                lstr_Query += "{guid {" & System.Guid.Parse(hdnAPTransID.Value).ToString() & "}}"
            Else
                lstr_Query += "'{" & Replace(hdnAPTransID.Value, "'", "''") & "}'"
            End If
            lstr_Query += " AND VendorBillID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                lstr_Query += "{guid {" & System.Guid.Parse(VendorBillID).ToString() & "}}"
            Else
                lstr_Query += "'{" & Replace(VendorBillID, "'", "''") & "}'"
            End If
            ' Matching DebitAccountID Is NULL limits the update to the credit-side row of the
            ' pair, leaving the debit row alone.
            lstr_Query = lstr_Query & " AND TransactionType= " & TransactionType.Discount & " AND DebitAccountID Is NULL;"
            gf_ExecuteQuery(Session("cnGlobal"), lstr_Query)
        Catch lexp_Exception As Exception
            gp_LogExceptionHandler(lexp_Exception)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Switches the page to the paid-bills view by showing only divGridPaidBills and hiding the
    ''' check, accounts and items panels.
    ''' </summary>
    Private Sub fp_ShowHidePayVB_NonRem()
        fp_SetVisibilityCssStyle(WriteChecks, False)

        fp_SetVisibilityCssStyle(divAccountsGridContainer, False)

        fp_SetVisibilityCssStyle(divItems, False)

        fp_SetVisibilityCssStyle(divGridPaidBills, True)

    End Sub

    ''' <summary>
    ''' Switches to the items view: it clears the edit mode, shows items column 5 and hides the
    ''' accounts and paid-bills panels.
    ''' </summary>
    Private Sub fp_ShowHidePayVB_Rem()
        hdnMode.Value = ""
        gridItems.Columns(5).Visible = True
        fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        fp_SetVisibilityCssStyle(divItems, True)

    End Sub
    ''' <summary>
    ''' Acts on the link's current text: "Void" voids the check and "Un-Void" restores it. Any other
    ''' text does nothing but the redirect.
    ''' </summary>
    Private Sub lnkVoid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkVoid.Click

        Try
            Dim lobj_APWriteChecks As New mdlAP.APWriteChecks
            Dim lobj_APWriteChecks1 As mdlAP.APWriteChecks
            Dim ldelete As Integer

            ' hdnDeleteTEEntries equal to "TRUE" becomes 1 for VoidCheck, and anything else
            ' becomes 0.
            ldelete = If(hdnDeleteTEEntries.Value = "TRUE", 1, 0)
            If lnkVoid.Text = "Void" Then


                ' On the first postback the hidden field is missing or "0". If
                ' fp_DeleteMemorizedCheck returns False, a confirm dialog tied to hdnVoidMemorized
                ' is raised and the method stops. The postback after the user answers skips this
                ' check.
                If Request.Form("hdnVoidMemorized") Is Nothing OrElse Request.Form("hdnVoidMemorized") = "0" Then
                    '-----------Delete the transactions in Memorized Checks
                    If Not fp_DeleteMemorizedCheck(hdnCheckId.Value, 4, , True) Then

                        Dim script As String = "This check is associated with a memorized schedule. Are you sure you want to delete it?"
                        ' The message is JavaScript-encoded so its text cannot break the generated
                        ' script.
                        BQJavaScriptGlobalLib.Confirm(HttpUtility.JavaScriptStringEncode(script), "hdnVoidMemorized", "Write " + Session("CMainCheck") + "s", "Ok", "Cancel", "false")
                        Exit Sub
                    End If
                End If
                '-----Delete the Check from Transaction Table in (Memorized / Reccuring Stream)
                lobj_APWriteChecks1 = New mdlAP.APWriteChecks(hdnCheckId.Value)
                ' The memorized schedule and the vendor check credit are removed before the
                ' optional journal entries are made and before the void itself.
                lobj_APWriteChecks1.DeleteMemorizedCheck()

                fp_DeleteVendorCheckCredit(hdnAPTransID.Value)
                If hdnVoidEntry.Value = "True" Then
                    lobj_APWriteChecks.CreateGeneralJournalEntries(hdnAPTransID.Value, txtCheckNo.Text, txtPaymentDate.Text, hdnPreviousCheckDate.Value)
                End If

                lobj_APWriteChecks.VoidCheck(hdnAPTransID.Value, ldelete)
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Write Checks", "Voided", "Check No :" & txtCheckNo.Text)
            ElseIf lnkVoid.Text = "Un-Void" Then
                lobj_APWriteChecks.UnVoidCheck(hdnAPTransID.Value)
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Write Checks", "Un-Voided", "Check No :" & txtCheckNo.Text)
            End If

            ' Redirect with endResponse True raises ThreadAbortException. The empty catch just
            ' below swallows it so a normal redirect is not logged as an error.
            Response.Redirect(HttpContext.Current.Request.Url.ToString, True)
        Catch lexp_Abort As System.Threading.ThreadAbortException
        Catch ex As System.Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records or edits a pending discount for one vendor bill in the ViewState "DiscountTable". A
    ''' vendorBillID in the query string overrides the hidden field.
    ''' </summary>
    Private Sub ApplyCreditDiscount()
        Dim lstr_VendorID As String = String.Empty
        Dim lstr_date As String = ""
        Dim lstr_ErrMsg As String = ""
        Try
            If Not Request.QueryString("vendorBillID") Is Nothing AndAlso Request.QueryString("vendorBillID") <> "" Then hdnVendorBillID.Value = Request.QueryString("vendorBillID")
            If Not Request.QueryString("vendorID") Is Nothing AndAlso Request.QueryString("vendorID") <> "" Then lstr_VendorID = Request.QueryString("vendorID")
            ' The flag starts at False and becomes True only when a discount amount was entered.
            ViewState("ApplyDiscount") = False
            If txtDiscountAmt.Text.Trim <> String.Empty AndAlso txtDiscountAmt.Text.Trim <> "" Then
                Dim APDiscount As New APDiscount
                APDiscount.VendorBillID = hdnVendorBillID.Value
                APDiscount.DiscountAmt = txtDiscountAmt.Text.Trim
                APDiscount.DiscountAccount = ddDiscountAcct.SelectedValue
                ViewState("ApplyDiscount") = True
                ldt_Discount = ViewState("DiscountTable")
                ' On first use no table exists in ViewState, so APDiscount builds the empty
                ' structure.
                If ldt_Discount Is Nothing Then
                    APDiscount.DiscountTableStructure()
                    ldt_Discount = APDiscount.GetDiscountTable
                End If
                ' An existing row for the bill is edited; otherwise a new entry is added, so each
                ' bill keeps a single discount entry.
                If ldt_Discount.Select("VendorBillID='" & hdnVendorBillID.Value & "'").Length = 0 Then
                    APDiscount.AddNewDiscountEntry()
                Else
                    APDiscount.EditDiscountEntry()
                End If
                ViewState("DiscountTable") = APDiscount.GetDiscountTable
                ldt_Discount = ViewState("DiscountTable")

            End If
        Catch ex As System.Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub
   
    ''' <summary>
    ''' Fills the discount-account dropdown with accounts shown as "name | type". Some account types
    ''' are left out.
    ''' </summary>
    Private Sub fp_FillPayVBCombo()
        Dim dt As DataTable
        Dim strSQL As String
        Try
            dt = New DataTable
            strSQL = "SELECT AccountID, "
            ' Jet joins strings with &, while SQL Server uses +.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                strSQL += "AccountName & ' | ' & AccountTypeName AS [AccountName] "
            Else
                strSQL += "AccountName + ' | ' + AccountTypeName AS [AccountName] "
            End If
            strSQL += "FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
            strSQL += " WHERE AccountList.AccountTypeID NOT IN (0,1,2,10,12) ORDER BY "
            ' Both branches list AccountTypeID 8 first. In Jet the comparison is -1 for true and 0
            ' for false, so true sorts ahead in ascending order. The CASE maps 8 to 1 and
            ' everything else to 2.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                strSQL += "AccountList.AccountTypeID=8"
            Else
                strSQL += "CASE AccountList.AccountTypeID WHEN 8 THEN 1 Else 2 END"
            End If
            dt = Nothing
            dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQL, True)

            ddDiscountAcct.DataSource = dt
            ddDiscountAcct.DataValueField = "AccountID"
            ddDiscountAcct.DataTextField = "AccountName"
            ddDiscountAcct.DataBind()
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the transaction details in edit mode with the items grid read-only: no new-item link
    ''' and no last column.
    ''' </summary>
    Private Sub fp_APReImbursableItems(Optional ByVal IsWriteChecks As Boolean = False)
        WriteChecks.Visible = False
        divAccountsGridContainer.Visible = False
        divItems.Style("display") = "block"
        lnkItemNew.Visible = False
        gridItems.Columns(gridItems.Columns.Count - 1).Visible = False
        txtPreviousChecks.Enabled = True
        hdnMode.Value = "Edit"
        fp_APTransactionDetails(True)
        ' In check-writing mode the containers are made server-visible again, and
        ' fp_SetVisibilityCssStyle decides which panels actually show.
        If IsWriteChecks = True Then
            gridItems.Columns(5).Visible = True
            fp_SetVisibilityCssStyle(divAccountsGridContainer, False)
            fp_SetVisibilityCssStyle(divGridPaidBills, False)
            fp_SetVisibilityCssStyle(divItems, True)
            divAccountsGridContainer.Visible = True
            divGridPaidBills.Visible = True
            WriteChecks.Visible = True
            hdnMode.Value = "Edit"
            fp_SetVisibilityCssStyle(WriteChecks, False)
            divItems.Style("display") = "block"
            fp_SetVisibilityCssStyle(divItems, True)
        End If
    End Sub
    ''' <summary>
    ''' Flipping fp_toggle on every sort alternates between two states across clicks. The items grid
    ''' is rebound without a sort expression so it keeps its rows after the postback.
    ''' </summary>
    Private Sub gridAccountss_Sorting(ByVal sender As Object, _
    ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridAccountss.Sorting
        fp_toggle = Not fp_toggle
        hdnAccountsOnly.Value = "True"
        If ViewState("fdt_AccountsSource") IsNot Nothing Then
            fp_BindGrid(ViewState("fdt_AccountsSource"), gridAccountss, e.SortExpression.ToString)
            If ViewState("fdt_ItemsSource") IsNot Nothing Then fp_BindGrid(ViewState("fdt_ItemsSource"), gridItems, "")
        End If

    End Sub
    ''' <summary>
    ''' Sorts the items from ViewState for non-system checks. For system checks it sorts the
    ''' reimbursable items, disabling Save when there are none, or else rebuilds them from the
    ''' reimbursable amount (treated as "0" when blank).
    ''' </summary>
    Private Sub gridItems_Sorting(ByVal sender As Object, _
        ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridItems.Sorting
        fp_toggle = Not fp_toggle
        Dim ldt_Temp As DataTable
        If hdnIsSystem.Value = "" Then
            hdnAccountsOnly.Value = "False"
            If ViewState("fdt_ItemsSource") IsNot Nothing Then fp_BindGrid(ViewState("fdt_ItemsSource"), gridItems, e.SortExpression.ToString)
        Else
            If hdnReImbursable.Value = "True" Then
                If ViewState("fdt_ItemsSource") IsNot Nothing Then
                    ldt_Temp = ViewState("fdt_ItemsSource")
                    If ldt_Temp.Rows.Count = 0 Then
                        lnkSave.Enabled = False
                    End If
                    fp_BindGrid(ViewState("fdt_ItemsSource"), gridItems, e.SortExpression.ToString)
                End If
            Else
                fp_APReimbTable(hdnAPTransID.Value, If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the payee address from hidden fields into the labels, so the address shows again
    ''' after a postback.
    ''' </summary>
    Private Sub fp_AssignAddress()
        lblAPPayeeName.Text = hdnAPPayeeName.Value
        lblAPCompany.Text = hdnAPCompany.Value
        lblStreet1.Text = hdnStreet1.Value
        lblStreet2.Text = hdnStreet2.Value
        lblCity.Text = hdnCity.Value
        lblState.Text = hdnState.Value
        lblZip.Text = hdnZip.Value
        lblCountry.Text = hdnCountry.Value
    End Sub
    ''' <summary>
    ''' Refreshes the item rows first, then prints the Accounts Payable journal report filtered to
    ''' this transaction, with its ID given as a braced GUID.
    ''' </summary>
    Private Sub lnkJournal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJournal.Click


        If hdnIsSystem.Value <> "" Then
            fp_APReimbTable(hdnAPTransID.Value, If(hdnReImbursableAmount.Value = "", "0", hdnReImbursableAmount.Value))
        Else
            AddNewItemRow(False)

        End If
        Dim lstr_ReportPath, lstr_Select As String
        lstr_ReportPath = Session("ReportsPath") & "\Accounts Payable\Journal.rpl"
        lstr_Select = "{TransactionDetail.AcTransactionID} = '{" + hdnAPTransID.Value + "}'"
        gp_PrintReportWithFilters(lstr_ReportPath, lstr_Select)

    End Sub
#End Region

End Class
