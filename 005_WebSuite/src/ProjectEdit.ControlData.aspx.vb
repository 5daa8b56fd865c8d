' Loads one project into the edit form, or clears the form back to its defaults, or does both in
' that order. A single routine does the work in two phases: a reset phase that empties or defaults
' every control, and a fill phase that reads the Project row for the given ID and copies each
' column into its control. Session and ViewState entries are updated as it goes. The FSChildNodes
' collection, which the reset phase empties, gathers address, financial-setting and tax values
' during the fill and is bound to a list only for projects whose status is "Main".
Imports System.Data
Imports System.Linq
Imports System.Web.Services
Imports Jayrock.Json
Imports System.Web.UI

Partial Public Class Project_ProjectEdit
    Inherits BasePage

#Region " Process Data - Display Project Info"

    ''' <summary>
    ''' pDoReset clears the form first, and pDoFlood then loads the row for pID. Calling with both
    ''' set gives a clean load, because the fill only writes to some controls when their column has
    ''' a value. AfterSave only decides whether the first four Other hidden values are refreshed. If
    ''' pDoFlood is true and pID is empty, the reset (if any) is all that happens.
    ''' </summary>
    Private Sub fp_ProcessControlData(ByVal pDoReset As Boolean, Optional ByVal pDoFlood As Boolean = False, Optional ByVal pID As String = "", Optional ByVal AfterSave As Boolean = False)

        ' The whole reset sits in one Try with an empty Catch. If any step throws, for example a
        ' combo that rejects its default value, the steps after it are skipped without notice and
        ' the fill phase still runs.
        If pDoReset = True Then
            Try
                ' Emptying the collection here stops values from an earlier project from carrying
                ' over into the list that is bound at the end of a load.
                Me.FSChildNodes.Clear()
                txtCode.Enabled = False
                chkCtrlHrs.Checked = False
                chkCtrlUnits.Checked = False
                ' Blank session keys mark that no project is being edited. The fill phase sets
                ' them back to "Edit" and the loaded ID once a row is read.
                Session("ProjectMode") = ""
                Session("ProjectID") = ""
                hdnOldClient.Value = ""
                lblID.Text = ""
                txtCode.Text = ""
                txtPhase.Text = ""
                txtName.Text = ""
                hdnMainProjAddress.Value = ""
                txtStreet.Text = ""
                txtStreet2.Text = ""
                txtCity.Text = ""
                txtState.Text = ""
                txtZip.Text = ""
                txtCountry.Text = ""
                txtOther1.Text = ""
                txtOther2.Text = ""
                txtOther3.Text = ""
                txtOther4.Text = ""
                txtClientAjax.Text = ""
                cmbContractType.SelectedValue = "Hourly"
                ' Amounts are shown as currency strings, rounded to the session's decimal setting.
                ' For example, with DecimalPlacesForAmounts of 2 and an en-US culture, zero shows
                ' as "$0.00". CInt fails if the session value is missing or not numeric.
                txtContractAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                txtLaborAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                txtExpAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                ' The numeric literals are converted to text implicitly, so the box shows "0" with
                ' no currency formatting.
                txtProjectSettelementAmt.Text = 0D
                txtProjPercentComplete.Text = 0D
                txtMangr.Text = ""
                cmbStatus.SelectedValue = "Active"
                txtPONumber.Text = ""
                ' The start date defaults to today's date, written as text by implicit conversion
                ' under the current culture.
                txtStartDay.Text = Today.Date
                txtMemo.Text = ""

                ChkSameasClient.Checked = False

                ddInvType.Checked = False
                txtInvFile.Text = ""
                ddJointType.Checked = False
                txtJointFile.Text = ""
                ddStatType.Checked = False
                txtStatFile.Text = ""
                ddMIType.Checked = False
                txtMIFile.Text = ""

                ' Both combos are filled again before their selection is cleared, so the empty
                ' selection applies to a fresh item list.
                mdlGProc.gp_FillCurrencyCombo(Me.ddProjectCurrency)
                mdlGProc.gp_FillTermsCombo(Me.ddProjectTerm, False, True)
                ddProjectTerm.SelectedValue = ""
                ddProjectCurrency.SelectedValue = ""
                Me.mskRecurring.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                ' When the frequency combo has no selection, the empty value is passed to
                ' mdlWebUI.gf_HandleMissingComboItem, the same helper the fill phase uses to
                ' select stored values.
                If cmbFreq.SelectedValue = "" Then
                    mdlWebUI.gf_HandleMissingComboItem(cmbFreq, cmbFreq.SelectedValue)
                End If
                cmbBudget.SelectedValue = ""
                cmbFS2.SelectedValue = ""
                cmbFSExp2.SelectedValue = ""
                cmbDFS2.SelectedValue = ""
                ddlEstimate.SelectedValue = ""
                txtTriggerValue.Text = 0.0
                chkMSTExcServiceTax.Checked = False
                chkMETExcExpenseTax.Checked = False
                chkExpensePartOfContract.Checked = False
                chkCustInvoiceNo.Checked = False
                ChkPCOff.Checked = False
                txtLastInvNo.Text = ""
                txtLastInvNoPrefix.Text = ""
                txtLastInvNoSuffix.Text = ""
                txtRetainage.Text = ""
                txtRetainageMaxAmt.Text = ""
                txtFixedFee.Text = ""
                txtFixedFeePercentage.Text = ""
                ddlTriggerType.SelectedValue = ""
                txtProfileCode.Text = ""
                cmbContact2.SelectedValue = ""
                mskRetainerAmt.Text = 0D
                chkProjectIsPhase.Checked = False
                txtProjPhase.Text = ""
                txtPhaseDescription.Text = ""
                txtPhasePercent.Text = 0
                SendInvoiceToContacts.Checked = False
                chkSkipTEEval.Checked = False
                chkSkipELEval.Checked = False
                chkStopatLimit.Checked = False
                chkUnPostTEEL.Checked = False
                chkUnPostEL.Checked = False
                chkProjectMemo.Checked = False
                chkAlwaysShowBR.Checked = False
                chkACRateSwitch.Checked = False
                chkUse_ACfromBudgetOnly.Checked = False
                chkUse_ECfromBudgetOnly.Checked = False
                chkUseEmpfromBudg.Checked = False
                chkEmail_Invoice.Checked = False
                chkJoint_Invoice.Checked = False
                chkautoappTE.Checked = False
                chkautoappEL.Checked = False
                chkTElnkInv.Checked = False
                chkELlnkInv.Checked = False
                chkShowGSTOnInvoices.Checked = False
                ' These three boxes and the expense checkbox further down take their defaults from
                ' stored settings rather than False. The returned value is converted to Boolean
                ' implicitly, so text such as "-1" or "0" gives True or False.
                ChkShowAccountSummaryOnInvoices.Checked = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMPROJECT_SHOW_ACCOUNT_SUMMARY", "-1")
                chkELMemoRequired.Checked = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMPROJECT_EL_MEMO_REQUIRED", "0")
                chkTEMemoRequired.Checked = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMPROJECT_TE_MEMO_REQUIRED", "0")
                txtInterestDays.Text = 0
                txtInterestMonthly.Text = 0
                MainServiceTax.Text = 0
                MainExpenseTax.Text = 0
                chkTaxExempted.Checked = False
                txtOther5.Text = ""
                txtOther6.Text = ""
                txtOther7.Text = ""
                txtMenoOnInvoice.Text = ""
                txtDefaultGroup.Text = ""
                ' This setting-driven default replaces the False that chkExpensePartOfContract was
                ' given a few lines earlier in this block.
                chkExpensePartOfContract.Checked = mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMPROJECT_EXPENSE_PART_OF_CONTRACT", "0")

            Catch ex As Exception
            End Try
        End If

        If pDoFlood Then
            ' The date variable is reused for both the start date and the due date.
            Dim dtrData As IDataReader = Nothing
            Dim dtmProjectStartDate As DateTime
            Dim strSQL As String = String.Empty
            Dim strCellContent As String = String.Empty

            ' With an empty ID nothing is queried, and the form keeps whatever the reset phase (or
            ' an earlier state) left in it.
            If pID <> "" Then
                ' Single quotes in the ID are doubled so the value stays inside the SQL string
                ' literal. For example, O'Neil becomes 'O''Neil'.
                strSQL = "SELECT * FROM Project WHERE ProjectID = '" & pID.Replace("'", "''") & "';"

                Try
                    dtrData = mdlGDataAccess.gf_ExecuteReader(strSQL, Session("CnGlobal"))

                    ' Each row that is read overwrites the same controls, so if several rows come
                    ' back the last one wins. If no row matches, the session keys are not set to
                    ' Edit and the controls stay as they were.
                    While dtrData.Read()
                        'store the current project number in session. 
                        'This data is used on the File manager site for file hierarchy.

                        Session("ProjectMode") = "Edit"
                        Session("ProjectID") = pID
                        Session("ProjectName") = dtrData.Item("ProjectName")
                        Me.lblSelectedProject.Visible = True
                        ' The banner joins the session ID and name, for example "P100 - Main
                        ' Office".
                        Me.lblSelectedProject.Text = Session("ProjectID") & " - " & Session("ProjectName")


                        ' Concatenating with an empty string turns a null column into "", so the
                        ' text boxes never receive DBNull.
                        lblID.Text = dtrData.Item("ProjectID") & ""
                        txtCode.Text = dtrData.Item("ProjectCode") & ""
                        txtPhase.Text = dtrData.Item("ProjectPhase") & ""
                        txtName.Text = dtrData.Item("ProjectName") & ""

                        ' Only non-null address parts are added to the list, in the order street,
                        ' street 2, city, state, zip, country, so gaps in the address produce no
                        ' empty entries.
                        If IsDBNull(dtrData.Item("ProjectStreet")) = False Then FSChildNodes.Add(dtrData.Item("ProjectStreet"))
                        txtStreet.Text = dtrData.Item("ProjectStreet") & ""

                        If IsDBNull(dtrData.Item("ProjectStreet2")) = False Then FSChildNodes.Add(dtrData.Item("ProjectStreet2"))
                        txtStreet2.Text = dtrData.Item("ProjectStreet2") & ""

                        If IsDBNull(dtrData.Item("ProjectCity")) = False Then FSChildNodes.Add(dtrData.Item("ProjectCity"))
                        txtCity.Text = dtrData.Item("ProjectCity") & ""

                        If IsDBNull(dtrData.Item("ProjectState")) = False Then FSChildNodes.Add(dtrData.Item("ProjectState"))
                        txtState.Text = dtrData.Item("ProjectState") & ""

                        ' The zip is reformatted by gf_FormatPhoneNumber2 using the session's
                        ' Pro_Zip value. The next line adds this formatted text to the list, not
                        ' the raw column.
                        txtZip.Text = gf_FormatPhoneNumber2(dtrData.Item("ProjectZip") & "", Session("Pro_Zip"), "Zip")
                        If IsDBNull(dtrData.Item("ProjectZip")) = False Then FSChildNodes.Add(txtZip.Text)

                        txtDefaultGroup.Text = dtrData.Item("DefaultGroupID") & ""

                        txtCountry.Text = dtrData.Item("ProjectCountry") & ""
                        If IsDBNull(dtrData.Item("ProjectCountry")) = False Then FSChildNodes.Add(dtrData.Item("ProjectCountry"))

                        txtOther1.Text = dtrData.Item("ProjectOther1") & ""
                        txtOther2.Text = dtrData.Item("ProjectOther2") & ""
                        txtOther3.Text = dtrData.Item("ProjectOther3") & ""
                        txtOther4.Text = dtrData.Item("ProjectOther4") & ""

                        ' After a save, the first four Other hidden values keep what they already
                        ' held and are not replaced from the row. The Other5 to Other7 hidden
                        ' values further down are refreshed on every load.
                        If Not AfterSave Then
                            ls_ProjectOther1.Value = txtOther1.Text
                            ls_ProjectOther2.Value = txtOther2.Text
                            ls_ProjectOther3.Value = txtOther3.Text
                            ls_ProjectOther4.Value = txtOther4.Text
                        End If

                        txtClientAjax.Text = dtrData.Item("ClientID") & ""
                        ' Records the loaded client ID, trimmed. fp_GetClientInvoiceTemplates is
                        ' called only after the client box holds this ID.
                        hdnOldClient.Value = txtClientAjax.Text.Trim
                        fp_GetClientInvoiceTemplates()
                        ' mdlWebUI.gf_HandleMissingComboItem selects the stored value in the
                        ' combo. The contract type is also kept in Session("ls_ConType").
                        If dtrData.Item("ProjectConType") <> "" Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbContractType, dtrData.Item("ProjectConType"))
                            Session("ls_ConType") = dtrData.Item("ProjectConType")
                        End If
                        ' A null or empty amount shows as formatted zero, and anything else is
                        ' converted with CDec before formatting. For example, 1250.5 with 2
                        ' decimals gives "$1,250.50" under en-US.
                        If dtrData.Item("ProjectConAmt") & "" = "" Then
                            txtContractAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        Else
                            txtContractAmt.Text = FormatCurrency(CDec(dtrData.Item("ProjectConAmt")), CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If
                        ' The hidden field keeps the formatted contract amount text, currency
                        ' symbol included, not the raw number.
                        hiddenProPercentComp.Value = txtContractAmt.Text

                        ' When the session hides contract amounts, the three real amount boxes are
                        ' made invisible and masked read-only boxes appear instead. The labor and
                        ' expense boxes are still filled below, so their values remain on the page
                        ' while hidden.
                        If Session("Show_ContractAmount") = False Then
                            txtContractAmt.Visible = False
                            txtContAmtHide.Visible = True
                            txtContAmtHide.Enabled = False
                            txtContAmtHide.Text = "**********"

                            txtLaborAmt.Visible = False
                            txtLaborAmtHidden.Visible = True
                            txtLaborAmtHidden.Enabled = False
                            txtLaborAmtHidden.Text = "**********"

                            txtExpAmt.Visible = False
                            txtExpAmtHidden.Visible = True
                            txtExpAmtHidden.Enabled = False
                            txtExpAmtHidden.Text = "**********"

                        End If

                        ' The settlement percent is shown as a plain number, for example 12.5,
                        ' with no currency formatting. Null or empty shows as 0.
                        If dtrData.Item("ProjectConSettlementPercent") & "" = "" Then
                            txtProjectSettelementAmt.Text = 0
                        Else
                            txtProjectSettelementAmt.Text = CDec(dtrData.Item("ProjectConSettlementPercent"))
                        End If

                        If dtrData.Item("ContractLaborAmount") & "" = "" Then
                            txtLaborAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        Else
                            txtLaborAmt.Text = FormatCurrency(CDec(dtrData.Item("ContractLaborAmount")), CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If

                        If dtrData.Item("ContractExpAmount") & "" = "" Then
                            txtExpAmt.Text = FormatCurrency(0, CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        Else
                            txtExpAmt.Text = FormatCurrency(CDec(dtrData.Item("ContractExpAmount")), CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If

                        txtMangr.Text = dtrData.Item("EmployeeID") & ""
                        ' The old-status hidden field is written only when a status is present, so
                        ' an empty status leaves its previous value.
                        If dtrData.Item("ProjectStatus") <> "" Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbStatus, dtrData.Item("ProjectStatus"))
                            hdnOldProjectStatus.Value = dtrData.Item("ProjectStatus") & ""
                        End If
                        ' The status is also copied into hiddenProjPhase whether or not it was
                        ' empty.
                        hiddenProjPhase.Value = dtrData.Item("ProjectStatus")
                        txtProjPercentComplete.Text = dtrData.Item("PercentComplete") & ""

                        txtPONumber.Text = dtrData.Item("ProjectPONum") & ""

                        ' The cumulative checkbox follows the status alone: only the exact text
                        ' "Main" checks it.
                        If dtrData.Item("ProjectStatus") = "Main" Then
                            chkCumulativeData.Checked = True
                        Else
                            chkCumulativeData.Checked = False
                        End If

                        ' The column text is converted to Boolean by Visual Basic's string rules:
                        ' "True" or "-1" checks the box, and "False" or "0" clears it. A null clears it.
                        chkMSTExcServiceTax.Checked = Not IsDBNull(dtrData.Item("MSTNoItemTax")) AndAlso CBool(dtrData.Item("MSTNoItemTax"))
                        ' The same null guard applies to the four flags below. AndAlso stops CBool
                        ' from running when the column is null.
                        chkMETExcExpenseTax.Checked = Not IsDBNull(dtrData.Item("METNoItemTax")) AndAlso CBool(dtrData.Item("METNoItemTax"))
                        chkExpensePartOfContract.Checked = Not IsDBNull(dtrData.Item("ExpPartofContract")) AndAlso CBool(dtrData.Item("ExpPartofContract"))
                        chkCustInvoiceNo.Checked = Not IsDBNull(dtrData.Item("UseCustomInvNum")) AndAlso CBool(dtrData.Item("UseCustomInvNum"))
                        ChkPCOff.Checked = Not IsDBNull(dtrData.Item("ProjectControlOff")) AndAlso CBool(dtrData.Item("ProjectControlOff"))

                        txtLastInvNo.Text = dtrData.Item("InvNum") & ""
                        txtLastInvNoPrefix.Text = dtrData.Item("InvPrefix") & ""
                        txtLastInvNoSuffix.Text = dtrData.Item("InvPostFix") & ""
                        txtRetainage.Text = dtrData.Item("RetainagePercent") & ""
                        ' Unlike the contract amounts, an empty maximum retainage leaves the box
                        ' blank instead of showing formatted zero.
                        If dtrData.Item("MaxRetainageAmt") & "" = "" Then
                            txtRetainageMaxAmt.Text = ""
                        Else
                            txtRetainageMaxAmt.Text = FormatCurrency(dtrData.Item("MaxRetainageAmt") & "", CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If
                        ' txtMinRetainer is not cleared in the reset phase, so when this column is
                        ' empty the box keeps whatever it held before.
                        If dtrData.Item("MinimumRetainer") & "" <> "" Then
                            txtMinRetainer.Text = FormatCurrency(dtrData.Item("MinimumRetainer") & "", CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If

                        txtFixedFee.Text = dtrData.Item("FixedFee") & ""
                        txtFixedFeePercentage.Text = dtrData.Item("FixedFeePercentage") & ""

                        ' Only the date part is shown. A null start date leaves the box at the
                        ' reset value, which is today's date when pDoReset was true.
                        If IsDBNull(dtrData.Item("ProjectStartDate")) = False Then
                            dtmProjectStartDate = CDate(dtrData.Item("ProjectStartDate"))
                            Try
                                txtStartDay.Text = dtmProjectStartDate.Date
                            Catch exDate As Exception
                            End Try
                        End If
                        ' The due date box is not cleared in the reset phase, so a null due date
                        ' leaves its earlier text in place.
                        If IsDBNull(dtrData.Item("DueDate")) = False Then
                            dtmProjectStartDate = CDate(dtrData.Item("DueDate"))
                            Try
                                txtProjDueDate.Text = dtmProjectStartDate.Date
                            Catch exDate As Exception
                            End Try
                        End If

                        strCellContent = dtrData.Item("ProjectMemo") & ""
                        ' The memo is passed through mdlGProc.CRTF2Text before it is displayed,
                        ' and only when it is non-empty. An empty memo keeps the reset value.
                        If strCellContent.Length > 0 Then txtMemo.Text = mdlGProc.CRTF2Text(strCellContent)
                        strCellContent = dtrData.Item("MessageOnInvoice") & ""
                        If strCellContent.Length > 0 Then txtMenoOnInvoice.Text = mdlGProc.CRTF2Text(strCellContent)

                        ' Each of the four document-type checkboxes is checked only when its type
                        ' column holds exactly "Custom". Null or any other text unchecks it. The
                        ' matching file name is copied only when present.
                        If dtrData.Item("ProjectInvoiceType") IsNot DBNull.Value Then
                            If dtrData.Item("ProjectInvoiceType") = "Custom" Then
                                ddInvType.Checked = True
                            Else
                                ddInvType.Checked = False
                            End If
                        Else
                            ddInvType.Checked = False
                        End If
                        If (dtrData.Item("ProjectInvoiceFile") & "") <> "" Then
                            txtInvFile.Text = dtrData.Item("ProjectInvoiceFile") & ""
                        End If

                        If dtrData.Item("ProjectJointInvType") IsNot DBNull.Value Then
                            If dtrData.Item("ProjectJointInvType") = "Custom" Then
                                ddJointType.Checked = True
                            Else
                                ddJointType.Checked = False
                            End If
                        Else
                            ddJointType.Checked = False
                        End If
                        If (dtrData.Item("ProjectJointInvFile") & "") <> "" Then
                            txtJointFile.Text = dtrData.Item("ProjectJointInvFile") & ""
                        End If

                        If dtrData.Item("ProjectStatementType") IsNot DBNull.Value Then
                            If dtrData.Item("ProjectStatementType") = "Custom" Then
                                ddStatType.Checked = True
                            Else
                                ddStatType.Checked = False
                            End If
                        Else
                            ddStatType.Checked = False
                        End If
                        If (dtrData.Item("ProjectStatementFile") & "") <> "" Then
                            txtStatFile.Text = dtrData.Item("ProjectStatementFile") & ""
                        End If

                        If dtrData.Item("ProjectMIType") IsNot DBNull.Value Then
                            If dtrData.Item("ProjectMIType") = "Custom" Then
                                ddMIType.Checked = True
                            Else
                                ddMIType.Checked = False
                            End If
                        Else
                            ddMIType.Checked = False
                        End If
                        If (dtrData.Item("ProjectMIFile") & "") <> "" Then
                            txtMIFile.Text = dtrData.Item("ProjectMIFile") & ""
                        End If

                        ' A null recurring amount gives a blank box, whereas the reset phase
                        ' writes a formatted zero.
                        If IsDBNull(dtrData.Item("ProjectBillSchedRecurrAmt")) Then
                            mskRecurring.Text = ""
                        Else
                            mskRecurring.Text = FormatCurrency(dtrData.Item("ProjectBillSchedRecurrAmt") & "", CInt(Session("DecimalPlacesForAmounts")), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        End If

                        If IsDBNull(dtrData.Item("ProjectBillSchedFreq")) Then
                            cmbFreq.SelectedValue = ""
                        Else
                            mdlWebUI.gf_HandleMissingComboItem(cmbFreq, dtrData.Item("ProjectBillSchedFreq"))
                        End If

                        ' The row stores only the term ID, so the term's name is looked up and
                        ' used as the combo's value. The ID is wrapped in braces, and for the SQL
                        ' provider in quotes as well. For example, with SQL, an ID abc gives
                        ' TermID = '{abc}'.
                        If IsDBNull(dtrData.Item("TermID")) = False Then
                            If UCase(Session("gs_DataProvider")) = "SQL" Then
                                strSQL = "Select Name from TermsTable where TermID = '{" + dtrData.Item("TermID").ToString() + "}'"
                            Else
                                strSQL = "Select Name from TermsTable where TermID = {" + dtrData.Item("TermID").ToString() + "}"
                            End If
                            Dim strTermName As String
                            strTermName = mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                            ddProjectTerm.SelectedValue = strTermName.ToString()

                        Else

                            ddProjectTerm.SelectedValue = ""
                        End If
                        ' The currency is looked up the same way, and the combo is selected by the
                        ' Country column of the matching CurrencyMultiplier row.
                        If IsDBNull(dtrData.Item("CurrencyID")) = False Then
                            If UCase(Session("gs_DataProvider")) = "SQL" Then
                                strSQL = "Select Country  from CurrencyMultiplier  where CurrencyID= '{" + dtrData.Item("CurrencyID").ToString() + "}'"
                            Else
                                strSQL = "Select Country  from CurrencyMultiplier  where CurrencyID = {" + dtrData.Item("CurrencyID").ToString() + "}"
                            End If
                            Dim strcountry As String
                            strcountry = mdlGDataAccess.gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                            ddProjectCurrency.SelectedValue = strcountry.ToString()
                        Else
                            ddProjectCurrency.SelectedValue = ""
                        End If

                        If IsDBNull(dtrData.Item("BudgetID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbBudget, dtrData.Item("BudgetID"))
                        Else
                            cmbBudget.SelectedValue = ""
                        End If

                        ' The three financial-setting IDs are each selected in their combo and,
                        ' when present, also added to the list after the address parts.
                        If IsDBNull(dtrData.Item("FSID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbFS2, dtrData.Item("FSID"))
                        Else
                            cmbFS2.SelectedValue = ""
                        End If
                        If IsDBNull(dtrData.Item("FSID")) = False Then FSChildNodes.Add(dtrData.Item("FSID"))

                        If IsDBNull(dtrData.Item("FSExpID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbFSExp2, dtrData.Item("FSExpID"))
                        Else
                            cmbFSExp2.SelectedValue = ""
                        End If
                        If IsDBNull(dtrData.Item("FSExpID")) = False Then FSChildNodes.Add(dtrData.Item("FSExpID"))

                        If IsDBNull(dtrData.Item("FSID2")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbDFS2, dtrData.Item("FSID2"))
                        Else
                            cmbDFS2.SelectedValue = ""
                        End If
                        If IsDBNull(dtrData.Item("FSID2")) = False Then FSChildNodes.Add(dtrData.Item("FSID2"))

                        If IsDBNull(dtrData.Item("EstimateID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(ddlEstimate, dtrData.Item("EstimateID"))
                        Else
                            ddlEstimate.SelectedValue = ""
                        End If

                        txtProfileCode.Text = dtrData.Item("ProfileCode") & ""

                        If IsDBNull(dtrData.Item("CliConID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(cmbContact2, dtrData.Item("CliConID"))
                        Else
                            cmbContact2.SelectedValue = ""
                        End If

                        ' A null or empty retainer shows as 0, and anything else as its decimal
                        ' value in plain text.
                        If dtrData.Item("ProjectConRetainer") & "" = "" Then
                            mskRetainerAmt.Text = 0
                        Else
                            mskRetainerAmt.Text = CDec(dtrData.Item("ProjectConRetainer"))
                        End If

                        If dtrData.Item("DelayFSTriggerValue") & "" = "" Then
                            txtTriggerValue.Text = 0
                        Else
                            txtTriggerValue.Text = CDbl(dtrData.Item("DelayFSTriggerValue"))
                        End If
                        ' Stored trigger types from 0 upward are shifted up by one position in the
                        ' list, so 0 selects index 1 and 2 selects index 3. A negative value is
                        ' used as the index as it stands. A null leaves the selection from the
                        ' reset phase.
                        If IsDBNull(dtrData.Item("DelayFSTriggerType")) = False Then
                            If dtrData.Item("DelayFSTriggerType") >= 0 Then
                                ddlTriggerType.SelectedIndex = dtrData.Item("DelayFSTriggerType") + 1
                            Else
                                ddlTriggerType.SelectedIndex = dtrData.Item("DelayFSTriggerType")
                            End If
                        End If
                        If IsDBNull(dtrData.Item("ProjectIsPhase")) = False Then
                            chkProjectIsPhase.Checked = CBool(dtrData.Item("ProjectIsPhase"))
                        Else
                            chkProjectIsPhase.Checked = False
                        End If
                        txtProjPhase.Text = dtrData.Item("ParentProjectID") & ""
                        txtPhaseDescription.Text = dtrData.Item("PhaseDescription") & ""
                        ' The phase percent is written without rounding or formatting, and a null
                        ' shows as 0.
                        If IsDBNull(dtrData.Item("PhasePercent")) = False Then
                            txtPhasePercent.Text = dtrData.Item("PhasePercent")
                        Else
                            txtPhasePercent.Text = 0
                        End If
                        ' Each flag from here down to the invoice-link flags follows one rule: a
                        ' null column unchecks the box, otherwise CBool of the column decides.
                        If IsDBNull(dtrData.Item("SendInvToContact")) = False Then
                            SendInvoiceToContacts.Checked = CBool(dtrData.Item("SendInvToContact"))
                        Else
                            SendInvoiceToContacts.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("SkipTEEval")) = False Then
                            chkSkipTEEval.Checked = CBool(dtrData.Item("SkipTEEval"))
                        Else
                            chkSkipTEEval.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("SkipELEval")) = False Then
                            chkSkipELEval.Checked = CBool(dtrData.Item("SkipELEval"))
                        Else
                            chkSkipELEval.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("StopatLimit")) = False Then
                            chkStopatLimit.Checked = CBool(dtrData.Item("StopatLimit"))
                        Else
                            chkStopatLimit.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("PreventTEEL")) = False Then
                            chkUnPostTEEL.Checked = CBool(dtrData.Item("PreventTEEL"))
                        Else
                            chkUnPostTEEL.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("PreventEL")) = False Then
                            chkUnPostEL.Checked = CBool(dtrData.Item("PreventEL"))
                        Else
                            chkUnPostEL.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("ShowGST")) = False Then
                            chkShowGSTOnInvoices.Checked = CBool(dtrData.Item("ShowGST"))
                        Else
                            chkShowGSTOnInvoices.Checked = False
                        End If
                        ' For a loaded project a null here unchecks the box, which replaces the
                        ' settings-based default that the reset phase applied.
                        If IsDBNull(dtrData.Item("ShowACTSummary")) = False Then
                            ChkShowAccountSummaryOnInvoices.Checked = CBool(dtrData.Item("ShowACTSummary"))
                        Else
                            ChkShowAccountSummaryOnInvoices.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("TEMemoRequired")) = False Then
                            chkTEMemoRequired.Checked = CBool(dtrData.Item("TEMemoRequired"))
                        Else
                            chkTEMemoRequired.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("ELMemoRequired")) = False Then
                            chkELMemoRequired.Checked = CBool(dtrData.Item("ELMemoRequired"))
                        Else
                            chkELMemoRequired.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("UseProjectMemoOnInv")) = False Then
                            chkProjectMemo.Checked = CBool(dtrData.Item("UseProjectMemoOnInv"))
                        Else
                            chkProjectMemo.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("AlwaysInBR")) = False Then
                            chkAlwaysShowBR.Checked = CBool(dtrData.Item("AlwaysInBR"))
                        Else
                            chkAlwaysShowBR.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("ACRateSwitch")) = False Then
                            chkACRateSwitch.Checked = CBool(dtrData.Item("ACRateSwitch"))
                        Else
                            chkACRateSwitch.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("Use_ACfromBudgetOnly")) = False Then
                            chkUse_ACfromBudgetOnly.Checked = CBool(dtrData.Item("Use_ACfromBudgetOnly"))
                        Else
                            chkUse_ACfromBudgetOnly.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("Use_ECfromBudgetOnly")) = False Then
                            chkUse_ECfromBudgetOnly.Checked = CBool(dtrData.Item("Use_ECfromBudgetOnly"))
                        Else
                            chkUse_ECfromBudgetOnly.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("Use_EmpfromBudgetOnly")) = False Then
                            chkUseEmpfromBudg.Checked = CBool(dtrData.Item("Use_EmpfromBudgetOnly"))
                        Else
                            chkUseEmpfromBudg.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("Email_Invoice")) = False Then
                            chkEmail_Invoice.Checked = CBool(dtrData.Item("Email_Invoice"))
                        Else
                            chkEmail_Invoice.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("Joint_Invoice")) = False Then
                            chkJoint_Invoice.Checked = CBool(dtrData.Item("Joint_Invoice"))
                        Else
                            chkJoint_Invoice.Checked = False
                        End If


                        If IsDBNull(dtrData.Item("AutoApproveTE")) = False Then
                            chkautoappTE.Checked = CBool(dtrData.Item("AutoApproveTE"))
                        Else
                            chkautoappTE.Checked = False
                        End If

                        If IsDBNull(dtrData.Item("AutoApproveEL")) = False Then
                            chkautoappEL.Checked = CBool(dtrData.Item("AutoApproveEL"))
                        Else
                            chkautoappEL.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("LinkTEToInvoices")) = False Then
                            chkTElnkInv.Checked = CBool(dtrData.Item("LinkTEToInvoices"))
                        Else
                            chkTElnkInv.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("LinkELToInvoices")) = False Then
                            chkELlnkInv.Checked = CBool(dtrData.Item("LinkELToInvoices"))
                        Else
                            chkELlnkInv.Checked = False
                        End If
                        ' Both tax values show as 0 when null or empty. When present, the raw
                        ' column value, not the converted text, is added to the list.
                        If dtrData.Item("MainServiceTax") & "" = "" Then
                            MainServiceTax.Text = 0
                        Else
                            MainServiceTax.Text = CDbl(dtrData.Item("MainServiceTax"))
                        End If
                        If IsDBNull(dtrData.Item("MainServiceTax")) = False Then FSChildNodes.Add(dtrData.Item("MainServiceTax"))

                        If dtrData.Item("MainExpenseTax") & "" = "" Then
                            MainExpenseTax.Text = 0
                        Else
                            MainExpenseTax.Text = CDbl(dtrData.Item("MainExpenseTax"))
                        End If
                        If IsDBNull(dtrData.Item("MainExpenseTax")) = False Then FSChildNodes.Add(dtrData.Item("MainExpenseTax"))

                        ' The interest rate and interest days are added to the list when present,
                        ' after the two tax values.
                        If IsDBNull(dtrData.Item("ProjectIRate")) = False Then FSChildNodes.Add(dtrData.Item("ProjectIRate"))

                        ' The rate goes through gf_ConvertUSNumToGlobalDecimal before display, and
                        ' the empty-string concatenation makes the result text.
                        txtInterestMonthly.Text = gf_ConvertUSNumToGlobalDecimal(dtrData.Item("ProjectIRate")) & ""
                        txtInterestDays.Text = dtrData.Item("ProjectIRateDays") & ""
                        If IsDBNull(dtrData.Item("ProjectIRateDays")) = False Then FSChildNodes.Add(dtrData.Item("ProjectIRateDays"))


                        txtOther5.Text = dtrData.Item("ProjectOther5") & ""
                        txtOther6.Text = dtrData.Item("ProjectOther6") & ""
                        txtOther7.Text = dtrData.Item("ProjectOther7") & ""
                        ls_ProjectOther5.Value = txtOther5.Text
                        ls_ProjectOther6.Value = txtOther6.Text
                        ls_ProjectOther7.Value = txtOther7.Text

                        ' Each of the four account combos follows the same rule. A stored ID is
                        ' selected and kept in ViewState as the old value. A null selects the
                        ' first item and stores an empty string, so the old value is never null.
                        If IsDBNull(dtrData.Item("IncomeAccountID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(ddIncomeAccount, dtrData.Item("IncomeAccountID"))
                            ViewState("OldIncomeAccountID") = dtrData.Item("IncomeAccountID")
                        Else
                            ddIncomeAccount.SelectedIndex = 0
                            ViewState("OldIncomeAccountID") = String.Empty
                        End If

                        If IsDBNull(dtrData.Item("ExpenseAccountID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(ddExpenseAccount, dtrData.Item("ExpenseAccountID"))
                            ViewState("OldExpenseAccountID") = dtrData.Item("ExpenseAccountID")
                        Else
                            ddExpenseAccount.SelectedIndex = 0
                            ViewState("OldExpenseAccountID") = String.Empty
                        End If

                        If IsDBNull(dtrData.Item("ARAccountID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(ddAccountsReceivable, dtrData.Item("ARAccountID"))
                            ViewState("OldARAccountID") = dtrData.Item("ARAccountID")
                        Else
                            ddAccountsReceivable.SelectedIndex = 0
                            ViewState("OldARAccountID") = String.Empty
                        End If

                        If IsDBNull(dtrData.Item("LiabilityAccountID")) = False Then
                            mdlWebUI.gf_HandleMissingComboItem(ddRetLiabilityAcct, dtrData.Item("LiabilityAccountID"))
                            ViewState("OldLiabilityAccountID") = dtrData.Item("LiabilityAccountID")
                        Else
                            ddRetLiabilityAcct.SelectedIndex = 0
                            ViewState("OldLiabilityAccountID") = String.Empty
                        End If

                        ' A class is used only when it is present and gf_IsClassFound confirms it.
                        ' Otherwise the first list item is selected and the old class is stored as
                        ' empty.
                        If (IsDBNull(dtrData.Item("ClassID")) = False AndAlso gf_IsClassFound(dtrData.Item("ClassID").ToString)) Then
                            Me.hdnOldClassID.Value = dtrData.Item("ClassID").ToString
                            ' An inactive class is not selected in the combo. Its name is shown in
                            ' a separate text box that is made writable only while its text is
                            ' set, then locked again.
                            If gf_IsClassInActive(dtrData.Item("ClassID").ToString) Then
                                Me.txtInactiveClass.Visible = True
                                Me.txtInactiveClass.ReadOnly = False
                                Me.txtInactiveClass.Text = gf_GetClassName(dtrData.Item("ClassID").ToString)
                                Me.txtInactiveClass.ReadOnly = True
                            Else
                                mdlWebUI.gf_HandleMissingComboItem(ddClassList, dtrData.Item("ClassID").ToString)
                                Me.txtInactiveClass.Visible = False
                                Me.txtInactiveClass.ReadOnly = True
                            End If
                            ' The raw ClassID is kept in ViewState, while hdnOldClassID holds its
                            ' string form.
                            ViewState("OldClassID") = dtrData.Item("ClassID")
                        Else
                            ddClassList.SelectedIndex = 0
                            ViewState("OldClassID") = String.Empty
                        End If

                        ' The two control-limit checkboxes follow the same null-means-unchecked
                        ' rule. Both were also unchecked at the very start of the reset phase.
                        If IsDBNull(dtrData.Item("StopatCtrlHrs")) = False Then
                            chkCtrlHrs.Checked = CBool(dtrData.Item("StopatCtrlHrs"))
                        Else
                            chkCtrlHrs.Checked = False
                        End If
                        If IsDBNull(dtrData.Item("StopatCtrlExp")) = False Then
                            chkCtrlUnits.Checked = CBool(dtrData.Item("StopatCtrlExp"))
                        Else
                            chkCtrlUnits.Checked = False
                        End If

                        ' The NoTax column is turned into text and then into Boolean by implicit
                        ' conversion under the same string rules as the other flags.
                        chkTaxExempted.Checked = dtrData.Item("NoTax") & ""
                        Session("CheckSameAsClient") = "0"

                        ' Only a "Main" project shows the collected values. The list is bound in
                        ' the order they were added, for example street, city, the FSID value,
                        ' then the tax values. For any other status the collection is emptied, and
                        ' the list is not rebound.
                        If dtrData.Item("ProjectStatus") = "Main" Then
                            ddHddAddLst.DataSource = FSChildNodes
                            ddHddAddLst.DataBind()
                        Else
                            FSChildNodes.Clear()
                        End If

                    End While

                Catch ex As Exception
                    ' When an error occurs, the controls already set for the row keep their new
                    ' values and the rest keep their old ones. The error goes to
                    ' gp_LogExceptionHandler and is not thrown to the caller.
                    gp_LogExceptionHandler(ex)
                Finally
                    ' The reader is closed here whether the loop finished or threw, so a failed
                    ' load does not leave it open.
                    mdlGProc.gp_CloseReader(dtrData)
                    strSQL = Nothing
                    dtmProjectStartDate = Nothing
                    strCellContent = Nothing
                End Try
            End If


        End If

    End Sub

#End Region

End Class
