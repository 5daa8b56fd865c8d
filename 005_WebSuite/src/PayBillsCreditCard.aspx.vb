' Runs the discount dialog for the paid-bills grid of a vendor-bill payment page. Clicking a row's
' discount image loads that bill's stored discount transaction (TransactionType 11) into the
' dialog. Confirming the dialog records the discount in an in-memory table kept in ViewState and
' recalculates the row's Amount Due. Hidden fields on each grid row carry the previous discount
' and the updated amount due across postbacks. fp_FillDiscountDetailsPerRow must store the bill's
' ID in hdnDiscountVendorBillID before lnkDOK_Click reads it. SQL text is built by concatenation,
' and the GUID literal syntax depends on the session's gs_DataProvider.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Partial Public Class CreditCard
    Inherits BasePage

#Region "Fill Page Details"

    ''' <summary>
    ''' Sets up the payment view mode. Arriving with query string FromPayVB="true" forces edit mode
    ''' and passes False to fp_APPayVendorBillMode. Otherwise a non-empty hdnIsSystem passes True.
    ''' With neither, nothing changes.
    ''' </summary>
    Private Sub fp_ViewPayments()
        With Me
            If Not Request.QueryString("FromPayVB") Is Nothing AndAlso Request.QueryString("FromPayVB") = "true" Then
                .ViewState("FromPayVB") = False
                .hdnMode.Value = "Edit"
                .hdnIsPreviousCheck.Value = "true"
                .hdnFromPayVb.Value = "True"
                Me.fp_APPayVendorBillMode(.hdnIsSystem.Value, False)
            ElseIf .hdnIsSystem.Value <> "" Then
                .ViewState("FromPayVB") = False
                Me.fp_APPayVendorBillMode(.hdnIsSystem.Value, True)
            End If
        End With
    End Sub
#End Region
#Region "AP Non rembours"
#Region "PaidBills"
    ''' <summary>
    ''' The sort arguments are not read here. The handler reapplies visibility and view mode,
    ''' rebinds the grid for the current hdnAPTransID, and then re-enables pay boxes on checked
    ''' rows, because the rebind resets them.
    ''' </summary>
    Private Sub gridPaidBills_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridPaidBills.Sorting
        fp_ShowHidePayVB_NonRem()
        fp_ViewPayments()
        fp_FillgridPaidBills(False, Me.hdnAPTransID.Value)
        EnableTextBoxInGridPaid()
    End Sub

    Private Sub gridPaidBills_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs) Handles gridPaidBills.RowCommand

        ' Only the discount command is handled. The row is found through the naming container of
        ' the control that raised the command.
        If e.CommandArgument = "SelectDiscountRow" Then
            Dim discRow As GridViewRow = DirectCast(DirectCast(e.CommandSource, Control).NamingContainer, GridViewRow)
            fp_FillDiscountDetailsPerRow(discRow)
        End If
    End Sub

    ''' <summary>
    ''' Fills the discount dialog for one grid row. It reads the bill and transaction IDs from the
    ''' row's cells, queries the stored debit-side discount detail, and restores or caches the row's
    ''' amount due. It then loads the amount and credit account of any existing discount. Exceptions
    ''' are logged and not rethrown, so the dialog may be left partly filled.
    ''' </summary>
    Private Sub fp_FillDiscountDetailsPerRow(ByRef discRow As GridViewRow)
        Try
            Dim ldt_Vendor As DataTable = Nothing
            Dim ls_sql As String = ""
            Dim lstr_DiscountVendorBillID As String = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text
            Dim lstr_DiscountApTransID As String = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "ApTransactionID")).Text


            hdnDiscountVendorBillID.Value = ""
            hdnDiscountVendorBillID.Value = lstr_DiscountVendorBillID
            hdnDiscountAPTransactionID.Value = lstr_DiscountApTransID

            ' The raw cell text is kept in the hidden fields before conversion, because
            ' fp_UpateDiscountTransaction compares it against unconverted grid cell text.
            lstr_DiscountVendorBillID = fp_SqlGuid(lstr_DiscountVendorBillID)
            lstr_DiscountApTransID = fp_SqlGuid(lstr_DiscountApTransID)

            ' The account combo must be bound before fp_ClearDiscountDetails sets its
            ' SelectedIndex and before the stored credit account is selected.
            fp_FillPayVBCombo()

            fp_ClearDiscountDetails()

            ' The debit side of a discount is the type-11 detail whose CreditAccountID is null.
            ls_sql = "SELECT * FROM [APTransactionDetails] " _
                  & " WHERE " _
                  & " [TransactionType]= " & 11 _
                  & " AND CreditAccountID Is NULL AND [VendorBillID] ="
            ' JET needs the {guid {...}} literal form; every other provider gets a quoted, braced
            ' string.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_sql = ls_sql & "{guid {" & lstr_DiscountVendorBillID & "}}"
            Else
                ls_sql = ls_sql & "'{" & lstr_DiscountVendorBillID & "}'"
            End If
            ls_sql = ls_sql & " AND ApTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_sql = ls_sql & "{guid {" & lstr_DiscountApTransID & "}};"
            Else
                ls_sql = ls_sql & "'{" & lstr_DiscountApTransID & "}';"
            End If
            ldt_Vendor = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_sql, True)
            ' After a discount is applied, the row's hdnAmountDueUpdated holds the recalculated
            ' figure, and it is copied back into the cell. On a first open, the cell text is
            ' cached into the hidden field instead.
            If DirectCast(discRow.FindControl("hdnIsAmountDueUpdated"), HiddenField).Value = "True" Then
                discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text = DirectCast(discRow.FindControl("hdnAmountDueUpdated"), HiddenField).Value
            Else
                DirectCast(discRow.FindControl("hdnAmountDueUpdated"), HiddenField).Value = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text
            End If
            lblVendor.Text = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Vendor")).Text & ""
            lblBillNo.Text = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Bill Number")).Text & ""
            lblAmtDue.Text = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text & ""
            ' Today's date is only a default. It is replaced by the stored TransactionDate when a
            ' discount record exists.
            lblDDate.Text = Now.Date
            lblOriginalAmt.Text = discRow.Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Bill Amount")).Text & ""
            lblAmtToPay.Visible = False
            lblAmtToPay.Style.Add("display", "none")

            If ldt_Vendor.Rows.Count > 0 Then
                ' Looks up the detail's own ID by matching the DebitAccountID just read, and keeps
                ' it in hdnDiscountTransactionDetailID.
                ls_sql = "Select [APTransDetailID] From [APTransactionDetails] Where CreditAccountID Is NUll AND DebitAccountID= '" & ldt_Vendor.Rows(0).Item("DebitAccountID") & "' AND VendorBillID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_sql = ls_sql & "{guid {" & lstr_DiscountVendorBillID & "}}"
                Else
                    ls_sql = ls_sql & "'{" & lstr_DiscountVendorBillID & "}'"
                End If
                ls_sql = ls_sql & " AND ApTransactionID = "
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_sql = ls_sql & "{guid {" & lstr_DiscountApTransID & "}}"
                Else
                    ls_sql = ls_sql & "'{" & lstr_DiscountApTransID & "}'"
                End If
                ls_sql = ls_sql & "  AND TransactionType=" & 11 & ";"

                hdnDiscountTransactionDetailID.Value = gf_ExecuteQueryScalar(ls_sql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                lblDDate.Text = ldt_Vendor.Rows(0).Item("TransactionDate") & ""
                ' On the first open the stored DebitAmount is cached in the row's
                ' hdnPrevDiscountAmt. Later opens reuse the cached value, which reflects any
                ' discount applied earlier on this page.
                If DirectCast(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value = "" Then
                    DirectCast(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value = ldt_Vendor.Rows(0).Item("DebitAmount") & ""
                    txtDiscountAmt.Text = ldt_Vendor.Rows(0).Item("DebitAmount") & ""
                Else
                    txtDiscountAmt.Text = DirectCast(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
                End If

                Dim ls_DiscountCreditAcct As String
                Dim ls_CreditSql As String
                ' The credit side of the same discount is the type-11 detail that has a
                ' CreditAccountID. That account is passed to gf_HandleMissingComboItem with
                ' ddDiscountAcct.
                ls_CreditSql = "SELECT CreditAccountID FROM APTransactionDetails WHERE APTransactionID="
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_CreditSql = ls_CreditSql & "{guid {" & lstr_DiscountApTransID & "}}"
                Else
                    ls_CreditSql = ls_CreditSql & "'{" & lstr_DiscountApTransID & "}'"
                End If
                ' The VendorBillID literal here comes from gf_GetBackendCompatibleGuidString
                ' rather than from the inline provider branch.
                ls_CreditSql = ls_CreditSql & " AND VendorBillID=" & gf_GetBackendCompatibleGuidString(lstr_DiscountVendorBillID)
                ls_CreditSql = ls_CreditSql & " AND TransactionType=" & 11
                ls_CreditSql = ls_CreditSql & "  AND CreditAccountID IS NOT NULL;"
                ls_DiscountCreditAcct = gf_ExecuteQueryScalar(ls_CreditSql, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                gf_HandleMissingComboItem(ddDiscountAcct, ls_DiscountCreditAcct, False, True)
            End If
            ' Whatever the branch above set, the dialog's discount ends up as the row's
            ' hdnPrevDiscountAmt. A bill with no stored discount and no cached value therefore
            ' shows an empty discount.
            lblDiscount.Text = DirectCast(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
            hdnPrevDiscountAmt.Value = DirectCast(discRow.FindControl("hdnPrevDiscountAmt"), HiddenField).Value
            txtDiscountAmt.Text = lblDiscount.Text
            ' The dialog-open flag is set, and the updated-amount flag is reset for this new
            ' dialog session.
            hdnOpenDiscountDialog.Value = "True"

            hdnIsDiscountAmountUpdated.Value = "False"
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    Private Sub gridPaidBills_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridPaidBills.RowDataBound

        Select Case e.Row.RowType

            Case DataControlRowType.Header

            Case DataControlRowType.DataRow

                ' The row's discount button is disabled when either the session flag or security
                ' setting 58's AllowDiscounts option is False.
                If Session("AllowDiscount_CreditCard") = False OrElse gf_GetSingleSecuritySetting(58, SecOptApPayBills.AllowDiscounts) = False Then
                    CType(e.Row.FindControl("imgDiscount"), ImageButton).Enabled = False
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Binds the discount-account dropdown to accounts whose type is not 0, 1, 2, 10 or 12, each
    ''' shown as "AccountName | AccountTypeName".
    ''' </summary>
    Private Sub fp_FillPayVBCombo()
        Try
            Dim ldt_Account As New DataTable
            Dim ls_sql As String

            ls_sql = "SELECT AccountID, "
            ' JET concatenates strings with &, while the other provider uses +.
            If Session("gs_DataProvider").ToUpper = "JET" Then ' JET syntax
                ls_sql = ls_sql & "AccountName & ' | ' & AccountTypeName AS [AccountName] "
            Else
                ls_sql = ls_sql & "AccountName + ' | ' + AccountTypeName AS [AccountName] "
            End If
            ls_sql = ls_sql & "FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID"
            ls_sql = ls_sql & " WHERE AccountList.AccountTypeID NOT IN (0,1,2,10,12) ORDER BY "
            ' In JET a true comparison is -1, so ascending order on AccountTypeID=8 puts type-8
            ' accounts first. The CASE expression gives the same order elsewhere. Nothing orders
            ' the rest.
            If Session("gs_DataProvider").ToUpper = "JET" Then
                ls_sql = ls_sql & "AccountList.AccountTypeID=8"
            Else
                ls_sql = ls_sql & "CASE AccountList.AccountTypeID WHEN 8 THEN 1 Else 2 END"
            End If
            ldt_Account = Nothing
            ldt_Account = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_sql, True)

            ddDiscountAcct.DataSource = ldt_Account
            ddDiscountAcct.DataValueField = "AccountID"
            ddDiscountAcct.DataTextField = "AccountName"
            ddDiscountAcct.DataBind()

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Called after fp_FillPayVBCombo in fp_FillDiscountDetailsPerRow, so index 0 refers to the
    ''' first bound account.
    ''' </summary>
    Private Sub fp_ClearDiscountDetails()
        lblVendor.Text = ""
        lblBillNo.Text = ""
        lblAmtDue.Text = ""
        lblDDate.Text = ""
        lblDiscount.Text = ""
        lblOriginalAmt.Text = ""
        lblAmtToPay.Text = ""
        txtDiscountAmt.Text = ""
        ddDiscountAcct.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Called with empty arguments, so the update falls back to the bill ID that
    ''' fp_FillDiscountDetailsPerRow stored. The dialog's hidden state is then cleared.
    ''' </summary>
    Private Sub lnkDOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDOK.Click

        fp_UpateDiscountTransaction("", "")

        hdnDiscountVendorBillID.Value = ""
        hdnIsDiscountAmountUpdated.Value = "False"
        hdnDiscountAPTransactionID.Value = ""
        EnableTextBoxInGridPaid()
    End Sub

    ''' <summary>
    ''' Records the dialog's discount for one bill and recalculates that bill's grid row. It stops
    ''' early unless both hdnDiscountAmt and hdnDiscountAcct are non-empty, leaving
    ''' ViewState("ApplyDiscountWC") False. The discount table persists in
    ''' ViewState("DiscountTableWC") across postbacks. Errors are logged only.
    ''' </summary>
    Private Sub fp_UpateDiscountTransaction(Optional ByVal discountVendorBillID As String = "", Optional ByVal discountApTransID As String = "")
        Try
            Dim ApDiscount As mdlAP.APDiscount
            Dim lsngCount As Int16
            Dim lstr_VendorBillID As String
            Dim lstr_Amt As String
            Dim ltxt_PayAmount As TextBox
            Dim ldbl_PrevDiscountAmt As Double
            Dim ldbl_NewAmountDue As Double

            If discountVendorBillID = "" Then
                discountVendorBillID = hdnDiscountVendorBillID.Value
            End If

            Me.ViewState("ApplyDiscountWC") = False
            If hdnDiscountAmt.Value = String.Empty OrElse hdnDiscountAcct.Value = "" Then
                Exit Sub
            Else
                ApDiscount = New mdlAP.APDiscount
                ApDiscount.VendorBillID = discountVendorBillID
                ApDiscount.DiscountAmt = gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)
                ApDiscount.DiscountAccount = hdnDiscountAcct.Value

                Me.ViewState("ApplyDiscountWC") = True

                ' Gives dt_Discount its column structure before any rows are loaded into it.
                If dt_Discount Is Nothing Then
                    ApDiscount.DiscountTableStructure()
                    dt_Discount = CType(ApDiscount.GetDiscountTable, DataTable)
                End If

                ' A table saved by an earlier postback wins. Otherwise the stored discounts for
                ' the current transaction are loaded from the database.
                If Me.ViewState("DiscountTableWC") IsNot Nothing Then
                    dt_Discount = DirectCast(Me.ViewState("DiscountTableWC"), DataTable)
                    ApDiscount.DiscountTable = dt_Discount
                Else
                    fp_FillDiscountTable(False, Me.hdnAPTransID.Value, False)
                End If


                ' A missing VendorBillID adds a discount entry and an existing one edits it, so
                ' each bill keeps a single entry.
                If dt_Discount.Select("VendorBillID='" & discountVendorBillID & "'").Length = 0 Then
                    ApDiscount.AddNewDiscountEntry()
                Else
                    ApDiscount.EditDiscountEntry()
                End If
                Me.ViewState("DiscountTableWC") = dt_Discount

                ' Every grid row whose VendorBillID cell matches is updated, because the loop does
                ' not exit on the first match.
                For lsngCount = 0 To gridPaidBills.Rows.Count - 1
                    lstr_VendorBillID = gridPaidBills.Rows(lsngCount).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "VendorBillID")).Text

                    If lstr_VendorBillID = discountVendorBillID Then
                        lstr_Amt = gf_ConvertUSNumToGlobalDecimal(gridPaidBills.Rows(lsngCount).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text)
                        ltxt_PayAmount = CType(gridPaidBills.Rows(lsngCount).FindControl("txtPayAmtGrid"), TextBox)

                        ldbl_PrevDiscountAmt = 0
                        If CType(gridPaidBills.Rows(lsngCount).FindControl("hdnPrevDiscountAmt"), HiddenField).Value <> "" Then
                            ldbl_PrevDiscountAmt = gf_ConvertUSNumToGlobalDecimal(CType(gridPaidBills.Rows(lsngCount).FindControl("hdnPrevDiscountAmt"), HiddenField).Value)
                        End If
                        ' Keeps the amount due from before this change.
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnPrevAmountDue"), HiddenField).Value = gridPaidBills.Rows(lsngCount).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text

                        ldbl_NewAmountDue = 0
                        ' The previous discount is added back before the new one is subtracted, so
                        ' reapplying does not compound. For example, Amount Due 100 with a
                        ' previous discount of 10 and a new discount of 15 gives 100 + (10 − 15) =
                        ' 95.
                        ldbl_NewAmountDue = CType(lstr_Amt, Double) + (ldbl_PrevDiscountAmt - gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value))
                        gridPaidBills.Rows(lsngCount).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text = gf_ConvertUSNumToGlobalDecimal(ldbl_NewAmountDue)
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnAmountDueUpdated"), HiddenField).Value = gridPaidBills.Rows(lsngCount).Cells(mdlWebUI.gp_GetCellIndex(gridPaidBills, "Amount Due")).Text

                        ' This flag makes fp_FillDiscountDetailsPerRow restore the updated amount
                        ' into the cell on the next open.
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnIsAmountDueUpdated"), HiddenField).Value = "True"
                        ltxt_PayAmount.Enabled = True
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnDiscountAmt"), HiddenField).Value = hdnDiscountAmt.Value

                        lblAmtDue.Text = CType(gridPaidBills.Rows(lsngCount).FindControl("hdnAmountDueUpdated"), HiddenField).Value
                        ' The new discount becomes the row's previous discount for the next
                        ' recalculation. The row's hdnDiscountAmt is then emptied.
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnPrevDiscountAmt"), HiddenField).Value = CType(gridPaidBills.Rows(lsngCount).FindControl("hdnDiscountAmt"), HiddenField).Value
                        lblDiscount.Text = CType(gridPaidBills.Rows(lsngCount).FindControl("hdnDiscountAmt"), HiddenField).Value
                        txtDiscountAmt.Text = lblDiscount.Text
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnDiscountAmt"), HiddenField).Value = ""
                        CType(gridPaidBills.Rows(lsngCount).FindControl("hdnDiscountAmt"), HiddenField).Value = ""
                    End If
                Next
            End If


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Enables the pay-amount box on checked rows only. Unchecked rows keep whatever state they
    ''' had.
    ''' </summary>
    Private Sub EnableTextBoxInGridPaid()
        Dim lsngCount As Integer
        Dim ltxtPayAmntGrid As TextBox

        For lsngCount = 0 To gridPaidBills.Rows.Count - 1
            If (DirectCast(gridPaidBills.Rows(lsngCount).FindControl("chkSelPaidBill"), CheckBox).Checked) Then
                ltxtPayAmntGrid = CType(gridPaidBills.Rows(lsngCount).FindControl("txtPayAmtGrid"), TextBox)
                ltxtPayAmntGrid.Enabled = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the stored debit-side discount details into ds_DiscountAPTD and keeps a command-built
    ''' adapter in da_DiscountAPTD. Unless FromSave is True, it also appends one dt_Discount row per
    ''' loaded detail, holding the bill, the amount and the credit account.
    ''' </summary>
    Private Sub fp_FillDiscountTable(Optional ByVal lb_SchemaOnly As Boolean = False, _
                                     Optional ByVal APTransactionID As String = "", _
                                     Optional ByVal FromSave As Boolean = False)
        Dim ls_sql As String
        Dim objDiscountApTransCommand As System.Data.OleDb.OleDbCommandBuilder
        Dim dtrDiscount As DataRow
        Dim ln_Count As Int32

        ls_sql = "SELECT APTransactionDetails.*"
        ls_sql = ls_sql & " FROM (APTransactionTable INNER JOIN CheckDetails ON APTransactionTable.CheckID = CheckDetails.CheckID) INNER JOIN APTransactionDetails ON APTransactionTable.APTransactionID = APTransactionDetails.APTransactionID "
        ' WHERE 1=2 returns only the schema. WHERE 1=1 lets every later condition be appended with
        ' AND.
        If lb_SchemaOnly Then
            ls_sql = ls_sql & " WHERE 1=2 "
        Else
            ls_sql = ls_sql & " WHERE 1=1 "
            If APTransactionID <> "" Then
                ls_sql = ls_sql & " AND APTransactionTable.APTransactionID = "
                ' This test checks for "SQL", while the other queries check for "JET". Any other
                ' provider value gets the JET literal here.
                If Session("gs_DataProvider") = "SQL" Then
                    ls_sql = ls_sql & "'" & fp_SqlGuid(APTransactionID) & "'"
                Else
                    ls_sql = ls_sql & "{guid {" & fp_SqlGuid(APTransactionID) & "}}"
                End If
            End If
        End If
        ls_sql = ls_sql & " AND APTransactionDetails.TransactionType =" & 11
        ls_sql = ls_sql & " AND APTransactionDetails.DebitAccountID IS NOT NULL;"

        da_DiscountAPTD = New System.Data.OleDb.OleDbDataAdapter(ls_sql, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        objDiscountApTransCommand = New System.Data.OleDb.OleDbCommandBuilder(da_DiscountAPTD)
        ' The command builder generates update commands for da_DiscountAPTD. OverwriteChanges
        ' makes them match rows by key only, ignoring concurrent edits.
        objDiscountApTransCommand.ConflictOption = ConflictOption.OverwriteChanges
        ' Old rows are cleared first, so a repeated call replaces the DiscountAPTD contents
        ' instead of duplicating them.
        If ds_DiscountAPTD.Tables("DiscountAPTD") IsNot Nothing Then
            ds_DiscountAPTD.Tables("DiscountAPTD").Rows.Clear()
        End If
        da_DiscountAPTD.Fill(ds_DiscountAPTD, "DiscountAPTD")

        ' A save only needs the refreshed adapter and dataset, not the in-memory discount rows.
        If FromSave = True Then Exit Sub
        For ln_Count = 0 To ds_DiscountAPTD.Tables("DiscountAPTD").Rows.Count - 1
            ' Rows are appended without clearing dt_Discount, which must already have the
            ' VendorBillID, DiscountAmount and AccountID columns.
            dtrDiscount = dt_Discount.NewRow()
            dtrDiscount("VendorBillID") = ds_DiscountAPTD.Tables("DiscountAPTD").Rows(ln_Count).Item("VendorBillID")
            dtrDiscount("DiscountAmount") = ds_DiscountAPTD.Tables("DiscountAPTD").Rows(ln_Count).Item("DebitAmount")

            ls_sql = "SELECT CreditAccountID FROM APTransactionDetails WHERE APTransactionID="
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_sql = ls_sql & "{guid {" & ds_DiscountAPTD.Tables("DiscountAPTD").Rows(ln_Count).Item("APTransactionID").ToString & "}}"
            Else
                ls_sql = ls_sql & "'{" & ds_DiscountAPTD.Tables("DiscountAPTD").Rows(ln_Count).Item("APTransactionID").ToString & "}'"
            End If
            ls_sql = ls_sql & " AND VendorBillID=" & gf_GetBackendCompatibleGuidString(ds_DiscountAPTD.Tables("DiscountAPTD").Rows(ln_Count).Item("VendorBillID").ToString)
            ls_sql = ls_sql & " AND TransactionType=" & 11
            ls_sql = ls_sql & "  AND CreditAccountID IS NOT NULL;"

            ' Appending "" makes the stored AccountID a string.
            dtrDiscount("AccountID") = gf_ExecuteQueryScalar(ls_sql, CType(Session("cnGlobal"), OleDb.OleDbConnection)) & ""

            dt_Discount.Rows.Add(dtrDiscount)
        Next
    End Sub

#End Region
#End Region

End Class
