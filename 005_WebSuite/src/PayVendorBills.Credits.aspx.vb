Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Mail

Partial Public Class PayVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Rebuilds dt_billcredit with the vendor's credits and what is left of each one. It loads the
    ''' credit table and the credit-used rows from APCredit, then subtracts what other bills have
    ''' already used. Credits that this bill holds but has not yet paid are marked as selected. The
    ''' result goes to ViewState and gridCredit, and ApplyCreditDiscount reads dt_billcredit
    ''' straight after calling this method.
    ''' </summary>
    Private Sub fp_fillCredits(Optional ByVal GetNew As Boolean = False)
        Try

            Dim sVendorBillID As String = hdnVendorBillID.Value
            Dim sPayBillTransactionID As String = hdnAPTransactionID.Value
            Dim lblARTransactionID As Label
            Dim dt_billcredit_temp As DataTable = Nothing

            Dim oAPCredit As New APCredit
            Dim amount As String
            Dim agcreditused As String
            Dim vbillid As String

            dt_billcredit = Nothing

            ' When the hidden AP account is blank, the session's "cAPAccount" value is used, so
            ' the credit lookup still has an account.
            If hdnAPAccountID.Value.Trim = "" Then
                hdnAPAccountID.Value = HttpContext.Current.Session("cAPAccount")
            End If

            oAPCredit.VendorID = hdnVendorID.Value
            oAPCredit.APAccountID = hdnAPAccountID.Value
            ' Each credit-used row links a credit (BillCreditTransactionID) to a bill
            ' (VendorBillID). A null PayBillTransactionID marks a usage whose payment has not been
            ' saved yet.
            dt_billcredit_temp = oAPCredit.GetPreviousCredits()

            dt_billcredit = oAPCredit.GetBillCreditTable(False)
            ' Zero-amount credits are dropped. Select is checked first because CopyToDataTable
            ' throws when it gets no rows. If every row is zero, the table is reloaded with
            ' GetBillCreditTable(True) instead. An empty table is kept as it is.
            If dt_billcredit.Rows.Count > 0 Then
                Dim rows() As DataRow
                rows = dt_billcredit.Select("Amount <> 0")
                If rows.Length > 0 Then
                    dt_billcredit = dt_billcredit.Select("Amount <> 0").CopyToDataTable()
                Else
                    dt_billcredit = oAPCredit.GetBillCreditTable(True)
                End If
            End If


            Dim i As Integer
            For i = 0 To dt_billcredit.Rows.Count - 1
                vbillid = Nothing
                ' Total used of this credit across all bills. Compute returns DBNull when no row
                ' matches; appending "" turns that into "", and Val("") gives 0.
                amount = dt_billcredit_temp.Compute("SUM(Amount)", "BillCreditTransactionID='" & dt_billcredit.Rows(i)("APTransactionID").ToString & "'") & ""

                ' vbillid is set only when the credit has at least one unpaid usage. It takes the
                ' VendorBillID of the first row for this credit.
                If dt_billcredit_temp.Select("BillCreditTransactionID='" & dt_billcredit.Rows(i)("APTransactionID").ToString & "' AND PayBillTransactionID is Null").Length > 0 Then
                    vbillid = dt_billcredit_temp.Select("BillCreditTransactionID='" & dt_billcredit.Rows(i)("APTransactionID").ToString & "'")(0)("VendorBillID").ToString
                End If

                ' Amount of this credit held by the current bill in usages that are not yet paid.
                ' It becomes the preset AmounttoUse.
                agcreditused = dt_billcredit_temp.Compute("SUM(Amount)", "BillCreditTransactionID='" & dt_billcredit.Rows(i)("APTransactionID").ToString & "' AND VendorBillID='" & sVendorBillID & "' AND PayBillTransactionID is Null") & ""
                dt_billcredit.Rows(i)("AmounttoUse") = Val(agcreditused)

                ' Example: credit Amount 100, 60 used in total, 25 of it held by this bill.
                ' Selected case: Amount 100-60+25=65, AmounttoUse 25, CreditBalance 40. Other
                ' case: Amount 40 and CreditBalance 40.
                If sVendorBillID = vbillid Then
                    dt_billcredit.Rows(i)("SEL") = 1
                    dt_billcredit.Rows(i)("Amount") = dt_billcredit.Rows(i)("Amount") - Val(amount) + Val(agcreditused)
                    dt_billcredit.Rows(i)("CreditBalance") = dt_billcredit.Rows(i)("Amount") - dt_billcredit.Rows(i)("AmounttoUse")
                Else
                    dt_billcredit.Rows(i)("Amount") = dt_billcredit.Rows(i)("Amount") - Val(amount)
                    dt_billcredit.Rows(i)("CreditBalance") = dt_billcredit.Rows(i)("Amount")
                End If

            Next

            ' ViewState keeps the table across postbacks. The memo fields are re-enabled after
            ' binding because binding rebuilds the grid.
            Me.ViewState("dt_billcredit") = dt_billcredit
            gridCredit.DataSource = dt_billcredit
            gridCredit.DataBind()
            fp_EnableMemoForCheckedBills()
        Catch ex As Exception
            ' Errors are only logged. The grid then keeps whatever it was last bound to.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads every APCreditUsed row for the vendor into dt_VendorCredit through the session
    ''' connection. The command builder lets da_VedorCredit write changes back later.
    ''' OverwriteChanges makes its generated updates and deletes match on the key only, not on all
    ''' the original values.
    ''' </summary>
    Private Sub fp_GetPreviousCreditsUsed()

        Try

            Dim sQuery As String

            sQuery = "SELECT * FROM APCreditUsed WHERE VendorID=?"

            da_VedorCredit = New OleDb.OleDbDataAdapter(sQuery, CType(Session("cnGlobal"), OleDbConnection))
            da_VedorCredit.SelectCommand.Parameters.AddWithValue("VendorID", hdnVendorID.Value)
            Dim cb As New OleDbCommandBuilder(da_VedorCredit)
            cb.ConflictOption = ConflictOption.OverwriteChanges
            ' Cleared first so rows from an earlier load do not stay next to the new ones.
            dt_VendorCredit.Clear()
            da_VedorCredit.Fill(dt_VendorCredit)


        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try


    End Sub
    ''' <summary>
    ''' Handles a postback for the bill in hdnVendorBillID in three steps. First a pending discount
    ''' from hidden fields is checked and saved. Then either the selected credits are written to
    ''' APCreditUsed, or, if no credit or discount was applied, that bill's unpaid credit usages are
    ''' deleted. Both credit paths recompute the bill's grid row.
    ''' </summary>
    Private Sub ApplyCreditDiscount()

        Dim lclass_APDiscount As APDiscount
        Dim i As Short
        Dim lstr_BillId As String
        Dim l_dblDiscAmt As Double
        Dim l_dblDiscount As Double
        Dim lblPayBillTrans As Label
        Dim lblDiscount As Label
        Dim lblAmtDue As Label
        Dim txtPayAmt As TextBox
        Dim dbl_amount As Double
        Dim class_Credit As APCredit
        Dim aRows() As DataRow
        Dim dc2 As DataColumn
        Dim dc As DataColumn
        Dim dt As DataTable
        Dim arr_AppliedCredits As String() = New String() {}
        Dim item_AppliedCredits As String()
        Dim ldr_Applied As DataRow
        Dim strCriteria As String
        Dim lint_i As Short
        Dim aRows_BillCredit As DataRow()
        Dim lint_k As Short
        Dim lint_j As Short
        Dim lint_InnerLoop As Integer
        Dim aRowsCreditUsed() As DataRow
        Dim lint_CreditUsedLoop As Short
        Dim sVendorbillid As String
        Dim sVendorID As String
        Dim lblCredit As Label
        Dim lblAmountDue As Label
        Dim lblDiscount_Use As Label
        Dim db_amountdue As Decimal
        Dim db_discount As Decimal
        Dim db_credit As Decimal
        Dim db_CreditBalance As Decimal
        Dim hdn_CreditBalance As String
        Dim txtPayAmount As TextBox
        Dim lstr_updateBill As String
        Dim lint_l As Short
        Dim Sql As String
        Dim lblVendorBillId As String
        Dim lblVendorId As String
        Dim lblCredit_Apply As Label
        Dim lblAmountDue_Apply As Label
        Dim lblDiscount_Aply As Label
        Dim db_amountdue_Apply As Decimal
        Dim db_discount_Apply As Decimal
        Dim db_credit_Apply As Decimal
        Dim db_CreditBalance_Apply As Decimal
        Dim hdn_CreditBalance_Apply As String
        Dim txtPayAmount_Apply As TextBox

        Try
            ' Reset on every call and set True only when a discount is applied. The credit-removal
            ' branch below reads it so that a discount postback does not wipe the bill's credits.
            Me.ViewState("ApplyDiscount") = False
            If Me.ViewState("DiscountTable") IsNot Nothing Then
                ldt_Discount = CType(Me.ViewState("DiscountTable"), DataTable)
            End If

            ' The discount path runs only with a non-blank, non-"0" amount and a chosen account.
            If hdnDiscountAmt.Value <> String.Empty AndAlso hdnDiscountAmt.Value <> "0" AndAlso hdnDiscountAcct.Value <> "" Then
                lclass_APDiscount = New APDiscount

                lclass_APDiscount.VendorBillID = hdnVendorBillID.Value
                lclass_APDiscount.DiscountAmt = gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)
                lclass_APDiscount.DiscountAccount = hdnDiscountAcct.Value
                Me.ViewState("ApplyDiscount") = True
                lclass_APDiscount.DiscountTable = ldt_Discount

                ' On the first discount of the page's life there is no saved table, so an empty
                ' one with the right structure is built.
                If ldt_Discount Is Nothing Then
                    lclass_APDiscount.DiscountTableStructure()
                    ldt_Discount = lclass_APDiscount.GetDiscountTable()
                End If

                For i = 0 To gridPayBills.Items.Count - 1
                    lstr_BillId = gridPayBills.Items(i).Cells(gp_GetCellIndex(gridPayBills, "VendorBillID")).Text

                    If lstr_BillId = hdnVendorBillID.Value Then
                        lblPayBillTrans = gridPayBills.Items(i).FindControl("lblCredits")
                        lblDiscount = gridPayBills.Items(i).FindControl("lblDiscount")
                        lblAmtDue = gridPayBills.Items(i).FindControl("lblAmountDue")
                        txtPayAmt = gridPayBills.Items(i).FindControl("txtPayAmtGrid")
                        ' The largest discount allowed is amount due minus credits already
                        ' applied. Example: due 500, credits 120, limit 380. A discount of 400 is
                        ' refused, the hidden fields are cleared and the method ends before any
                        ' entry is saved.
                        l_dblDiscAmt = gf_ConvertUSNumToGlobalDecimal(lblAmtDue.Text) - gf_ConvertUSNumToGlobalDecimal(lblPayBillTrans.Text)

                        If CDbl(gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)) > l_dblDiscAmt Then
                            hdnDiscountAmt.Value = ""
                            hdnDiscountAcct.Value = ""
                            Alert.Show("The discount amount cannot be more than the Amount Due", "alert", False, "MID", "Information")
                            Exit Sub
                        End If
                        lblDiscount.Text = gf_ConvertUSNumToGlobalDecimal(hdnDiscountAmt.Value)

                        ' Pay amount is due minus discount minus credits. Example: 500-50-120=330.
                        l_dblDiscount = gf_ConvertUSNumToGlobalDecimal(lblAmtDue.Text) - gf_ConvertUSNumToGlobalDecimal(lblDiscount.Text) - gf_ConvertUSNumToGlobalDecimal(lblPayBillTrans.Text)

                        txtPayAmt.Text = gf_ConvertUSNumToGlobalDecimal(l_dblDiscount)
                        txtPayAmt.Enabled = True

                    End If
                Next

                ' The discount table keeps one entry per VendorBillID, so an entry is edited when
                ' present and added otherwise.
                If ldt_Discount.Select("VendorBillID='" & hdnVendorBillID.Value & "'").Length = 0 Then
                    lclass_APDiscount.AddNewDiscountEntry()
                Else
                    lclass_APDiscount.EditDiscountEntry()
                End If

                ' Saved so the next call reloads it at the top of this method.
                Me.ViewState("DiscountTable") = lclass_APDiscount.DiscountTable

                hdnDiscountAmt.Value = String.Empty
                hdnDiscountAcct.Value = String.Empty
            End If

            ' The client sets hdnApplyCredit after credits are picked. Text that CBool cannot
            ' parse throws, and the catch below logs it.
            If hdnApplyCredit.Value <> String.Empty AndAlso CBool(hdnApplyCredit.Value) Then

                'Credit have been applied

                fp_fillCredits()


                ' Selected credits arrive as entries separated by Chr(254), each written as
                ' "APTransactionID|amount". Example: two entries give two rows in dt.
                If hdnSelectedCreditAPTransIDs.Value <> "" Then
                    arr_AppliedCredits = hdnSelectedCreditAPTransIDs.Value.Split(Chr(254))
                    hdnSelectedCreditAPTransIDs.Value = ""
                End If

                ' dt collects the selected credits as ID/amount pairs, parsed from the hidden
                ' field.
                dt = New DataTable
                dc2 = New DataColumn
                dc2.ColumnName = "APTransactionID"
                Type.GetType("System.String")

                dt.Columns.Add(dc2)

                dc = New DataColumn
                dc.ColumnName = "ApplyCreditAmount"
                Type.GetType("System.Decimal")

                dt.Columns.Add(dc)

                ' Empty entries, such as one after a trailing separator, are skipped.
                For lint_i = 0 To arr_AppliedCredits.Length - 1
                    If arr_AppliedCredits(lint_i) <> "" Then
                        item_AppliedCredits = arr_AppliedCredits(lint_i).Split("|"c)
                        ldr_Applied = dt.NewRow()
                        ldr_Applied(0) = item_AppliedCredits(0)
                        ldr_Applied(1) = CDbl(gf_ConvertUSNumToGlobalDecimal(item_AppliedCredits(1)))
                        dt.Rows.Add(ldr_Applied)
                    End If
                Next


                ' Refilled so the selection is laid over fresh balances, not over values changed
                ' earlier in this postback.
                fp_fillCredits(True)

                ' Each selected credit is marked and gets its chosen amount. Example: Amount 65
                ' with 25 applied leaves CreditBalance 40. IDs not found in dt_billcredit are
                ' ignored.
                For lint_i = 0 To dt.Rows.Count - 1
                    aRows_BillCredit = dt_billcredit.Select("APTransactionID='" & dt.Rows(lint_i)("APTransactionID").ToString & "'")
                    If aRows_BillCredit.Length > 0 Then
                        aRows_BillCredit(0)("SEL") = "1"
                        aRows_BillCredit(0)("AmounttoUse") = CDbl(dt.Rows(lint_i)("ApplyCreditAmount"))
                        aRows_BillCredit(0)("CreditBalance") = CDec(CDbl(aRows_BillCredit(0)("Amount")) - CDbl(dt.Rows(lint_i)("ApplyCreditAmount")))
                    End If
                Next


                ' Builds a filter such as "APTransactionID <> 'A' AND APTransactionID <> 'B'" to
                ' reset every credit that was not selected. With no selection the filter is "",
                ' Select("") returns all rows, and every credit is cleared.
                strCriteria = ""
                For lint_j = 0 To dt.Rows.Count - 1
                    If strCriteria <> "" Then strCriteria &= " AND "
                    strCriteria &= "APTransactionID <> '" & dt.Rows(lint_j)("APTransactionID").ToString & "' "
                Next

                aRows_BillCredit = dt_billcredit.Select(strCriteria)
                For lint_k = 0 To aRows_BillCredit.Count - 1
                    aRows_BillCredit(lint_k)("SEL") = "0"
                    aRows_BillCredit(lint_k)("AmounttoUse") = 0
                    aRows_BillCredit(lint_k)("CreditBalance") = CDec(aRows_BillCredit(lint_k)("Amount"))
                Next

                class_Credit = New APCredit
                class_Credit.VendorID = hdnVendorID.Value

                ' Current usage rows decide below whether each credit needs an update or an
                ' insert.
                dt_VendorCredit = class_Credit.GetPreviousCredits()


                ' A credit that already has an unpaid usage for this bill is updated, even when
                ' its amount is now 0. Otherwise a usage is inserted, dated from txtPaymentDate,
                ' only when the amount is non-zero.
                For lint_InnerLoop = 0 To dt_billcredit.Rows.Count - 1
                    class_Credit.VendorBillID = hdnVendorBillID.Value
                    class_Credit.Amount = CDbl(dt_billcredit.Rows(lint_InnerLoop)("AmounttoUse"))
                    class_Credit.APTransactionID = dt_billcredit.Rows(lint_InnerLoop)("APTransactionID").ToString
                    aRowsCreditUsed = dt_VendorCredit.Select("BillCreditTransactionID='" & dt_billcredit.Rows(lint_InnerLoop)("APTransactionID").ToString & "' AND VendorBillID='" & hdnVendorBillID.Value & "' AND PayBillTransactionID IS NULL")
                    If aRowsCreditUsed.Length > 0 Then
                        class_Credit.UpdateCreditUsedEntry()
                    ElseIf dt_billcredit.Rows(lint_InnerLoop)("AmounttoUse") <> 0 Then
                        class_Credit.TransactionDate = txtPaymentDate.Text
                        class_Credit.InsertCreditUsedEntry()
                    End If
                Next

                Me.ViewState("dt_billcredit") = dt_billcredit
                ' Reloaded after the writes so the grid's credit total reflects them.
                dt_VendorCredit = class_Credit.GetPreviousCredits()
                dt_Credits = dt_VendorCredit

                ' Only the grid row of the current bill is recalculated. Its credits label is set
                ' to the unpaid usage total for that vendor and bill. If there is no such usage,
                ' the label keeps its previous text.
                For lint_l = 0 To gridPayBills.Items.Count - 1
                    sVendorbillid = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "VendorBillID")).Text
                    sVendorID = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "Vendor ID")).Text
                    If sVendorbillid = hdnVendorBillID.Value Then


                        lblDiscount_Use = gridPayBills.Items(lint_l).FindControl("lblDiscount")
                        lblCredit_Apply = gridPayBills.Items(lint_l).FindControl("lblCredits")
                        lblAmountDue_Apply = gridPayBills.Items(lint_l).FindControl("lblAmountDue")
                        txtPayAmount_Apply = gridPayBills.Items(lint_l).FindControl("txtPayAmtGrid")
                        hdn_CreditBalance_Apply = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "CreditAvailable")).Text

                        If dt_Credits IsNot Nothing Then
                            If dt_Credits.Select("VendorID='" & sVendorID & "' AND VendorBillID='" & sVendorbillid & "' AND PayBillTransactionID IS NULL").Length > 0 Then
                                lblCredit_Apply.Text = dt_Credits.Compute("SUM(Amount)", "VendorID='" & sVendorID & "' AND VendorBillID='" & sVendorbillid & "' AND PayBillTransactionID IS NULL")
                            End If
                        End If

                        ' Blank cells count as 0 in each of these amounts.
                        If lblAmountDue_Apply.Text = "" Then
                            db_amountdue_Apply = 0
                        Else
                            db_amountdue_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblAmountDue_Apply.Text)))
                        End If

                        If lblDiscount_Use.Text = "" Then
                            db_discount_Apply = 0
                        Else
                            db_discount_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblDiscount_Use.Text)))
                        End If

                        If lblCredit_Apply.Text = "" Then
                            db_credit_Apply = 0
                        Else
                            db_credit_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblCredit_Apply.Text)))
                        End If
                        If hdn_CreditBalance_Apply = "" Then
                            db_CreditBalance_Apply = 0
                        Else
                            db_CreditBalance_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(hdn_CreditBalance_Apply)))
                        End If

                        ' Example: due 500, discount 50, credit 25 give pay 425. A CreditAvailable
                        ' of 200 becomes 175.
                        txtPayAmount_Apply.Text = db_amountdue_Apply - db_discount_Apply - db_credit_Apply
                        txtPayAmount_Apply.Text = gf_ConvertUSNumToGlobalDecimal(txtPayAmount_Apply.Text)
                        txtPayAmount_Apply.Enabled = True
                        gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "CreditAvailable")).Text = db_CreditBalance_Apply - db_credit_Apply

                    End If
                Next

                ' Cleared so a later postback does not apply the same credits again.
                hdnApplyCredit.Value = ""
                hdnSelectedCreditAPTransIDs.Value = ""
            ElseIf Not CBool(Me.ViewState("ApplyDiscount")) AndAlso fp_IsCreditExistsForVendorBill() Then

                'Unselected Credits have been removed as a result this have to be deleted from Credit Used Table

                Me.ViewState("dt_billcredit") = Nothing

                ' Reached when neither credits nor a discount were applied this time and the bill
                ' has usage rows. Its unpaid usages are deleted and the cached credit table is
                ' dropped. A bill ID that is not a GUID makes New Guid throw, and the catch logs
                ' it.
                Dim sBillID As String = New Guid(hdnVendorBillID.Value).ToString()
                Dim sSafeVendorID As String = hdnVendorID.Value.Replace("'", "''")

                Sql = "DELETE FROM APCreditUsed WHERE PayBillTransactionID is NULL AND VendorBillID = "

                ' The GUID literal depends on the provider: Jet takes the {guid {...}} form,
                ' others a quoted braced string. Apostrophes in the vendor ID are doubled inside
                ' the quoted value.
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    Sql &= "{guid {" & sBillID & "}}"
                Else
                    Sql &= "'{" & sBillID & "}'"
                End If

                Sql &= " AND VendorID='" & sSafeVendorID & "';"
                gf_ExecuteQuery(Session("cnGlobal"), Sql)

                ' Undoes the credit on the bill's grid row: credits go to 0, pay becomes due minus
                ' discount, and the removed credit goes back to CreditAvailable. Example: due 500,
                ' discount 50, credit 25, available 175 give pay 450 and available 200.
                For lint_l = 0 To gridPayBills.Items.Count - 1
                    lblVendorBillId = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "VendorBillID")).Text
                    lblVendorId = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "Vendor ID")).Text

                    If lblVendorBillId = hdnVendorBillID.Value Then

                        lblDiscount_Use = gridPayBills.Items(lint_l).FindControl("lblDiscount")
                        lblCredit_Apply = gridPayBills.Items(lint_l).FindControl("lblCredits")
                        lblAmountDue_Apply = gridPayBills.Items(lint_l).FindControl("lblAmountDue")
                        txtPayAmount_Apply = gridPayBills.Items(lint_l).FindControl("txtPayAmtGrid")
                        hdn_CreditBalance_Apply = gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "CreditAvailable")).Text

                        If lblAmountDue_Apply.Text = "" Then
                            db_amountdue_Apply = 0
                        Else
                            db_amountdue_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblAmountDue_Apply.Text)))
                        End If

                        If lblDiscount_Use.Text = "" Then
                            db_discount_Apply = 0
                        Else
                            db_discount_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblDiscount_Use.Text)))
                        End If

                        If lblCredit_Apply.Text = "" Then
                            db_credit_Apply = 0
                        Else
                            db_credit_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(lblCredit_Apply.Text)))
                        End If
                        If hdn_CreditBalance_Apply = "" Then
                            db_CreditBalance_Apply = 0
                        Else
                            db_CreditBalance_Apply = CDec(CDbl(gf_ConvertUSNumToGlobalDecimal(hdn_CreditBalance_Apply)))
                        End If

                        lblCredit_Apply.Text = "0"
                        txtPayAmount_Apply.Text = db_amountdue_Apply - db_discount_Apply
                        txtPayAmount_Apply.Text = gf_ConvertUSNumToGlobalDecimal(txtPayAmount_Apply.Text)
                        txtPayAmount_Apply.Enabled = True
                        gridPayBills.Items(lint_l).Cells(gp_GetCellIndex(gridPayBills, "CreditAvailable")).Text = db_CreditBalance_Apply + db_credit_Apply

                    End If

                Next
            End If

            ' Cleared on every path that gets this far, including the discount-only path. An early
            ' Exit Sub or an exception skips it.
            hdnApplyCredit.Value = ""
            hdnSelectedCreditAPTransIDs.Value = ""

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Counts APCreditUsed rows for the current bill and vendor, paid or not. It returns True only
    ''' for a count other than "0" or blank. An exception, such as a bill ID that is not a GUID, is
    ''' logged and gives False.
    ''' </summary>
    Private Function fp_IsCreditExistsForVendorBill() As Boolean
        Try
            Dim ls_Log As String
            Dim lint_TotCreditUsedACct As String
            Dim Sql As String
            Dim sBillID As String = New Guid(hdnVendorBillID.Value).ToString()
            Dim sSafeVendorID As String = hdnVendorID.Value.Replace("'", "''")

            Sql = "Select Count(*) From APCreditUsed "
            Sql &= " WHERE VendorBillID = "

            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                Sql &= "{guid {" & sBillID & "}}"
            Else
                Sql &= "'{" & sBillID & "}'"
            End If

            Sql &= " AND VendorID='" & sSafeVendorID & "';"

            lint_TotCreditUsedACct = gf_ExecuteQueryScalar(Sql, Session("cnGlobal"))

            If lint_TotCreditUsedACct <> "0" AndAlso lint_TotCreditUsedACct <> "" Then
                Return True
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try
        Return False

    End Function

    'Check and Set the amount for Whole payment


    Private Sub fp_CheckMultipleBills()
        ' Copies the pay choices on the visible grid page into the ViewState table
        ' "PayGridBillsTable". If that table is missing, the loop below throws and the error is
        ' only logged.
        Dim lobj_PayGridBillsTable As DataTable
        Dim lobj_row As DataRow
        Dim ii As Integer
        Dim lobj_EditRow As DataRow
        Dim dbRows As Short
        Try

            lobj_PayGridBillsTable = Me.ViewState("PayGridBillsTable")

            ' Every row is reset first, and only checked rows on the current page are set again.
            ' Bills on other grid pages therefore end with Pay 0.
            For Each lobj_row In lobj_PayGridBillsTable.Rows
                lobj_row("Pay") = 0
                lobj_row("Pay Amount") = 0
            Next

            For ii = 0 To gridPayBills.Items.Count - 1
                If CType(gridPayBills.Items(ii).FindControl("chkSelectPayBill"), CheckBox).Checked Then
                    ' Maps a grid item to its table row as rows-per-page times page index plus
                    ' item index. Example: 10 per page, page index 2, item 3 give row 23. This
                    ' relies on the table and the grid being in the same order.
                    dbRows = CType(CInt(ddRows.SelectedItem.Text) * gridPayBills.CurrentPageIndex + ii, Short)
                    lobj_EditRow = lobj_PayGridBillsTable.Rows(dbRows)
                    lobj_EditRow.BeginEdit()
                    lobj_EditRow("Pay") = 1
                    lobj_EditRow("Pay Amount") = CDbl(gf_ConvertUSNumToGlobalDecimal(CType(gridPayBills.Items(ii).FindControl("txtPayAmtGrid"), TextBox).Text))
                    lobj_EditRow("Memo") = CType(gridPayBills.Items(ii).FindControl("txtMemo"), TextBox).Text

                    lobj_EditRow.EndEdit()
                End If

            Next
            ' Written back so the changed table is kept for the next postback.
            Me.ViewState("PayGridBillsTable") = lobj_PayGridBillsTable
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub
End Class
