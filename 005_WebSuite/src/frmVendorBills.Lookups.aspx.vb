Imports WebSuite.mdlWebUI
Imports WebSuite.mdlGProc
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices.Data

Partial Public Class frmVendorBills
    Inherits BasePage

#Region "Private Methods"

    ''' <summary>
    ''' Builds a string of field tokens by concatenation rather than returning a flag. For example,
    ''' a tax-exempt project with bFSExists true and a changed project gives
    ''' "ExemptTaxReimbChrgAmnt". With none of the conditions met, the result is empty.
    ''' </summary>
    Private Function fp_CheckAllowUpdateTheseFileds(ByVal bFSExists As Boolean, ByVal pProjectID As String, ByVal pItemExpACTID As String,
                                                ByVal pgridProjectID As String, ByVal pgridItemExpACTID As String, ByVal pbProjExemptTax As Boolean) As String
        Dim str As String
        str = ""
        If pbProjExemptTax Then
            str = "ExemptTax"
        End If
        ' When bFSExists is true, a change in either the project or the activity/expense adds the
        ' token. For example, pProjectID "P1" against grid "P2" with the same activity appends
        ' "ReimbChrgAmnt".
        If bFSExists And ((pProjectID <> pgridProjectID) Or (pItemExpACTID <> pgridItemExpACTID)) Then
            str += "ReimbChrgAmnt"
        ElseIf bFSExists And ((pItemExpACTID = pgridItemExpACTID And pItemExpACTID = pgridItemExpACTID)) Then
            str += ""
        ElseIf Not bFSExists And (pItemExpACTID <> pgridItemExpACTID) Then
            str += "ReimbChrgAmnt"
        End If
        Return str
    End Function

    ''' <summary>
    ''' Reads one scalar by key and collapses every value other than "0" to -1, which the String
    ''' result carries as "-1". Callers therefore only see "0" or "-1".
    ''' </summary>
    Private Function fp_getReimbStatus(ByVal returnField As String, ByVal tbl As String, ByVal pID As String, ByVal value As String) As String
        Dim pStatus As String
        Try
            Dim strsql As String = ""
            Dim ds As DataSet
            ' Only the key value is quoted, with apostrophes doubled, so O'Neil becomes O''Neil.
            ' returnField, tbl and pID are placed into the text as given, so they must be column
            ' and table names.
            strsql = "Select " & returnField & " from " & tbl & " where " & pID & "='" & Replace(value, "'", "''") & "'"
            pStatus = gf_ExecuteQueryScalar(strsql, Session("cnGlobal"))
            If pStatus <> "0" Then
                pStatus = -1

            End If
            Return pStatus

        Catch exp As Exception
            gp_LogExceptionHandler(exp)
            ' Throw with no argument rethrows the same exception after logging, so the caller
            ' still sees the failure.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Any nonzero NoTax value, such as -1 or 1, counts as exempt. If an exception occurs, it is
    ''' logged and the function reaches its end without a Return, so the caller gets False, the
    ''' Boolean default.
    ''' </summary>
    Public Function ff_IsProjectTaxExempted(ByVal strProjectID As String) As Boolean
        Try
            Dim strsql As String
            strsql = "SELECT NoTax FROM Project WHERE ProjectID='" & strProjectID.Trim.Replace("'", "''") & "';"
            If gf_ExecuteQueryScalar(strsql, Session("cnGlobal")) = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        End Try
    End Function

    ''' <summary>
    ''' Normalises a GUID to the "D" form (hyphens, no braces) for the {guid {...}} literal. Input
    ''' such as "{...}" with braces therefore does not end up double-braced. Unparseable input
    ''' yields Guid.Empty, so the statement text stays well formed.
    ''' </summary>
    Private Function fp_GuidLiteralValue(ByVal pValue As String) As String
        Dim gValue As Guid
        If Guid.TryParse(pValue, gValue) Then
            Return gValue.ToString("D")
        End If
        Return Guid.Empty.ToString("D")
    End Function

    ''' <summary>
    ''' An empty scalar result is returned as 0, which the String return type turns into "0".
    ''' </summary>
    Private Function fp_getExpenseType(ByVal expID As String) As String
        Dim expType As Object
        Dim strsql As String
        strsql = "select expType from expense where ExpID='" & Replace(expID, "'", "''") & "';"
        expType = gf_ExecuteQueryScalar(strsql, Session("cnGlobal"))
        If expType = String.Empty Then
            Return 0
        Else
            Return expType
        End If
    End Function
    ''' <summary>
    ''' Fields whose name contains "Other" are returned raw, even when blank or Nothing. Every other
    ''' field maps a missing or blank result to "0", so callers can treat it as a number. Exceptions
    ''' are logged and not rethrown, so the function then returns Nothing.
    ''' </summary>
    Private Function fp_getELMarkup(ByVal returnField As String, ByVal tbl As String, ByVal pID As String, ByVal value As String) As String

        Dim strRval As String

        Try
            Dim strsql As String = ""
            Dim ds As DataSet
            strsql = "SELECT " & returnField & " FROM " & tbl & " WHERE " & pID & "='" & Replace(value, "'", "''") & "'"

            strRval = gf_ExecuteQueryScalar(strsql, Session("cnGlobal"))
            ' Contains is case-sensitive: "OtherDesc" matches, "otherdesc" does not.
            If returnField.Contains("Other") Then
                Return strRval
            End If
            ' The Nothing check must come before Trim, because calling Trim on Nothing throws.
            If strRval Is Nothing Then
                strRval = 0
            End If

            If strRval.Trim = "" Then
                strRval = 0
            End If

            Return strRval

        Catch exp As Exception
            gp_LogExceptionHandler(exp)
        End Try
    End Function

    ''' <summary>
    ''' Has the same query and result rules as fp_getELMarkup: raw for "Other" fields, "0" for a
    ''' missing or blank value, and Nothing after a logged exception.
    ''' </summary>
    Private Function fp_getOtherFields(ByVal returnField As String, ByVal tbl As String, ByVal pID As String, ByVal value As String) As String

        Dim strRval As String

        Try
            Dim strsql As String = ""
            Dim ds As DataSet
            strsql = "Select " & returnField & " from " & tbl & " where " & pID & "='" & Replace(value, "'", "''") & "'"

            strRval = gf_ExecuteQueryScalar(strsql, Session("cnGlobal"))
            If returnField.Contains("Other") Then
                Return strRval
            End If
            If strRval Is Nothing Then
                strRval = 0
            End If

            If strRval.Trim = "" Then
                strRval = 0
            End If

            Return strRval

        Catch exp As Exception
            gp_LogExceptionHandler(exp)
        End Try
    End Function

#End Region

#Region "SetPreviousMode"
    ''' <summary>
    ''' Switches the page to viewing existing bills. It locks the vendor, sets the toolbar from
    ''' session permissions, clears the controls and refreshes the cached bill numbers. It then
    ''' picks the bill to show: a query-string ID from another screen first, otherwise the grid
    ''' selection or the GUID saved at submit. The pick lists are rebuilt last, after the vendor
    ''' text has been loaded.
    ''' </summary>
    Private Sub fp_SetPreviousMode()

        txtVendorID.Enabled = False
        imgListVendorID.Visible = False
        lnkDelete.Enabled = Session("giVB_AllowDelete")
        lnkSubmit.Enabled = Session("giVB_AllowSubmit")

        lnkCancel.Enabled = False
        lnkNew.Enabled = Session("giVB_AllowAddNew")
        lnkTD.Enabled = Session("giVB_AllowImport")
        lnkMemorize.Visible = True
        lnkMemorize.Enabled = True
        ' Clearing runs before fp_isAddNewMode("D"), which only shows the attach-files link.
        fp_ClearControls()
        fp_isAddNewMode("D")

        Try

            ' Refreshes the bill-number table kept in Session before focus goes to the bill number
            ' box.
            fp_FillVendorBillNoAjaxDT()
            txtBillNo.Focus()

            lnkPrint.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBills.Enabled = Session("giVB_AllowPrint")
            lnkPrintUnPaidVendorBills.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBalDetail.Enabled = Session("giVB_AllowPrint")
            lnkPrintVendorBalSummary.Enabled = Session("giVB_AllowPrint")
            lnkDelete.Enabled = Session("giVB_AllowDelete")
            lnkSubmit.Enabled = Session("giVB_AllowSubmit")

            ' The project-journal link follows the update permission, not the view permission.
            If Session("giVB_AllowUpdate") Then
                lnklistProjJournal.Enabled = True
            Else
                lnklistProjJournal.Enabled = False
            End If


        Catch exp As Exception
            ' A failure in the toolbar setup is logged and loading of the bill continues.
            gp_LogExceptionHandler(exp)
        Finally
        End Try


        ' A pending Session("CurrentVbID") wins over the grid selection. It is cleared once used,
        ' so it applies to one load only.
        If Session("CurrentVbID") = "" Then
            If Not IsNothing(gridPreviousVBs.SelectedItem) Then
                txtBillNo.Text = CType(gridPreviousVBs.SelectedItem.FindControl("LnkBillNumber"), LinkButton).Text
            End If
        Else
            txtBillNo.Text = Session("CurrentVbID")
            Session("CurrentVbID") = ""
        End If

        ' An ID passed from another screen takes precedence over the grid. The SQL provider gets a
        ' braced, quoted string. The other provider gets a {guid {...}} literal built from the
        ' parsed GUID.
        If Request.QueryString("VendorBillIDFrmOtherScreen") <> Nothing Then
            Dim strSQL As String
            strSQL = "SELECT BillNumber FROM VendorBill WHERE VendorBillID= "
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                strSQL = strSQL & "'{" & Replace(Request.QueryString("VendorBillIDFrmOtherScreen"), "'", "''") & "}' "
            Else
                strSQL = strSQL & "{guid {" & fp_GuidLiteralValue(Request.QueryString("VendorBillIDFrmOtherScreen")) & "}} "
            End If
            txtBillNo.Text = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
            ' Records the loaded bill number. txtBillNo_TextChanged compares typed text against
            ' this value.
            ViewState("txtBillNo") = txtBillNo.Text

            fp_fillGridVendorBillItems(Request.QueryString("VendorBillIDFrmOtherScreen"), 0)
            fp_fillAccountsGrid(Request.QueryString("VendorBillIDFrmOtherScreen"))
            HideControls("Hide Edit Panel")
            fp_VisibleItemPanel(False, "ItemsEdit")
            Session("NewMode") = False
            lblTotalVBAmount.Visible = True
            CalcTotalAmount()
            ' Must run before fp_VBDetails, which is handed the ViewState("VendorBillGuidID") this
            ' call stores.
            fp_GetVendorBillIDJetSql(Request.QueryString("VendorBillIDFrmOtherScreen"))
            fp_getVBBalance(Request.QueryString("VendorBillIDFrmOtherScreen"), ViewState("TotalAmount"))
            fp_VBDetails(ViewState("VendorBillGuidID"))
            lnkSave.Enabled = True

        ElseIf Not (IsNothing(gridPreviousVBs.SelectedItem)) OrElse Session("VendorBillGuidIDOnSubmit") <> "" Then
            ViewState("txtBillNo") = txtBillNo.Text

            Dim strSQL As String
            strSQL = ""
            Dim strVBid As String
            If IsNothing(gridPreviousVBs.SelectedItem) Then
                fp_GetVendorBillIDJetSql(Session("VendorBillGuidIDOnSubmit").ToString.Replace("{", "").Replace("}", "").Replace("'", ""))
            Else
                ' Cells(1) of the grid row holds the vendor bill ID used for the lookup.
                fp_GetVendorBillIDJetSql(gridPreviousVBs.SelectedItem.Cells(1).Text)
            End If

            fp_VBDetails(ViewState("VendorBillGuidID"))

            strVBid = ViewState("VendorBillGuidID_AsString")
            fp_fillGridVendorBillItems(strVBid, 0)
            HideControls("Hide Edit Panel")
        End If
        ' Rebuilt after the bill loads, because fp_FillList's project query under project control
        ' uses the vendor text that fp_VBDetails filled in.
        fp_FillList()
        fp_FillActExpItems()

    End Sub
#End Region

#Region "FillVendorBillNoAjaxDT"
    Private Sub fp_FillVendorBillNoAjaxDT()
        Dim strSQL As String = VendorBillNumbersSQL()
        ' The row limit passed here is 1000; the result replaces Session("VendorBillsID") each
        ' time.
        Dim dtVBID As DataTable = gf_GetDataTable((Session("cnGlobal")), strSQL, 1, 10, 1000)

        Session("VendorBillsID") = dtVBID

    End Sub

    ''' <summary>The vendor bill numbers.</summary>
    Friend Shared Function VendorBillNumbersSQL() As String
        Dim strSQL As String
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "SQL" Then
            strSQL = "SELECT " & "BillNumber  as ID"

        Else
            strSQL = "SELECT BillNumber as ID"
        End If

        strSQL += " FROM VendorBill  "
        strSQL += " ORDER BY BillNumber;"
        Return strSQL
    End Function
#End Region

#Region "GetVendorBillIDJetSql"
    ''' <summary>
    ''' Stores the given ID as the current bill. An omitted or empty argument stores the Guid.Empty
    ''' string instead. Both view-state keys end up holding the same value.
    ''' </summary>
    Private Sub fp_GetVendorBillIDJetSql(Optional ByVal pTempVBGuid As String = "")
        Dim gId As Guid
        Dim gIdString As String

        If pTempVBGuid <> "" Then
            ViewState("VendorBillGuidID") = pTempVBGuid
        Else
            ViewState("VendorBillGuidID") = ""
            gId = Guid.Empty
            gIdString = gId.ToString
            If String.IsNullOrEmpty(ViewState("VendorBillGuidID")) Then
                ViewState("VendorBillGuidID") = gIdString
            End If
        End If

        ViewState("VendorBillGuidID_AsString") = ViewState("VendorBillGuidID")

    End Sub
#End Region

#Region "Shift New to Edit Mode"
    ''' <summary>
    ''' Chooses its branch by the link's current text. "View Previous Bills" opens view mode when at
    ''' least one bill exists, and starts a new bill otherwise. Any other text enters new-bill mode.
    ''' </summary>
    Protected Sub LnkBtnViewVB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LnkBtnViewVB.Click

        If LnkBtnViewVB.Text = "View Previous Bills" Then
            Dim Str As String
            Str = gf_ExecuteQueryScalar("select top 1 BillNumber from VendorBill ", Session("cnGlobal"))
            ' Concatenating "" turns Nothing or DBNull into "", so one comparison covers an empty
            ' VendorBill table.
            If Str & "" <> "" Then
                fp_SetPreviousMode()
            Else
                lnkNew_Click(Nothing, Nothing)
            End If
        Else
            ' Attributes persist in view state, so the bill-number lookup script must be removed
            ' explicitly for new-bill entry.
            txtBillNo.Attributes.Remove("onkeyup")
            txtBillNo.Attributes.Remove("autocomplete")
            txtBillNo.Attributes.Remove("onblur")
            txtVendorID.Enabled = True
            imgListVendorID.Visible = True
            fp_isAddNewMode("E")
            fp_ClearControls()
            fp_ClickNew()
            lnkNew.Enabled = Session("giVB_AllowAddNew")
            lnkCancel.Enabled = True
            HideControls("Hide Grid")
            lnkClose.Text = "Close"
            pnlVBItemDetails.Style.Add("display", "none")
            LblDetails.Visible = False
            hrDetails.Style.Add("visibility", "hidden")

        End If

    End Sub
#End Region

#Region "fp_isAddNewMode"
    ''' <summary>
    ''' "E" (entry) sets the link text that LnkBtnViewVB_Click and fp_AllowApprovedEdit test. "D"
    ''' (display) only shows attachments. Any other code changes nothing.
    ''' </summary>
    Private Sub fp_isAddNewMode(ByVal sAction As String)

        Select Case sAction
            Case "E"
                LnkBtnViewVB.Text = "View Previous Bills"
                imgBillNo.Visible = False
                lnkAttachFiles.Visible = False
            Case "D"
                lnkAttachFiles.Visible = True
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' A blank box restores the last loaded number. Text that differs from ViewState("txtBillNo")
    ''' exits without loading, so with "VB100" stored, typing "VB101" reloads nothing here.
    ''' </summary>
    Protected Sub txtBillNo_TextChanged(sender As Object, e As System.EventArgs) Handles txtBillNo.TextChanged
        If txtBillNo.Text.Trim = "" Then
            txtBillNo.Text = ViewState("txtBillNo")
            Exit Sub
        ElseIf txtBillNo.Text.Trim <> ViewState("txtBillNo") Then
            Exit Sub
        End If

        ' Not binds looser than "=", so Not (X = True) = False reduces to X = True. The block runs
        ' when the grid has a selection or FromPayVB is True.
        If Not (gridPreviousVBs.SelectedItem Is Nothing) Or Not (ViewState("FromPayVB") = True) = False Then
            Dim vendorBillID As String = ""
            ' A bill arriving from the pay screen takes precedence over the grid row.
            If ViewState("FromPayVB") = True Then
                vendorBillID = ViewState("PayVB_VendorBillID")
            Else
                vendorBillID = gridPreviousVBs.SelectedItem.Cells(1).Text
            End If
            fp_GetVendorBillIDJetSql(vendorBillID)
            fp_VBDetails(ViewState("VendorBillGuidID"))

            fp_fillGridVendorBillItems(vendorBillID, 0)

            fp_ClearLineItem()
            lnkDelete.Enabled = Session("giVB_AllowDelete")
            lnkSubmit.Enabled = Session("giVB_AllowSubmit")

            HideControls("Hide Edit Panel")

            ' Resets the change-bill-number controls so the reloaded bill opens with its plain
            ' number box.
            txtChangeBillNo.Visible = False
            chkChangeBillNo.Visible = False
            chkChangeBillNo.Checked = False
            txtBillNo.Visible = True
            ViewState("txtBillNo") = txtBillNo.Text
        End If
    End Sub

    ''' <summary>
    ''' Paid amount is computed as AP debits for the bill, excluding transaction types 6, 20 and 35,
    ''' plus credits applied. The two parts are summed in the derived table Q. The balance shown is
    ''' the bill amount minus that paid amount.
    ''' </summary>
    Private Sub fp_getVBBalance(ByVal pVendorBillID As String, ByVal pVBAmount As Double)
        Dim strVBBalance As String
        Dim strSQL As String
        Dim pstrVBID As String

        If Session("gs_DataProvider").ToUpper = "SQL" Then
            pstrVBID = "WHERE VendorBillID='" & Replace(pVendorBillID, "'", "''") & "'"
        Else
            pstrVBID = "WHERE VendorBillID={guid {" & fp_GuidLiteralValue(pVendorBillID) & "}}"
        End If

        strSQL = "SELECT SUM (Amt) " & "FROM ("
        strSQL = strSQL & "SELECT SUM(DebitAmount) " & " AS Amt " & "FROM APTransactionDetails " _
        & pstrVBID & "  AND TransactionType<>" & 6 & " AND TransactionType<>" & 20 _
        & "   AND TransactionType<>" & 35

        ' UNION ALL keeps both rows when they are equal. With plain UNION, debits of 100 and
        ' credits of 100 would collapse to a single 100.
        strSQL = strSQL & " UNION ALL "

        strSQL = strSQL & "SELECT SUM(Amount) AS Amt FROM APCreditUsed " & pstrVBID
        strSQL = strSQL & ") Q"

        strVBBalance = ""

        ' With no payments, both inner sums and the outer sum are NULL, and & "" turns that into
        ' "". The full amount is then shown as the balance.
        strVBBalance = gf_ExecuteQueryScalar(strSQL, Session("CnGlobal")) & ""

        If strVBBalance <> "" Then
            ' For example, amount 500 with 300 debits and 200 credits gives 0 and shows "Paid".
            ' Amount 500 with 150 paid shows 350, formatted to the session's decimal places.
            If pVBAmount - strVBBalance = 0 Then
                lblBalanceValue.Visible = True
                lblBalanceDisplay.Visible = False
                lblBalanceValue.Text = "Paid"
            Else
                lblBalanceValue.Visible = True
                lblBalanceDisplay.Visible = True
                lblBalanceValue.Text = FormatCurrency(pVBAmount - strVBBalance, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
            End If
        Else
            lblBalanceValue.Visible = True
            lblBalanceDisplay.Visible = True

            lblBalanceValue.Text = FormatCurrency(pVBAmount, CInt(System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts")))
        End If

    End Sub

    ''' <summary>
    ''' False locks the header fields, the item panel, Save, the pick icons and the project journal.
    ''' True unlocks them and re-applies the submit and import permissions. In entry mode without
    ''' add-new permission, import stays off.
    ''' </summary>
    Private Sub fp_AllowApprovedEdit(ByVal Allow As Boolean)
        Dim pBtrue As Boolean = True
        If Allow = False Then
            txtVendorID.ReadOnly = True
            txtDate.Enabled = False
            txtDueDate.Enabled = False
            txtReference.ReadOnly = True
            txtMemo.ReadOnly = True
            lnkAttachFiles.Enabled = False

            pnlVBItemDetails.Enabled = False
            lnkSave.Enabled = False
            imgListPro.Visible = False
            ImgListActivity.Visible = False
            imgListVendorID.Visible = False

            lnklistProjJournal.Enabled = False

        ElseIf Allow = pBtrue Then
            txtVendorID.ReadOnly = False
            txtDate.Enabled = True
            txtDueDate.Enabled = True
            txtReference.ReadOnly = False
            txtMemo.ReadOnly = False
            lnkAttachFiles.Enabled = True

            pnlVBItemDetails.Enabled = True
            lnkSave.Enabled = True
            lnkSubmit.Enabled = Session("giVB_AllowSubmit")
            lnkTD.Enabled = Session("giVB_AllowImport")
            If Session("giVB_AllowAddNew") = False AndAlso LnkBtnViewVB.Text.Trim = "View Previous Bills" Then
                lnkTD.Enabled = False
            End If
            imgListPro.Visible = True
            ImgListActivity.Visible = True
            imgListVendorID.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the header of one bill through a reader. It fills the controls, stores the term's
    ''' grace days and the approval status, and locks editing for approved bills. The reader is
    ''' closed in Finally even if loading fails.
    ''' </summary>
    Protected Sub fp_VBDetails(ByVal pVendorBillId As String)
        Dim drVBDetail As IDataReader = Nothing
        Dim pstrVBID As String
        ' An empty result from gf_IsGuidMalformed skips the query, leaving the controls as they
        ' were.
        pstrVBID = gf_IsGuidMalformed(pVendorBillId)
        Try

            If pstrVBID <> "" Then
                Dim strSQL As String
                strSQL = "SELECT * FROM VendorBill WHERE VendorBillID='" & pstrVBID & "';"
                drVBDetail = gf_ExecuteReader(strSQL, Session("cnGlobal"))

                If drVBDetail.Read() Then
                    txtVendorID.Text = drVBDetail("VendorID") & ""
                    Dim strTemp As String

                    strTemp = drVBDetail("BillMemo") & ""
                    If strTemp.Length > 0 Then
                        txtMemo.Text = CRTF2Text(strTemp)
                    Else
                        txtMemo.Text = String.Empty
                    End If
                    txtReference.Text = drVBDetail("BillRef") & ""

                    If Not IsDBNull(drVBDetail("BillDate")) Then

                        Dim strTmp As Date = CDate(drVBDetail("BillDate"))
                        Session("ls_VBdate") = strTmp
                        txtDate.Text = strTmp

                    End If

                    If Not IsDBNull(drVBDetail("BillDueDate")) Then

                        Dim strTmp As Date = CDate(drVBDetail("BillDueDate"))
                        txtDueDate.Text = strTmp

                    End If

                    If Not ddVBTerm Is Nothing Then
                        Dim lst As ListItem
                        ' FindByValue is checked first, because assigning a SelectedValue that is
                        ' not in the list throws.
                        lst = ddVBTerm.Items.FindByValue(IIf(IsDBNull(drVBDetail("TermID")), "", drVBDetail("TermID").ToString))
                        If Not lst Is Nothing Then
                            ddVBTerm.SelectedValue = IIf(IsDBNull(drVBDetail("TermID")), "", drVBDetail("TermID").ToString)
                        End If
                    End If

                    If Not IsDBNull(drVBDetail("APAccountID")) Then
                        gf_HandleMissingComboItem(ddAcctPayable, drVBDetail("APAccountID"))
                    Else
                        ddAcctPayable.SelectedIndex = 0
                    End If
                    ' Read after the term selection, so the grace days match the loaded term or
                    ' the list's current selection.
                    ViewState("Previous_GraceDays") = gf_GetGraceDays(ddVBTerm.SelectedItem.Value)

                    fp_BindShowSubmitImageForVB(drVBDetail("ApprovalStatus") & "")
                    Session("ApprovalStatusVB") = drVBDetail("ApprovalStatus") & ""

                    ' Only status "2" without the edit-approved permission locks the bill. Every
                    ' other status unlocks it.
                    If Session("giVB_AllowEditApproved") = False And Session("ApprovalStatusVB") = "2" Then
                        fp_AllowApprovedEdit(False)
                    Else
                        fp_AllowApprovedEdit(True)
                    End If
                    lnkUpdateVB.Visible = True
                    lnkUpdateVB.Enabled = True
                End If
                gp_CloseReader(drVBDetail)

            End If

            If Not IsNothing(gridPreviousVBs.SelectedItem) Then
                ' Cells(5) of the selected row supplies the bill amount. Its text is converted to
                ' Double for the balance.
                fp_getVBBalance(pVendorBillId, gridPreviousVBs.SelectedItem.Cells(5).Text)
            End If


            ' The total is recalculated only when the accounts grid has rows.
            If gridVBAccounts.Rows.Count > 0 Then fp_CalCulateTotalAmount()

        Catch exp As Exception
            gp_LogExceptionHandler(exp)
        Finally
            gp_CloseReader(drVBDetail)
        End Try
    End Sub


End Class
