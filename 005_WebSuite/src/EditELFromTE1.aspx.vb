' Loads one expense log entry into the edit form, picking its ID from the grid's selected row or
' from the ELID query string. It copies the row's fields into the form's controls, into Session
' values named Previous* and into ViewState snapshots. It then works out which actions are
' allowed. The Save, Delete and Approve links are switched on and off by a series of checks on
' billed state, approval state, submission state, closing date and the session permission flags,
' and the check that runs last decides. The method ends by working out whether the entry is linked
' to an AP transaction, which chooses the client script that disables page elements.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Diagnostics.Debug
Imports System.Web
Imports System.Web.UI

Imports System.Web.UI.WebControls



#End Region


Partial Public Class EL1
    Inherits Basepage
    Implements ICallbackEventHandler


#Region "RETURN ALL DETAILS OF AN EXPENSE ENTRY TO THE FORM"

    ''' <summary>
    ''' The pSelection value "SELECTENTRY" takes the ID from the ELID query string and an empty
    ''' value takes it from cell 2 of the selected grid row. Any other non-empty value leaves the ID
    ''' unset, so the method stops at the empty-ID check.
    ''' </summary>
    Private Sub GetExpenseEntryDetails(Optional ByVal pSelection As String = "")

        ' Cleared so a result from the previously loaded entry does not carry over. Only some
        ' branches of the AP check near the end assign it again.
        ViewState("ELLinkedToAP") = Nothing

        Session("ViewMode") = "Edit"

        ' Restores the per-user open or closed state of the More section, read as a setting keyed
        ' by the session's user ID.
        hdnELMoreSectionState.Value = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "ELMoreSectionState", "", True, CType(HttpContext.Current.Session("gs_UserID"), String))

        fp_HideEditPanel(False)

        Dim lb_ELAsSelectEntry As Boolean = False
        ' The operation parameter is upper-cased before the compare, so selectentry in any letter
        ' case switches on select-entry mode.
        If Not IsNothing(Request.QueryString("operation")) Then
            If Request.QueryString("operation").ToString.ToUpper = "SELECTENTRY" Then
                lb_ELAsSelectEntry = True
            End If
        End If


        ' With no employee or project chosen and no select-entry request, there is nothing to
        ' load, so the grid and totals panel are hidden and the method ends.
        If (txtEmpProj.Text = String.Empty And lb_ELAsSelectEntry = False) Then
            gridEL.Visible = False
            gridEL.Style.Add("display", "none")
            gridEL.Style.Add("top", "640px")
            pnlTotal.Style("visibility") = "hidden"
            pnlTotal.Style("display") = "none"
            chkShowTotals.Checked = False

            Exit Sub
        Else
            ' Makes sure a grid row is selected, because the grid path below reads its ID from the
            ' selected row.
            If gridEL.Items.Count > 0 AndAlso gridEL.SelectedItem Is Nothing Then
                gridEL.SelectedIndex = 0
            End If
        End If
        ' The rows dropdown value must be an integer string, or this conversion throws.
        gridEL.PageSize = CType(ddRows.SelectedValue, Integer)

        Dim ls_ELID As String

        ' For example, pSelection "SELECTENTRY" with ELID in the query string uses that ID, while
        ' "" uses the selected row's cell 2.
        If pSelection <> "" Then
            If pSelection = "SELECTENTRY" Then
                If Not IsNothing(Request.QueryString("ELID")) Then
                    ls_ELID = Request.QueryString("ELID")
                End If
            End If
        Else
            ls_ELID = gridEL.SelectedItem.Cells(2).Text
        End If
        ' In VB, a string that is still Nothing compares equal to String.Empty, so an ID that was
        ' never set also exits here.
        If ls_ELID = String.Empty Then Exit Sub

        Dim lg_ELID As Guid
        ' Only text that parses as a GUID goes on into the SQL below, although the original
        ' string, not the parsed value, is what gets concatenated.
        If Not Guid.TryParse(ls_ELID, lg_ELID) Then Exit Sub

        Dim ls_SQLText As String = ""
        Dim ld_ELPrevDate As Date
        Dim ld_ELDate As Date
        Dim ls_EL As String
        Dim ls_Match As String

        ls_SQLText = "Select * from ExpenseLog Where ELID="

        ' A JET provider needs the {guid {...}} literal form, and other providers get a quoted
        ' string in braces.
        If UCase(HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
            ls_SQLText = ls_SQLText & " {guid {" & ls_ELID & "}}"
        Else
            ls_SQLText = ls_SQLText & " '{" & ls_ELID & "}'"
        End If

        ' Keeps the unedited ExpenseLog row in view state, so it goes with the page through later
        ' postbacks.
        ViewState("dt_ELBeforeChanges") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SQLText)

        Dim ldt_Temp As New DataTable
        Dim ls_ELIncomeAccount As String = String.Empty
        Dim ls_ELExpenseAccount As String = String.Empty
        Dim ls_Project As String = String.Empty

        Dim ls_Sql = ""

        ' The join adds ProjectName to the entry's columns. The explicit aliases make these ID
        ' columns readable by name even though the same names come back again through the *
        ' expansion.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            ls_Sql = "SELECT Project.ProjectName,ExpenseLog.EmployeeID AS EmployeeID, ExpenseLog.ProjectID AS ProjectID, ExpenseLog.CurrencyID AS CurrencyID, ExpenseLog.IncomeAccountID AS IncomeAccountID, ExpenseLog.ExpenseAccountID AS ExpenseAccountID,ExpenseLog.ClassID AS ClassID, * FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID WHERE ExpenseLog.ELID={guid {" & ls_ELID & "}};"
            ldt_Temp = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, 0, 10, Session("MaximumRecords"))
        Else
            ls_Sql = "SELECT Project.ProjectName, ExpenseLog.CurrencyID AS CurrencyID, ExpenseLog.IncomeAccountID AS IncomeAccountID, ExpenseLog.ExpenseAccountID AS ExpenseAccountID,ExpenseLog.ClassID AS ClassID, * FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID WHERE ExpenseLog.ELID='{" + ls_ELID & "}';"
            ldt_Temp = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, 0, 10, Session("MaximumRecords"))
        End If
        ' Set before the row-count check, so the ID shows even when no row is found.
        txtELID.Text = ls_ELID
        ls_EL = ""
        ls_Match = ""
        ' When no row matches, the method stops and the rest of the form keeps whatever it held
        ' before.
        If Not ldt_Temp Is Nothing Then
            If ldt_Temp.Rows.Count < 1 Then
                Exit Sub
            End If
        End If

        ' A null ELDate leaves ld_ELDate at the Date default of 1/1/0001. That value is written to
        ' the date box and is also used in the closing-date check further down.
        If IsDBNull(ldt_Temp.Rows(0)("ELDate")) = False Then
            ld_ELDate = CDate(ldt_Temp.Rows(0)("ELDate"))
        End If
        txtNewDate.Text = ld_ELDate


        ' A null DatePaid shows the placeholder text MM/DD/YYYY in place of a date.
        If IsDBNull(ldt_Temp.Rows(0)("DatePaid")) = False Then
            ld_ELPrevDate = CDate(ldt_Temp.Rows(0)("DatePaid"))
            txtddMonthPaid.Text = ld_ELPrevDate
        Else
            txtddMonthPaid.Text = "MM/DD/YYYY"
            ld_ELPrevDate = Nothing
        End If
        ls_Project = ldt_Temp.Rows(0)("ProjectID")

        ViewState("PrevProj") = ls_Project
        ' View modes 0 and 2 put the employee in txtEmpProj and the project in txtEmpProj2, and
        ' every other mode swaps them. For example, mode 1 shows the project ID in txtEmpProj.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            txtEmpProj2.Text = ldt_Temp.Rows(0)("ProjectID")
            txtEmpProj.Text = ldt_Temp.Rows(0)("EmployeeID")
        Else
            txtEmpProj2.Text = ldt_Temp.Rows(0)("EmployeeID")
            txtEmpProj.Text = ldt_Temp.Rows(0)("ProjectID")
        End If
        txtProjectName.Text = ldt_Temp.Rows(0)("ProjectName")

        ' The Previous* session values keep the entry's stored values. The hidden Actual* fields
        ' keep the raw numbers, while the visible boxes may show formatted text.
        Session("PreviousEmpID") = ldt_Temp.Rows(0)("EmployeeID")
        txtExpense.Text = ldt_Temp.Rows(0)("ExpID")
        Session("PreviousExpID") = ldt_Temp.Rows(0)("ExpID")
        txtELDescription.Text = ldt_Temp.Rows(0)("ELDescription")


        txtUnits.Text = CType(ldt_Temp.Rows(0)("ELUnits"), String)
        Session("PreviousELUnits") = ldt_Temp.Rows(0)("ELUnits")
        hdnActualUnits.Value = CType(ldt_Temp.Rows(0)("ELUnits"), String)
        txtCost.Text = CType(ldt_Temp.Rows(0)("ELCost"), String)
        Session("PreviousELCost") = ldt_Temp.Rows(0)("ELCost")
        txtMU.Text = CType(ldt_Temp.Rows(0)("ELMarkup"), String)
        Session("PreviousMarkUP") = ldt_Temp.Rows(0)("ELMarkup")
        hdnActualMU.Value = CType(ldt_Temp.Rows(0)("ELMarkup"), String)

        ' The cost amount is foreign cost times units, for example 12.5 × 4 = 50, rounded to the
        ' session's amount decimal places. The box is read-only whether or not it is shown.
        If Session("gi_ELShowCostAmount") = True Then
            txtCostAmt.Text = FormatNumber((ldt_Temp.Rows(0)("ELCostForeign") * ldt_Temp.Rows(0)("ELUnits")), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
            txtCostAmt.Attributes.Add("readonly", "readonly")
        Else
            txtCostAmt.Text = ""
            txtCostAmt.Attributes.Add("readonly", "readonly")
        End If
        txtchgAmt.Text = FormatNumber(ldt_Temp.Rows(0)("ELChgAmt"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
        hdnActualChargeAmt.Value = CType(ldt_Temp.Rows(0)("ELChgAmt"), String)
        txtELTax1.Text = FormatNumber(ldt_Temp.Rows(0)("ELTax1"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
        txtELTax2.Text = FormatNumber(ldt_Temp.Rows(0)("ELTax2"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
        txtELTax3.Text = FormatNumber(ldt_Temp.Rows(0)("ELTax3"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
        txtELPurchaseTaxRate.Text = FormatNumber(ldt_Temp.Rows(0)("PurchaseTaxRate"), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))

        ' Appending "" turns a DBNull memo into an empty string, and CRTF2Text is called only for
        ' a non-empty memo.
        ls_EL = ldt_Temp.Rows(0)("ELMemo") & ""
        If ls_EL <> "" Then
            ls_EL = CRTF2Text(ls_EL)
        End If

        txtELMemo.Text = ls_EL

        If IsDBNull(ldt_Temp.Rows(0)("ELBillable")) = False Then
            chkBillable.Checked = CBool(ldt_Temp.Rows(0)("ELBillable"))
        End If
        If IsDBNull(ldt_Temp.Rows(0)("ELPosted")) = False Then
            chkApproved.Checked = CBool(ldt_Temp.Rows(0)("ELPosted"))
        End If
        ' A True Boolean is -1 in VB, so multiplying by -1 stores "1" for approved and "0" for not
        ' approved.
        hdnELLinkedToAPApproveStatus.Value = chkApproved.Checked * -1

        If IsDBNull(ldt_Temp.Rows(0)("Reimbursable")) = False Then
            chkReimb.Checked = CBool(ldt_Temp.Rows(0)("Reimbursable"))
        End If

        If IsDBNull(ldt_Temp.Rows(0)("ELPaid")) = False Then
            chkPaid.Checked = CBool(ldt_Temp.Rows(0)("ELPaid"))
        End If
        ' A paid entry locks the credit card dropdown. An unpaid one refills it and leaves it
        ' editable.
        If chkPaid.Checked Then
            ddCreditCard.Enabled = False
        Else
            ddCreditCard.Enabled = True
            '@ AP+ fill credit card number from table to dropdown
            fp_FillCreditCardNumbers()
        End If


        If IsDBNull(ldt_Temp.Rows(0)("ELFlag1")) = False Then
            chkFlag1.Checked = CBool(ldt_Temp.Rows(0)("ELFlag1"))
        End If
        If IsDBNull(ldt_Temp.Rows(0)("ELFlag2")) = False Then
            chkFlag2.Checked = CBool(ldt_Temp.Rows(0)("ELFlag2"))
        End If
        If IsDBNull(ldt_Temp.Rows(0)("ELFlag3")) = False Then
            chkFlag3.Checked = CBool(ldt_Temp.Rows(0)("ELFlag3"))
        End If
        ' Reimbursable can no longer be changed once the entry is marked paid.
        If chkPaid.Checked Then
            chkReimb.Enabled = False
        Else
            chkReimb.Enabled = True
        End If
        If IsDBNull(ldt_Temp.Rows(0)("ApprovalStatus")) = False Then
            chkSubmit.Checked = CBool(ldt_Temp.Rows(0)("ApprovalStatus"))
        Else
            chkSubmit.Checked = False
        End If
        ' An ELBilled value of "P" ticks the bill status box, and the billed-edit permission then
        ' switches Save and Delete both on or both off. Every other value only switches links on
        ' where the update or delete permission allows, and never switches them off here.
        If IsDBNull(ldt_Temp.Rows(0)("ELBilled")) = False Then 'Need to check for T/F for billed for show entries.
            If ldt_Temp.Rows(0)("ELBilled") = "P" Then
                chkBillStatus.Checked = True
                If Session("gi_ELAllowBilledEdit") = False Then
                    lnkSave.Enabled = False
                    lnkDelete.Enabled = False
                Else
                    lnkSave.Enabled = True
                    lnkDelete.Enabled = True
                End If
            Else
                chkBillStatus.Checked = False
                If Session("giELAllowUpdate") = True Then
                    lnkSave.Enabled = True
                End If
                If Session("giELAllowDelete") = True Then
                    lnkDelete.Enabled = True
                End If
            End If
        Else
            If Session("giELAllowUpdate") = True Then
                lnkSave.Enabled = True
            End If
            If Session("giELAllowDelete") = True Then
                lnkDelete.Enabled = True
            End If
        End If
        ' An approved entry loses Save, Delete and Approve unless posted entries may be edited.
        If chkApproved.Checked = True Then
            If Session("gi_ELAllowPostedEdit") = False Then
                lnkSave.Enabled = False
                lnkDelete.Enabled = False
                lnkApprove.Enabled = False
            End If

        End If
        If chkApproved.Checked = True Then
            ' This runs after the block above and can switch Save and Approve back on. For
            ' example, approved, billed "P", posted edit not allowed, billed edit and update
            ' allowed: Save and Approve end up on again, but Delete stays off. A null ELBilled
            ' short-circuits into the ElseIf branch.
            If (Not IsDBNull(ldt_Temp.Rows(0)("ELBilled"))) AndAlso (ldt_Temp.Rows(0)("ELBilled") <> "P" And ldt_Temp.Rows(0)("ELBilled") <> "B") Then
                If Session("gi_ELAllowPostedEdit") = False Then
                    lnkSave.Enabled = False
                    lnkApprove.Enabled = False
                End If
            ElseIf Session("gi_ELAllowBilledEdit") = True And Session("giELAllowUpdate") = True Then
                lnkSave.Enabled = True
                lnkApprove.Enabled = True

            End If
        End If

        ' Each tax box sets both display and visibility so it is hidden or shown fully, and its
        ' label follows through server-side Visible.
        If Session("ShowTax1FieldforEE") = False Then
            txtELTax1.Style.Add("display", "none")
            txtELTax1.Style.Add("visibility", "hidden")
            lblELTax1.Visible = False
        Else
            txtELTax1.Style.Add("display", "block")
            txtELTax1.Style.Add("visibility", "visible")
            lblELTax1.Visible = True
        End If

        If Session("ShowTax2FieldforEE") = False Then
            txtELTax2.Style.Add("display", "none")
            txtELTax2.Style.Add("visibility", "hidden")
            lblELTax2.Visible = False
        Else
            txtELTax2.Style.Add("display", "block")
            txtELTax2.Style.Add("visibility", "visible")
            lblELTax2.Visible = True
        End If

        If Session("ShowTax3FieldforEE") = False Then
            txtELTax3.Style.Add("display", "none")
            txtELTax3.Style.Add("visibility", "hidden")
            lblELTax3.Visible = False
        Else
            txtELTax3.Style.Add("display", "block")
            txtELTax3.Style.Add("visibility", "visible")
            lblELTax3.Visible = True
        End If



        ' Applies ELBillable again. Unlike the earlier check, which left the box as it was on
        ' null, a null value here turns into "" and unticks it.
        If ldt_Temp.Rows(0)("ELBillable") & "" = "" Then
            chkBillable.Checked = False
        Else
            chkBillable.Checked = CBool(ldt_Temp.Rows(0)("ELBillable") & "")
        End If
        txtClassification.Text = ldt_Temp.Rows(0)("Classification") & ""
        If IsDBNull(ldt_Temp.Rows(0)("ELBilled")) = False Then 'Need to check for T/F for billed for show entries.

            ' An ELBilled value of "L" locks the form. The checkbox and Approve disables come
            ' after fp_SetSecurity, so they are applied last. When ELBilled is null, neither lock
            ' call nor fp_SetSecurity runs.
            If ldt_Temp.Rows(0)("ELBilled") = "L" Then
                fp_LockForEdit(True)
                fp_SetSecurity()
                chkBillable.Enabled = False
                chkPaid.Enabled = False
                chkApproved.Enabled = False
                chkReimb.Enabled = False
                lnkApprove.Enabled = False

            Else
                fp_LockForEdit(False)
                fp_SetSecurity()

                ' A non-empty ShowExpenseEntryDetails parameter switches off New for entries that
                ' are not locked.
                If Not Request.QueryString("ShowExpenseEntryDetails") Is Nothing Then
                    If Request.QueryString("ShowExpenseEntryDetails") <> "" Then
                        lnkNew.Enabled = False
                    End If
                End If
            End If

        End If

        ' Null account IDs become empty strings, which skips their lookup below.
        If IsDBNull(ldt_Temp.Rows(0)("IncomeAccountID")) = False Then
            ls_ELIncomeAccount = ldt_Temp.Rows(0)("IncomeAccountID")
        Else
            ls_ELIncomeAccount = ""
        End If


        If IsDBNull(ldt_Temp.Rows(0)("ExpenseAccountID")) = False Then
            ls_ELExpenseAccount = ldt_Temp.Rows(0)("ExpenseAccountID")
        Else
            ls_ELExpenseAccount = ""
        End If


        If Not Session("ELIncomeExpenseAccountTableAJAX") Is Nothing Then
            Dim ldt_IAEATemp As DataTable = CType(Session("ELIncomeExpenseAccountTableAJAX"), DataTable)
            If Not ldt_IAEATemp Is Nothing Then
                If ldt_IAEATemp.Rows.Count > 0 Then
                    txtIncomeAccount.Text = ""
                    txtExpenseAccount.Text = ""

                    ' Accounts equal to the undeposited-funds setting, which defaults to the
                    ' session's ccUnDepositedFundAccount, are not shown and their boxes stay
                    ' blank.
                    Dim ls_AccountID As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "AP_SYSTEM_DEFAULT_ACC_UNDEPOSITEDFUNDS", CType(HttpContext.Current.Session("ccUnDepositedFundAccount"), String), False)
                    Dim lDataRow As DataRow
                    If ls_ELIncomeAccount <> "" And ls_ELIncomeAccount <> ls_AccountID Then
                        Try
                            ' Select(...)(0) throws when no row matches. The Catch then shows the
                            ' raw account ID in place of a display name.
                            lDataRow = ldt_IAEATemp.Select("AccountID='" & ls_ELIncomeAccount & "'")(0)

                            hdnIncomeAccountID.Value = lDataRow("AccountID")
                            txtIncomeAccount.Text = mdlAP.GetAccountDisplayName(lDataRow("AccountID"), False)
                        Catch ex As Exception
                            txtIncomeAccount.Text = ls_ELIncomeAccount
                        End Try
                    End If

                    If ls_ELExpenseAccount <> "" And ls_ELExpenseAccount <> ls_AccountID Then
                        Try
                            lDataRow = ldt_IAEATemp.Select("AccountID='" & ls_ELExpenseAccount & "'")(0)
                            hdnExpenseAccountID.Value = lDataRow("AccountID")
                            txtExpenseAccount.Text = mdlAP.GetAccountDisplayName(lDataRow("AccountID"), False)
                        Catch ex As Exception
                            txtExpenseAccount.Text = ls_ELExpenseAccount
                        End Try
                    End If

                    lDataRow = Nothing
                End If
            End If
            ldt_IAEATemp = Nothing
        End If

        ' ToString turns a null ClassID into "", which is then passed on to look up the class
        ' name.
        hdnClassID.Value = ldt_Temp.Rows(0)("ClassID").ToString()
        txtClass.Text = gf_GetClassName(hdnClassID.Value)


        ' Appending "" maps null custom fields to empty text.
        TxtCstm1.Text = ldt_Temp.Rows(0)("Other1") & ""
        TxtCstm2.Text = ldt_Temp.Rows(0)("Other2") & ""
        TxtCstm3.Text = ldt_Temp.Rows(0)("Other3") & ""
        TxtCstm4.Text = ldt_Temp.Rows(0)("Other4") & ""
        TxtCstm5.Text = ldt_Temp.Rows(0)("Other5") & ""
        TxtCstm6.Text = ldt_Temp.Rows(0)("Other6") & ""

        ' An exception anywhere in this block is only traced, and every statement after the
        ' failing one up to End Try is skipped. For example, an unmatched currency leaves the
        ' foreign amounts and the contract total unset.
        Try
            ' Only the text "0" clears these boxes. A null value turns into "" and so ticks them.
            If ldt_Temp.Rows(0)("ELXtra") & "" = "0" Then
                chkELXtra.Checked = False
            Else
                chkELXtra.Checked = True
            End If
            If ldt_Temp.Rows(0)("ShowMemoOnInvoice") & "" = "0" Then
                chkShowELMemoOnInvoice.Checked = False
            Else
                chkShowELMemoOnInvoice.Checked = True
            End If

            If ldt_Temp.Rows(0)("ShowMemoOnJournal") & "" = "0" Then
                chkShowELMemoOnJournal.Checked = False
            Else
                chkShowELMemoOnJournal.Checked = True
            End If

            Dim llng_AmountWithoutTax As Decimal = 0

            Dim ls_CountryName As String = ""
            Dim ls_CurrencySymbol As String = ""
            Dim ls_ExchangeRate As String = ""
            Dim ls_CurrencyID As String = ""

            If Not IsDBNull(ldt_Temp.Rows(0)("CurrencyID")) Then
                ls_SQLText = "SELECT Country,CurrencySymbol,CurrencyID,CurrentMultiplier FROM CurrencyMultiplier WHERE "
                ' Here only the SQL provider gets the quoted form, and every other provider gets
                ' the guid literal.
                If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                    ls_SQLText = ls_SQLText & " CurrencyID = '{" & ldt_Temp.Rows(0)("CurrencyID").ToString & "}';"
                Else
                    ls_SQLText = ls_SQLText & " CurrencyID = {guid {" & ldt_Temp.Rows(0)("CurrencyID").ToString & "}};"
                End If
                Dim lr_Row As DataRowCollection = Nothing
                lr_Row = gf_GetDataRows(ls_SQLText)
                ls_CurrencyID = ldt_Temp.Rows(0)("CurrencyID").ToString

                ls_ExchangeRate = lr_Row(0)("CurrentMultiplier") & ""
                ls_CurrencySymbol = lr_Row(0)("CurrencySymbol") & ""
                ls_CountryName = lr_Row(0)("Country") & ""


                ' Dropdown values are built as CurrencyID|rate|symbol. If no item matches,
                ' FindByValue returns Nothing, IndexOf gives -1, and the selection is cleared.
                ddELCurrency.SelectedIndex = ddELCurrency.Items.IndexOf(ddELCurrency.Items.FindByValue(ls_CurrencyID & "|" & ls_ExchangeRate & "|" & ls_CurrencySymbol))


                lr_Row = Nothing
                ls_SQLText = ""
            Else

                ddELCurrency.SelectedIndex = 0
            End If
            hdnActualForeignCost.Value = ldt_Temp.Rows(0)("ELCostForeign") & ""
            ' The raw foreign cost goes to the hidden field and the display uses the rate decimal
            ' places. The next lines remove the purchase tax and then apply markup and the three
            ' taxes. For example, units 2, cost 110 and rate 10 give 220 / 1.1 = 200. A 5% markup
            ' gives 210, and taxes 5 + 3 + 0 give 210 × 1.08 = 226.8.
            txtForeignCost.Text = FormatNumber(ldt_Temp.Rows(0)("ELCostForeign") & "", gs_DecimalPlacesForRates)

            '#4077 - Incorrect exchange rate calculations 
            llng_AmountWithoutTax = CDec((ldt_Temp.Rows(0)("ELUnits") * ldt_Temp.Rows(0)("ELCostForeign")) / (1 + (gf_ConvertNumToUSDecimal(txtELPurchaseTaxRate.Text.Trim())) / 100))

            'get the amount without tax and using that calculate amount with tax
            txtForeignAmount.Text = FormatNumber((llng_AmountWithoutTax * (1 + (ldt_Temp.Rows(0)("ELMarkup") / 100))) * (1 + (ldt_Temp.Rows(0)("ELTax1") + ldt_Temp.Rows(0)("ELTax2") + ldt_Temp.Rows(0)("ELTax3")) / 100), System.Web.HttpContext.Current.Session("DecimalPlacesForAmounts"))
            ' The same formula as the visible amount, but kept unrounded in the hidden field.
            hdnActualForeignAmount.Value = (llng_AmountWithoutTax * (1 + (ldt_Temp.Rows(0)("ELMarkup") / 100))) * (1 + (ldt_Temp.Rows(0)("ELTax1") + ldt_Temp.Rows(0)("ELTax2") + ldt_Temp.Rows(0)("ELTax3")) / 100)

            ' When the stored multiplier is null, the box keeps whatever text it already had.
            If Not IsDBNull(ldt_Temp.Rows(0)("CurrencyMultiplier")) Then
                txtCurrencyMultiplier.Text = CDbl(ldt_Temp.Rows(0)("CurrencyMultiplier"))
            End If

            ' Cleared before the recalculation, so a failed call leaves Nothing rather than the
            ' previous entry's total.
            Session("ELOriginalTotalAmount") = Nothing

            ' The positions are fixed: 0 cost, 1 units, 2 markup, 3 to 5 taxes, 6 ELXtra, 7
            ' billable. The called function reads the values by index.
            Dim ls_Amounts(7) As Object

            ls_Amounts(0) = ldt_Temp.Rows(0)("ELCost")
            ls_Amounts(1) = ldt_Temp.Rows(0)("ELUnits")
            ls_Amounts(2) = ldt_Temp.Rows(0)("ELMarkup")
            ls_Amounts(3) = ldt_Temp.Rows(0)("ELTax1")
            ls_Amounts(4) = ldt_Temp.Rows(0)("ELTax2")
            ls_Amounts(5) = ldt_Temp.Rows(0)("ELTax3")
            ls_Amounts(6) = ldt_Temp.Rows(0)("ELXtra")
            ls_Amounts(7) = ldt_Temp.Rows(0)("ELBillable")

            Session("ELOriginalTotalAmount") = ff_ContractAmountSpentByCurrentEntry(Session("ExpPartofContract"), ls_Amounts, True)


        Catch ex As Exception
            System.Diagnostics.Trace.Write(ex.Message)
        End Try

        ' Approval status "1" or "3" blocks Save and Approve and records AllowSave_DCAA as False,
        ' unless editing submitted entries is allowed.
        If (ldt_Temp.Rows(0)("ApprovalStatus") & "" = "1") Or (ldt_Temp.Rows(0)("ApprovalStatus") & "" = "3") Then
            If Session("gi_AllowEditSubmittedEL") = False Then
                lnkSave.Enabled = False
                lnkApprove.Enabled = False
                ViewState("AllowSave_DCAA") = False
            End If
        End If
        If Not Session("gs_ClosingDate") Is Nothing Then
            If Session("gs_ClosingDate").ToString.Trim <> "" Then
                ' Entries dated on or before the closing date cannot be saved. For example,
                ' closing 3/31 and entry 3/31 switches Save off. So does the 1/1/0001 default from
                ' a null ELDate.
                If ld_ELDate <= CType(Session("gs_ClosingDate"), Date) Then
                    lnkSave.Enabled = False
                End If
            End If
        End If

        ' Runs after every earlier re-enable, so missing update permission always leaves Save off.
        If Session("giELAllowUpdate") = False Then
            lnkSave.Enabled = False
        End If

        ' Ticks the selection checkbox in the first cell of the loaded row.
        If Not gridEL.SelectedItem Is Nothing Then
            CType(gridEL.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox).Checked = True
        End If

        ldt_Temp.Dispose()

        If ls_ELID.ToString() <> "" Then
            ' The Workflow link opens a popup window for this entry, passing the ID in the query
            ' string.
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & ls_ELID.ToString() & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
        End If

        Dim lstr_CrCardAPTransID As String = ""
        fp_PopulateClassification()


        '@ AP+, fill credit card number from AP for checked EL

        If (HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise") Then
            ' HOST mode with the product flavor named in the condition skips all credit card
            ' handling.
            If Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" Then

            Else
                ' Show only One credit card for each TE & EL in dropdown [etrack-594]
                fillCreditCardsFromAP()
                ' Reads the entry's AP transaction ID. This SQL form quotes the ID without braces.
                lstr_CrCardAPTransID = gf_ExecuteQueryScalar("SELECT APTransactionID from ExpenseLog WHERE ELID =" & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "'" & ls_ELID & "'", "{guid {" & ls_ELID & "}}"), CType(Session("cnGlobal"), OleDbConnection))
                ' The concatenation binds before <>, so a Nothing result compares as empty.
                If lstr_CrCardAPTransID & String.Empty <> String.Empty Then
                    ' If a GetCreditCardNumbers row has this AP transaction, its ParentAccountID
                    ' is selected through gf_HandleMissingComboItem. Otherwise a bound dropdown
                    ' falls back to its first item.
                    Dim ls_TempEL() As DataRow = f_dsCommon.Tables("GetCreditCardNumbers").Select("APTransactionID='" & lstr_CrCardAPTransID & "'")
                    If Not ls_TempEL Is Nothing AndAlso ls_TempEL.Length > 0 Then
                        gf_HandleMissingComboItem(ddCreditCard, ls_TempEL(0)("ParentAccountID"))
                    ElseIf ddCreditCard.DataSource IsNot Nothing Then
                        ddCreditCard.SelectedIndex = 0
                    End If
                ElseIf ddCreditCard.DataSource IsNot Nothing Then
                    ddCreditCard.SelectedIndex = 0
                End If

            End If
        End If

        '--- Attachments ---  
        Dim llng_Count As Integer = 1
        Dim ls_ELID_Value As String = txtELID.Text.Trim
        ' The text returned for this entry's attachments becomes the tooltip of the attachments
        ' link.
        Dim ls_Folder As String = gf_GetLinkFilesCount(llng_Count, ls_ELID_Value)
        lnkAttachFiles.ToolTip = ls_Folder

        'Check if any transaction of AP/Project/Time is linked to this Entry. No Edit/Select functions to be performed
        'if time is linked to Any EL
        '   if time is linked to EL that is linked to transaction.
        '   Invoiced - No action allowed. 
        'else
        '   Disable  Date field, EL Quanitty/Cost/Markup.... If transactions exists       

        'Condition:- True if AP transaction exists in AP+ and ELID is not linked to any vendor|credit card number
        If ((HttpContext.Current.Session("gb_HasAPLicense") = True Or HttpContext.Current.Session("InEvalMode") = True Or HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise")) Then
            If Session("Mode") = "HOST" AndAlso HttpContext.Current.Session("gs_ProdFlavorFullName") = "Enterprise" Then

            Else
                ' With a card selected, the entry counts as unlinked when it is the only EL on the
                ' AP transaction and no time entry or reconciled AP detail row uses it. For
                ' example, counts 1, 0 and 0 give False, while an EL count of 2 asks
                ' gf_TEELLinkedToAP.
                If lstr_CrCardAPTransID <> "" Then
                    Dim lstr_AP_TransID As String = lstr_CrCardAPTransID
                    Dim li_CountEntityEL As Int16 = gf_ExecuteQueryScalar("SELECT Count(*) FROM ExpenseLog WHERE APTransactionID=" & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "'" & lstr_AP_TransID & "'", "{guid {" & lstr_AP_TransID & "}}"), CType(Session("cnGlobal"), OleDbConnection))
                    Dim li_CountEntityAPTD As Int16 = gf_ExecuteQueryScalar("SELECT Count(*) FROM APTransactionDetails WHERE ReconID IS NOT NULL AND APTransactionID=" & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "'" & lstr_AP_TransID & "'", "{guid {" & lstr_AP_TransID & "}}"), CType(Session("cnGlobal"), OleDbConnection))
                    Dim li_CountEntityTE As Int16 = gf_ExecuteQueryScalar("SELECT Count(*) FROM TimeEntry WHERE APTransactionID=" & IIf(Session("gs_DataProvider").ToUpper() = "SQL", "'" & lstr_AP_TransID & "'", "{guid {" & lstr_AP_TransID & "}}"), CType(Session("cnGlobal"), OleDbConnection))
                    ' With no selected item, or no AP transaction ID, the linked flag is left as
                    ' Nothing.
                    If ddCreditCard.SelectedItem IsNot Nothing Then
                        If ddCreditCard.SelectedValue <> String.Empty AndAlso ddCreditCard.SelectedValue <> Guid.Empty.ToString Then
                            If li_CountEntityEL <= 1 AndAlso li_CountEntityTE = 0 AndAlso li_CountEntityAPTD < 1 Then
                                ViewState("ELLinkedToAP") = False
                            Else
                                ViewState("ELLinkedToAP") = gf_TEELLinkedToAP(ls_ELID)
                            End If
                        Else
                            ViewState("ELLinkedToAP") = gf_TEELLinkedToAP(ls_ELID)
                        End If
                    End If

                End If
            End If
        Else
            ' Without the AP license, eval mode or that flavor, the linked state always comes from
            ' gf_TEELLinkedToAP.
            ViewState("ELLinkedToAP") = gf_TEELLinkedToAP(ls_ELID)
        End If

        ' ToString maps a null TransactionID to "", so only a stored transaction locks Approved
        ' and the credit card dropdown.
        If ldt_Temp.Rows(0)("TransactionID").ToString IsNot Nothing AndAlso Not String.IsNullOrEmpty(ldt_Temp.Rows(0)("TransactionID").ToString) Then
            chkApproved.Enabled = False
            ddCreditCard.Enabled = False
        End If

        ' Each branch registers its script under the same key, so at most one disable script is
        ' emitted per request. Nothing or False counts as not linked.
        If ViewState("ELLinkedToAP") = True Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(EL1), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('LinkedToAP'); </script>")

        Else
            If ldt_Temp.Rows(0)("TransactionID").ToString IsNot Nothing AndAlso Not String.IsNullOrEmpty(ldt_Temp.Rows(0)("TransactionID").ToString) Then
                ' Case 8790 Also need to handle attachments tab 
                hdnisBilledSelected.Value = "True"

                ' With billed edit not allowed, all elements are disabled. With billed edit
                ' allowed but update denied, no script is registered, even though the billed flag
                ' is set.
                If Session("gi_ELAllowBilledEdit") = False Then
                    lnkAttachFiles.Enabled = True
                    Me.Page.ClientScript.RegisterStartupScript(GetType(EL1), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('Disable All'); </script>")

                ElseIf Session("giELAllowUpdate") = True Then
                    lnkAttachFiles.Enabled = True
                    Me.Page.ClientScript.RegisterStartupScript(GetType(EL1), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry(''); </script>")
                End If
            Else
                hdnisBilledSelected.Value = "False"
            End If
        End If
    End Sub

#End Region


End Class
