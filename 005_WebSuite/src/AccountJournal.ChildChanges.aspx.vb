' Keeps the account journal's split child grid in step with edits to a parent journal row, and
' reads the deleted-line and per-transaction detail data that the split grid uses.
' fp_AcceptChangesIntoChildGrid compares the parent row's amount with the child grid's current
' total. When the parent amount is larger, AdjustNewEntryIntoChild appends a detail row for the
' difference to the session table "APTransactionDetails_AJ" and rebuilds the child grid. The
' ViewState flag "AdjustedRow" passes that result back to the caller. dt_SplitGridDetails and
' lo_TransactionType are page fields that these methods share.
Imports Telerik.Web
Imports Telerik.Web.UI
Imports System.Web
Imports System.Net.Mail
Imports System.Web.Services
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Web.HttpContext
Imports System.Web.Security.AntiXss
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Web.UI.WebControls.WebControl
Imports Microsoft.Exchange.WebServices.Data
Imports Ionic.Zip
Imports System.Threading.Thread
Imports BQTimeLock2017Netx64
Imports System.Web.Services.Protocols
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel


Partial Public Class AccountJournal
    Inherits BasePage

#Region " Sub "

    ''' <summary>
    ''' Takes one of two paths: a single row with one child line (account is not "-split-"), or a
    ''' "-split-" row with several child lines. Both paths grow the child grid when the parent
    ''' amount exceeds the existing split total.
    ''' </summary>
    Private Sub fp_AcceptChangesIntoChildGrid(ByVal pGridrow As DataGridItem, _
                                                     ByVal gridChild As DataGrid)
        Dim ls_OldAccountID As String
        Dim ls_OldIncreasePayment As String
        Dim ls_OldDecreasePayment As String

        Try
            ' These hidden fields hold the row's values from before the edit; the single-line path
            ' compares them with the current cell text to see what changed.
            ls_OldIncreasePayment = CType(pGridrow.FindControl("hdnOldIncreasePayment"), HiddenField).Value
            ls_OldDecreasePayment = CType(pGridrow.FindControl("hdnOldDecreasePayment"), HiddenField).Value
            ls_OldAccountID = CType(pGridrow.FindControl("hdnOldAccountID"), HiddenField).Value

            ' The flag is reset here so a value left over from an earlier row cannot make this row
            ' write a difference amount.
            ViewState("AdjustedRow") = False
            Dim lb_HasFund As Boolean
            Dim ls_aaccountID As String = CType(pGridrow.FindControl("hdnAccountID"), HiddenField).Value
            If ls_aaccountID <> "-split-" And gridChild.Items.Count = 1 Then 'single

                ' HasTE must be both non-empty and convertible to True; an empty cell gives False
                ' here without attempting the Boolean conversion.
                lb_HasFund = Not String.IsNullOrEmpty(mdlGProc.gf_CleanedHTMLDecode(gridChild.Items(0).Cells(mdlWebUI.gp_GetCellIndex(gridChild, "HasTE")).Text)) _
                               AndAlso CType(gridChild.Items(0).Cells(mdlWebUI.gp_GetCellIndex(gridChild, "HasTE")).Text, Boolean)

                ' Any pending line-item deletions suppress the automatic extra line, so rows
                ' marked for deletion are not offset by a new one.
                If lb_HasFund AndAlso hdnDeleteLintItemIDs.Value = "" Then
                    Dim ldec_OldSplitAmnt As Decimal = GetPreviousGridAmount(gridChild)

                    ' An empty TransactionAmount cell counts as 0, so the comparison below then
                    ' never adds a line.
                    Dim ldec_newItemAmnt As Decimal = If(mdlGProc.gf_CleanedHTMLDecode(pGridrow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text & "") = "", 0, CDec(pGridrow.Cells(mdlWebUI.gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text))

                    ' For example, a parent amount of 150 against a split total of 100 adds a
                    ' line, and the new line's txtAmount is set to 50. With equal or smaller
                    ' amounts nothing changes.
                    If (ldec_newItemAmnt > ldec_OldSplitAmnt) Then 'If row amount is greater than split grid amount then add one line item into split grid
                        AdjustNewEntryIntoChild(pGridrow)

                        ' The difference is written only if the append ran, because
                        ' AdjustNewEntryIntoChild exits early when the session table is absent.
                        ' The appended line is assumed to be the child grid's last item.
                        If CBool(ViewState("AdjustedRow")) Then
                            Dim ltxt_split = CType(gridChild.Items(gridChild.Items.Count - 1).FindControl("txtAmount"), TextBox)
                            ltxt_split.Text = (ldec_newItemAmnt - ldec_OldSplitAmnt).ToString
                        End If
                    End If

                Else
                    ' On a single-line transaction, the one child line follows the parent's
                    ' account whenever it has changed.
                    If ls_aaccountID <> ls_OldAccountID Then
                        CType(gridChild.Items(0).FindControl("hdnSplitAccountID"), HiddenField).Value = ls_aaccountID '### 6369
                    End If

                    ' This is a plain text comparison with the cell, so "100" and "100.00" count
                    ' as different. The value is 1 when a stored old value differs from the
                    ' current amount, and 0 when nothing is stored or nothing changed.
                    Dim li_oldIncrease = If(ls_OldIncreasePayment = "", 0,
                                        If(ls_OldIncreasePayment <> pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text, 1, 0))

                    Dim li_oldDecrease = If(ls_OldDecreasePayment = "", 0,
                                            If(ls_OldDecreasePayment <> pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text, 1, 0))

                    ' The integer Or is nonzero, and so True, when either side changed. The child
                    ' line then takes the parent's amount text verbatim.
                    If (li_oldIncrease Or li_oldDecrease) Then
                        Dim ltxt_split = CType(gridChild.Items(0).FindControl("txtAmount"), TextBox)
                        ltxt_split.Text = pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "TransactionAmount")).Text
                    End If
                    ' The display account name is refreshed on every pass through this branch,
                    ' even when the account did not change.
                    Dim ltxt_splitAcct = CType(gridChild.Items(0).FindControl("txtSplitAccountID"), TextBox)
                    ltxt_splitAcct.Text = mdlAP.GetAccountDisplayName(ls_aaccountID, False)
                End If

            ElseIf ls_aaccountID = "-split-" AndAlso gridChild.Items.Count > 1 AndAlso hdnDeleteLintItemIDs.Value = "" Then  'Multisplit in split grid
                Dim ldec_OldSplitAmnt As Decimal = GetPreviousGridAmount(gridChild)
                Dim ldec_newItemAmnt As Decimal

                ' The increase box is used only when it is filled and the decrease box is empty.
                ' In every other case, including both boxes being filled, the decrease box
                ' supplies the amount.
                If Not String.IsNullOrEmpty(CType(pGridrow.FindControl("txtIncrease"), TextBox).Text) _
                      AndAlso String.IsNullOrEmpty(CType(pGridrow.FindControl("txtDecrease"), TextBox).Text) Then

                    ldec_newItemAmnt = gf_ConvertUSNumToGlobalDecimal(CType(pGridrow.FindControl("txtIncrease"), TextBox).Text.Trim)

                Else

                    ldec_newItemAmnt = gf_ConvertUSNumToGlobalDecimal(CType(pGridrow.FindControl("txtDecrease"), TextBox).Text.Trim)
                End If

                ' Same rule as the single-line path: only an increase over the split total adds a
                ' balancing line, and a decrease leaves the existing lines as they are.
                If ldec_newItemAmnt > ldec_OldSplitAmnt Then 'If row amount is greater than split grid amount then add one line item into split grid
                    AdjustNewEntryIntoChild(pGridrow)

                    If CBool(ViewState("AdjustedRow")) Then
                        Dim ltxt_split = CType(gridChild.Items(gridChild.Items.Count - 1).FindControl("txtAmount"), TextBox)
                        ltxt_split.Text = (ldec_newItemAmnt - ldec_OldSplitAmnt).ToString
                    End If

                End If
            End If

        Catch ex As Exception
            ' An amount that is empty or no number leaves the splits unsynced: the save reports
            ' it as a missing amount and stops.
            ViewState("AmountMissing") = True
        End Try
    End Sub

    ''' <summary>
    ''' Appends a blank detail row for the parent's transaction to the session detail table, sets
    ''' "AdjustedRow", and rebuilds the child grid from that table, so the caller's new line is the
    ''' appended row.
    ''' </summary>
    Private Sub AdjustNewEntryIntoChild(ByVal pGridrow As DataGridItem)
        If Session("APTransactionDetails_AJ") Is Nothing Then
            Exit Sub
        End If

        Dim lrow_Temp As DataRow
        Dim ldt_temp As DataTable
        Dim ls_apTransactionID As String

        ls_apTransactionID = mdlGProc.gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "APTransactionID")).Text)
        lo_TransactionType = mdlAP.gf_CleanTransactionType(mdlGProc.gf_CleanedHTMLDecode(pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text))

        ' The row is added to the table before its columns are filled, so it takes part in the
        ' table with the values assigned below.
        ldt_temp = Session("APTransactionDetails_AJ")
        lrow_Temp = ldt_temp.NewRow
        lrow_Temp.BeginEdit()
        ldt_temp.Rows.Add(lrow_Temp)

        lrow_Temp("APTransDetailID") = System.Guid.NewGuid()
        lrow_Temp("APTransactionID") = ls_apTransactionID
        lrow_Temp("PayeeID") = CType(pGridrow.FindControl("hdnPayeeID"), HiddenField).Value
        ' hdnPayeeType may hold either a name or a numeric code ("1", "0", "2"). Any other value
        ' stores DBNull.
        If CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Employee" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "1" Then
            lrow_Temp("PayeeType") = mdlAP.PayeeType.EMPLOYEE
        ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Vendor" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "0" Then
            lrow_Temp("PayeeType") = mdlAP.PayeeType.VENDOR
        ElseIf CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "Client" Or CType(pGridrow.FindControl("hdnPayeeType"), HiddenField).Value = "2" Then
            lrow_Temp("PayeeType") = mdlAP.PayeeType.CLIENT
        Else
            lrow_Temp("PayeeType") = DBNull.Value
        End If
        lrow_Temp("LastUpdated") = Date.UtcNow
        lrow_Temp("LastUpdatedBy") = Session("gs_UserID")
        lrow_Temp("TransactionType") = mdlAP.gf_CleanTransactionType(pGridrow.Cells(gp_GetCellIndex(gridAcctJournal, "Type")).Text)
        lrow_Temp("TransactionDate") = CType(pGridrow.FindControl("txtTransDate"), TextBox).Text
        lrow_Temp("CreatedOn") = Date.UtcNow()
        Session("APTransactionDetails_AJ") = ldt_temp
        dt_SplitGridDetails = ldt_temp


        ViewState("AdjustedRow") = True

        ' The transaction id is published in Session before the child grid is refilled, along with
        ' ticking the row's select box.
        Session("pAPTransactionID") = Nothing
        Session("pAPTransactionID") = ls_apTransactionID

        CType(pGridrow.FindControl("chkSelect"), CheckBox).Checked = True
        fp_FillChildGrid(pGridrow, lo_TransactionType, "", "")

    End Sub

    ''' <summary>
    ''' hdnDeleteLintItemIDs holds detail ids separated by Chr(254). A match requires the whole id
    ''' to be equal, not a substring.
    ''' </summary>
    Private Function IsDeletedLineItem(ByVal ls_APTransDetailID As String) As Boolean
        Dim ls_LineItemIds As String = hdnDeleteLintItemIDs.Value
        Dim ls_IDs() = ls_LineItemIds.Split(Chr(254))

        For li_index As Integer = 0 To ls_IDs.Count - 1
            If ls_IDs(li_index) = ls_APTransDetailID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Drops rows whose TransactionType is 20 while keeping rows with a null type, and returns the
    ''' rest ordered by LastUpdated, oldest first.
    ''' </summary>
    Private Function fp_ExcludeParentEntries(ByVal dt As DataTable) As DataTable
        Dim rows() As DataRow
        rows = dt.Select("TransactionType <> " & 20 & " OR TransactionType IS NULL ", "LastUpdated ASC")
        ' If no row survives the filter, an empty table with the same columns is returned.
        If rows.Length > 0 Then
            dt = rows.CopyToDataTable()
        Else
            ' CopyToDataTable throws on an empty row set, so Clone is used to keep the column
            ' layout with no rows.
            dt = dt.Clone()
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Narrows dt_SplitGridDetails to the detail rows of one transaction from the session table.
    ''' </summary>
    Private Sub fp_APDetailsFilter(ByVal ApTransactionID As String)
        dt_SplitGridDetails = Session("APTransactionDetails_AJ")
        Dim rows() As DataRow
        ' Single quotes are doubled so the id cannot end the filter's string literal early.
        rows = dt_SplitGridDetails.Select("APTransactionID ='" & Replace(ApTransactionID, "'", "''") & "'")
        ' With no detail rows, the transactions are reloaded and the transaction is
        ' force-selected, then the split handler is invoked. dt_SplitGridDetails keeps the full,
        ' unfiltered session table in that case.
        If rows.Length = 0 Then
            fp_FillTransactions()
            ViewState("pAPTransactionID") = ApTransactionID
            fp_MakeSelectionForce()
            lnkSplit_Click(Nothing, Nothing)

            Exit Sub
        End If
        If rows.Length > 0 Then
            dt_SplitGridDetails = rows.CopyToDataTable()
        End If

    End Sub


#End Region
End Class
