Imports System.Data.OleDb
Imports System.Web


Partial Public Class Project_ProjectEdit
    Inherits BasePage
#Region "Save Record"
    ''' <summary>
    ''' This saves a new project. It validates the entry, fills blanks from client and global
    ''' defaults, inserts one row, updates group and employee access, logs the change and reopens
    ''' the page. Any exit before the insert writes nothing.
    ''' </summary>
    Private Sub fp_SaveRecord()
        Dim lsProjectID As String = String.Empty
        Dim cbProjects As OleDbCommandBuilder
        Dim lsSelect As String
        Dim drProjects As DataRow

        Dim lsClientQuery As String
        Dim drClientReader As IDataReader = Nothing
        Dim lsMSTax As String
        Dim lsMETax As String
        Dim lbAutoPostTE As Boolean
        Dim lbAutoPostEL As Boolean
        Dim liSkipNegEval As Integer
        Dim lsDocCaption As String
        Dim ldt As DataTable
        Dim lsTestName As String
        Dim liInterestDays As Short
        Try
            ' On a partial entry, only the code and phase inputs are shown again, and nothing is
            ' saved.
            If Me.ff_IsPartialEntry = True Then
                lblID.Visible = False
                btnCreatePhase.Visible = False
                txtCode.Visible = True
                txtPhase.Visible = True
                txtCode.Focus()
                Exit Sub
            End If
            fp_defaultValues()

            lsSelect = ""
            ' The project ID is code and phase joined by a colon. For example, code 1001 and phase
            ' 01 give "1001:01", and an empty phase gives "1001:".
            lsProjectID = txtCode.Text & ":" & txtPhase.Text

            ' A duplicate ID stops the save before any defaults are read from the database.
            If ff_IsDuplicateProjectID(lsProjectID, True) = True Then Exit Sub


            If objCustomUIProject.ValidateOtherFieldsForTypes(Me.Page) = False Then
                Exit Sub
            End If
            ' The ID goes into the session before the recurring and invoice-length checks. If one
            ' of those checks exits, Session("ProjectID") and lblID keep the new ID although no
            ' row was written.
            Session("ProjectID") = lsProjectID
            lblID.Text = Session("ProjectID")

            '+++IF+++ Text is Client Address was selected, then store the client address 
            'in current project address
            If ChkSameasClient.Checked Then
                fp_UseClientAddress()
            End If
            ' The default is used only when the field is exactly "0", so a blank field is not
            ' defaulted. A setting of zero leaves "0" in place.
            If txtInterestMonthly.Text = "0" Then
                Dim ldFinaInterestRate As Decimal = gf_ConvertUSNumToGlobalDecimal(gf_GetSettings(Session("cnGlobal"), "MODULE_INTEREST_RATE", "1.5", False, "", False))
                If ldFinaInterestRate <> 0 Then
                    'default the monthly business interest rate text
                    txtInterestMonthly.Text = ldFinaInterestRate
                End If
            End If
            'default the grace days from the selected term or from the settings
            If ddProjectTerm.SelectedValue.ToString <> "" Then
                lsSelect = "SELECT TermID FROM TermsTable WHERE Name = '" & ddProjectTerm.SelectedValue.Replace("'", "''") & "'"
                Dim lsTermID As String = gf_ExecuteQueryScalar(lsSelect, Session("cnGlobal"))
                txtInterestDays.Text = gf_GetGraceDays(lsTermID)
            ElseIf txtInterestDays.Text = "0" Then
                ' The setting is stored in a Short, so its value must be a whole number from
                ' -32768 to 32767. Otherwise the conversion fails and the outer handler stops the
                ' save.
                liInterestDays = gf_GetSettings(Session("cnGlobal"), "MODULE_INTEREST_DAYS", "45", False, "", False)
                If liInterestDays <> 0 Then
                    txtInterestDays.Text = liInterestDays
                End If
            End If
            fp_UseClientTaxExp()
            '****************************************************************
            If cmbContractType.SelectedValue.ToString = "Recurring" Or cmbContractType.SelectedValue.ToString = "Recurring With Cap" Or cmbContractType.SelectedValue.ToString = "Recurring + Expense" Or cmbContractType.SelectedValue.ToString = "Recurring + Hourly" Then
                If (mskRecurring.Text = "0" Or mskRecurring.Text = "" Or cmbFreq.Text = "") Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','The contract type selected is Recurring type. Please select the recurring amount and frequency at which you like to bill on the billing tab.' ); </script>")
                    Exit Sub
                End If
            End If
            Dim lsActiveStatus As String = String.Empty
            ' The Main status only shows a warning. The save still continues.
            If cmbStatus.SelectedValue = "Main" Then
                lsActiveStatus = "If you assign the status Main to a " & Session("gs_Project_CusLabels_0") & ", you will"
                lsActiveStatus = lsActiveStatus & " not be able to record time and expenses against this " & Session("gs_Project_CusLabels_0") & " ID."
                lsActiveStatus = lsActiveStatus & " See help file for more information for phased " & Session("gs_Project_CusLabels_0") & "s."
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & lsActiveStatus & "'); </script>")
            End If

            If chkCustInvoiceNo.Checked = True And txtLastInvNo.Text = "" Then
                Dim lsLastInvNum As String = String.Empty
                lsLastInvNum = Session("LastInvNum").ToString().Trim()
                If Session("LastInvNum").ToString().Trim() <> "" Then
                    txtLastInvNo.Text = lsLastInvNum.Substring(lsLastInvNum.LastIndexOf("{") + 1, lsLastInvNum.LastIndexOf("}") - lsLastInvNum.LastIndexOf("{") - 1)
                End If
            End If

            'Get the client's two defaults from the client table
            '*** MSTax and METax
            lsClientQuery = "SELECT MainServiceTax, MainExpenseTax FROM Client WHERE ClientID = '" & txtClientAjax.Text.Replace("'", "''") & "'"

            ' Each client tax fills the project tax when the project field is blank. It also
            ' replaces a project tax of zero when the client tax is above zero. For example,
            ' project "0" and client "7.5" give 7.5, while project "0" and client "0" stay 0. Read
            ' errors are logged and the save goes on.
            Try
                drClientReader = gf_ExecuteReader(lsClientQuery, Session("cnGlobal"))
                If drClientReader.Read Then
                    'default the client's main service tax to the project record is possible
                    lsMSTax = drClientReader.Item("MainServiceTax") & ""
                    If lsMSTax = "" Then
                        lsMSTax = "0"
                    End If
                    If MainServiceTax.Text.Trim <> "" Then
                        If gf_ConvertUSNumToGlobalDecimal(MainServiceTax.Text) = 0 AndAlso gf_ConvertUSNumToGlobalDecimal(lsMSTax) > 0 Then
                            MainServiceTax.Text = lsMSTax
                        End If
                    Else
                        MainServiceTax.Text = lsMSTax
                    End If
                    'default the client's main expense tax to the project record is possible
                    lsMETax = drClientReader.Item("MainExpenseTax") & ""
                    If lsMETax = "" Then
                        lsMETax = "0"
                    End If
                    If MainExpenseTax.Text.Trim <> "" Then
                        If gf_ConvertUSNumToGlobalDecimal(MainExpenseTax.Text) = 0 AndAlso gf_ConvertUSNumToGlobalDecimal(lsMETax) > 0 Then
                            MainExpenseTax.Text = lsMETax
                        End If
                    Else
                        MainExpenseTax.Text = lsMETax
                    End If
                End If
                gp_CloseReader(drClientReader)

            Catch ex As Exception
                gp_LogExceptionHandler(ex, False, "")
            Finally
                gp_CloseReader(drClientReader)
            End Try
            'Determine how to handles the AutoPostTE
            'Get two settings FORMBILLINFO_AUTOPOST_ENTRY and FORMBILLINFO_AUTOPOST_ENTRY_DEF
            Try

                ' A ticked box is kept. An unticked box takes the global FRMTIMECARD_AUTOPOST
                ' setting, which can tick it. Any error in this block is swallowed, and the
                ' checkboxes keep their current state.
                If chkautoappTE.Checked Then
                Else
                    lbAutoPostTE = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMTIMECARD_AUTOPOST", "0", False, "", False)
                    If lbAutoPostTE = True Then
                        chkautoappTE.Checked = True
                    Else
                        chkautoappTE.Checked = False
                    End If
                End If
                'get the setting for AutoPostEL
                If chkautoappEL.Checked Then
                Else
                    lbAutoPostEL = gf_GetSettings(HttpContext.Current.Session("cnGlobal"), "FRMEXPLOG_AUTOPOST", "0", False, "", False)
                    If lbAutoPostEL = True Then
                        chkautoappEL.Checked = True
                    Else
                        chkautoappEL.Checked = False
                    End If
                End If
                ' CBool converted to Integer gives -1 for True, so the test below is non-zero
                ' rather than equal to 1. This setting can only turn the skip flags on. It never
                ' clears a box the user ticked.
                liSkipNegEval = CBool(gf_GetSettings(Session("cnGlobal"), "FRMTIMECARD_SKIP_EVAL", "0", False, "", False))
                If chkSkipTEEval.Checked = False AndAlso liSkipNegEval <> 0 Then
                    chkSkipTEEval.Checked = True
                End If
                If chkSkipELEval.Checked = False AndAlso liSkipNegEval <> 0 Then
                    chkSkipELEval.Checked = True
                End If
            Catch ex As Exception

            End Try

            '****************************************************************

            'check the validation on the last invoice
            lsDocCaption = txtLastInvNo.Text & txtLastInvNoPrefix.Text & txtLastInvNoSuffix.Text
            ' The limit applies to number, prefix and suffix together. For example, 90 + 3 + 3 =
            ' 96 characters is rejected.
            If lsDocCaption.Length > 95 Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','Last Invoice Number exceeds its maximum limit,please specify number within limits.' ); </script>")
                Exit Sub
            End If

            ' The WHERE 1 = 2 filter returns no rows but still fills dtProjects with the Project
            ' columns. NewRow then gets every field, and the command builder can derive an INSERT
            ' from this single-table select.
            lsSelect = "SELECT Project.* FROM Project WHERE 1 = 2 ;"
            Dim cboProjects As OleDbDataAdapter = New OleDbDataAdapter(lsSelect, CType(Session("CnGlobal"), OleDbConnection))
            Dim dtProjects As New DataTable
            ' The builder must be attached to cboProjects before Update runs, because Update takes
            ' its INSERT command from the builder.
            cbProjects = New OleDbCommandBuilder(cboProjects)
            cboProjects.Fill(dtProjects)
            drProjects = dtProjects.NewRow
            'Handle Dates
            Dim dtDate As DateTime
            Dim dtStartDate As DateTime
            ' An empty date is stored as DBNull. Otherwise the text is parsed with the server
            ' culture, and unparsable text throws to the outer handler, so nothing is saved.
            If txtStartDay.Text.Length < 1 Then
                drProjects("ProjectStartDate") = DBNull.Value
            Else
                dtDate = CType(txtStartDay.Text, Date)
                dtStartDate = gf_ConvertDateToString(dtDate.Day, dtDate.Month, dtDate.Year)
                drProjects("ProjectStartDate") = dtStartDate
            End If
            If txtProjDueDate.Text.Length < 1 Then
                drProjects("DueDate") = DBNull.Value
            Else
                dtDate = CType(txtProjDueDate.Text, Date)
                dtStartDate = gf_ConvertDateToString(dtDate.Day, dtDate.Month, dtDate.Year)
                drProjects("DueDate") = dtStartDate
            End If
            ' LastUpdated is stored in UTC, converted from the server's local time zone.
            drProjects("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)


            drProjects("ProjectID") = Session("ProjectID").ToString.Trim
            drProjects("ProjectCode") = gf_ValidateConstraints(txtCode.Text.Trim, "String")
            drProjects("ProjectPhase") = gf_ValidateConstraints(txtPhase.Text.Trim, "String")
            drProjects("ProjectName") = gf_ValidateConstraints(txtName.Text.Trim, "String")
            drProjects("ProjectStreet") = gf_ValidateConstraints(txtStreet.Text.Trim, "String")
            drProjects("ProjectStreet2") = gf_ValidateConstraints(txtStreet2.Text.Trim, "String")
            drProjects("ProjectCity") = gf_ValidateConstraints(txtCity.Text.Trim, "String")
            drProjects("ProjectState") = gf_ValidateConstraints(txtState.Text.Trim, "String")

            drProjects("ProjectZip") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtZip.Text, True), "String")
            drProjects("ProjectCountry") = gf_ValidateConstraints(txtCountry.Text.Trim, "String")
            drProjects("ClientID") = gf_ValidateConstraints(txtClientAjax.Text.Trim, "String")
            drProjects("EmployeeID") = gf_ValidateConstraints(txtMangr.Text.Trim, "String")
            drProjects("ProjectMemo") = gf_ValidateConstraints(txtMemo.Text, "String")
            ' The client's message on invoice is copied only when the project field is blank.
            If txtMenoOnInvoice.Text.Trim = String.Empty Then
                lsSelect = "SELECT MessageOnInvoice FROM Client WHERE ClientID='" & txtClientAjax.Text.Replace("'", "''") & "'"
                Dim lsClientMsgOnInvoice As String = String.Empty
                lsClientMsgOnInvoice = gf_ExecuteQueryScalar(lsSelect, HttpContext.Current.Session("cnGlobal"))
                If Not String.IsNullOrEmpty(lsClientMsgOnInvoice) Then
                    txtMenoOnInvoice.Text = lsClientMsgOnInvoice
                End If
            End If
            If txtMenoOnInvoice.Text.Length > 255 Then
                Dim lsMsgOnInvoice As String
                lsMsgOnInvoice = txtMenoOnInvoice.Text
                ' Text longer than 255 characters is cut to its first 255 characters.
                txtMenoOnInvoice.Text = lsMsgOnInvoice.Substring(0, 255)
            End If
            drProjects("MessageOnInvoice") = gf_ValidateConstraints(gf_CleanString(txtMenoOnInvoice.Text), "String")
            drProjects("DelayFSTriggerValue") = gf_ValidateConstraints(txtTriggerValue.Text, "String")
            drProjects("MSTNoItemTax") = CInt(chkMSTExcServiceTax.Checked)
            drProjects("METNoItemTax") = CInt(chkMETExcExpenseTax.Checked)
            drProjects("ExpPartofContract") = CInt(chkExpensePartOfContract.Checked)
            drProjects("UseCustomInvNum") = CInt(chkCustInvoiceNo.Checked)
            drProjects("ProjectControlOff") = CInt(ChkPCOff.Checked)
            drProjects("TEMemoRequired") = CInt(chkTEMemoRequired.Checked)
            drProjects("ELMemoRequired") = CInt(chkELMemoRequired.Checked)

            drProjects("ShowGST") = CInt(chkShowGSTOnInvoices.Checked)
            drProjects("ShowACTSummary") = CInt(ChkShowAccountSummaryOnInvoices.Checked)

            drProjects("InvNum") = gf_ValidateConstraints(txtLastInvNo.Text, "String")
            drProjects("InvPrefix") = gf_ValidateConstraints(txtLastInvNoPrefix.Text, "String")
            drProjects("InvPostFix") = gf_ValidateConstraints(txtLastInvNoSuffix.Text, "String")

            ' Blank numeric fields are written back as 0, so the reopened page shows the value
            ' that was stored.
            If txtRetainage.Text = "" Then
                txtRetainage.Text = 0
            End If
            If txtRetainageMaxAmt.Text = "" Then
                txtRetainageMaxAmt.Text = FormatNumber(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            drProjects("RetainagePercent") = CType(txtRetainage.Text, Double)
            ' FormatNumber rounds to the session's decimal places. For example, 12.346 with 2
            ' places becomes 12.35.
            drProjects("MaxRetainageAmt") = FormatNumber(CType(txtRetainageMaxAmt.Text, Double), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            If txtMinRetainer.Text = "" Then
                drProjects("MinimumRetainer") = FormatNumber(0.0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            Else
                drProjects("MinimumRetainer") = FormatNumber(CType(txtMinRetainer.Text, Double), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            If txtFixedFee.Text = "" Then
                txtFixedFee.Text = 0
            End If
            drProjects("FixedFee") = CType(txtFixedFee.Text, Double)

            If txtFixedFeePercentage.Text = "" Then
                txtFixedFeePercentage.Text = 0
            End If
            drProjects("FixedFeePercentage") = CType(txtFixedFeePercentage.Text, Double)

            'collect the DF trigger information
            If ddlTriggerType.SelectedIndex > 0 Then
                drProjects("DelayFSTriggerType") = ddlTriggerType.SelectedIndex - 1
            Else
                drProjects("DelayFSTriggerType") = DBNull.Value
            End If
            If cmbContractType.SelectedValue <> "" Then
                gf_HandleMissingComboItem(cmbContractType, cmbContractType.SelectedValue, False, True)
            End If
            drProjects("ProjectConType") = cmbContractType.SelectedValue
            drProjects("ProjectStatus") = cmbStatus.SelectedValue
            Session("ProjectStatus") = cmbStatus.SelectedValue
            If Not IsDBNull(txtProjPercentComplete.Text) Then
                drProjects("PercentComplete") = txtProjPercentComplete.Text
            End If
            ' A selected term is looked up by name. With none selected, the client's TermID is
            ' used, wrapped in braces. Lookup errors are ignored, and TermID is then left unset.
            If ddProjectTerm.SelectedValue.ToString <> "" Then
                lsSelect = "SELECT TermID FROM TermsTable WHERE Name = '" & ddProjectTerm.SelectedValue.Replace("'", "''") & "'"
                Dim lsTermID As String = gf_ExecuteQueryScalar(lsSelect, Session("cnGlobal"))
                drProjects("TermID") = lsTermID
            Else
                'get client term id
                'added for issue 10775
                Try
                    lsTestName = "SELECT  TermID, CurrencyID "
                    lsTestName &= "FROM Client WHERE ClientID = '" & Trim(txtClientAjax.Text).Replace("'", "''") & "';"
                    ldt = New DataTable
                    ldt = gf_GetDataTable(Session("cnGlobal"), lsTestName, 1, 10, 10, True)
                    If ldt.Rows.Count > 0 Then
                        'if null 
                        If Not IsDBNull(ldt.Rows(0).Item("TermID")) Then
                            If UCase(Session("gs_DataProvider")) = "SQL" Then
                                drProjects("TermID") = "{" & ldt.Rows(0).Item("TermID").ToString & "}"
                            Else
                                drProjects("TermID") = "{" & ldt.Rows(0).Item("TermID").ToString & "}"
                            End If
                        End If
                    End If
                Catch ex As Exception
                    'do nothing
                    'added for issue 10775
                End Try

            End If
            ' The currency follows the same rule as the term: the selected country's CurrencyID,
            ' else the client's CurrencyID in braces. Errors leave the field unset.
            If ddProjectCurrency.SelectedValue.ToString <> "" Then
                lsSelect = "SELECT CurrencyID FROM CurrencyMultiplier WHERE Country = '" & ddProjectCurrency.SelectedValue.Replace("'", "''") & "'"
                Dim lsCurrencyID As String = gf_ExecuteQueryScalar(lsSelect, Session("cnGlobal"))
                drProjects("CurrencyID") = lsCurrencyID
            Else
                'get client currency id
                'added for issue 10775
                Try
                    lsTestName = "SELECT   CurrencyID "
                    lsTestName &= "FROM Client WHERE ClientID = '" & Trim(txtClientAjax.Text).Replace("'", "''") & "';"
                    ldt = New DataTable
                    ldt = gf_GetDataTable(Session("cnGlobal"), lsTestName, 1, 10, 10, True)
                    If ldt.Rows.Count > 0 Then
                        'if null 
                        If Not IsDBNull(ldt.Rows(0).Item("CurrencyID")) Then

                            If UCase(Session("gs_DataProvider")) = "SQL" Then
                                drProjects("CurrencyID") = "{" & ldt.Rows(0).Item("CurrencyID").ToString & "}"
                            Else
                                drProjects("CurrencyID") = "{" & ldt.Rows(0).Item("CurrencyID").ToString & "}"
                            End If
                        End If
                    End If
                Catch ex As Exception
                    'added for issue 10775
                End Try

            End If
            Try

                ' The contract amount is derived from the parent phase project and replaces any
                ' typed amount. For example, 25 percent of a parent contract of 8,000 gives 2,000,
                ' rounded to the session's decimal places. Any failure is ignored and the typed
                ' amount stays.
                If Val(txtPhasePercent.Text) > 0 Then
                    lsSelect = "SELECT Project.ProjectConAmt FROM Project WHERE ProjectID = '" & txtProjPhase.Text.Replace("'", "''") & "'"
                    Dim lsConAmount As Double = gf_ExecuteQueryScalar(lsSelect, HttpContext.Current.Session("cnGlobal"), "Double")
                    txtContractAmt.Text = Decimal.Round(CDec(txtPhasePercent.Text * lsConAmount / 100), CInt(Session("DecimalPlacesForAmounts")))


                End If
            Catch ex As Exception
                'Do nothing
            End Try

            If txtContractAmt.Text <> "" And IsNumeric(Val(txtContractAmt.Text)) Then
                drProjects("ProjectConAmt") = FormatNumber(CType(txtContractAmt.Text, Decimal), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            If txtProjectSettelementAmt.Text <> "" And IsNumeric(Val(txtProjectSettelementAmt.Text)) Then
                drProjects("ProjectConSettlementPercent") = Val(txtProjectSettelementAmt.Text)
            End If

            If txtLaborAmt.Text <> "" And IsNumeric(Val(txtLaborAmt.Text)) Then
                drProjects("ContractLaborAmount") = FormatNumber(CType(txtLaborAmt.Text, Decimal), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            If txtExpAmt.Text <> "" And IsNumeric(Val(txtExpAmt.Text)) Then
                drProjects("ContractExpAmount") = FormatNumber(CType(txtExpAmt.Text, Decimal), HttpContext.Current.Session("DecimalPlacesForAmounts"))
            End If
            If mskRetainerAmt.Text <> "" And IsNumeric(Val(mskRetainerAmt.Text)) Then
                drProjects("ProjectConRetainer") = Val(mskRetainerAmt.Text)
            End If
            drProjects("ProjectOther1") = gf_ValidateConstraints(txtOther1.Text, "String")
            drProjects("ProjectOther2") = gf_ValidateConstraints(txtOther2.Text, "String")
            drProjects("ProjectOther3") = gf_ValidateConstraints(txtOther3.Text, "String")
            drProjects("ProjectOther4") = gf_ValidateConstraints(txtOther4.Text, "String")
            drProjects("ProjectPONum") = gf_ValidateConstraints(txtPONumber.Text, "String")
            drProjects("ProfileCode") = gf_ValidateConstraints(txtProfileCode.Text, "String")
            If cmbBudget.SelectedValue = "" Then
                gf_HandleMissingComboItem(cmbBudget, cmbBudget.SelectedValue, False, True)
            End If
            drProjects("BudgetID") = gf_ValidateConstraints(cmbBudget.SelectedValue, "String")


            drProjects("CliConID") = gf_ValidateConstraints(cmbContact2.SelectedValue, "String")

            ' A blank finance-charge choice takes the client's FSID. The client's value must exist
            ' in the list, because setting SelectedValue to a missing item throws, and the outer
            ' handler then stops the save.
            If cmbFS2.SelectedValue = "" Then

                lsClientQuery = gf_ExecuteQueryScalar("SELECT FSID FROM Client WHERE ClientID = '" & txtClientAjax.Text.Trim().Replace("'", "''") & "';", Session("cnGlobal"))
                If lsClientQuery <> "" Then
                    cmbFS2.SelectedValue = lsClientQuery
                End If
                drProjects("FSID") = gf_ValidateConstraints(cmbFS2.SelectedValue, "String")
            Else
                drProjects("FSID") = gf_ValidateConstraints(cmbFS2.SelectedValue, "String")
            End If

            ' The expense finance-charge field follows the same client fallback as FSID.
            If cmbFSExp2.SelectedValue = "" Then
                lsClientQuery = gf_ExecuteQueryScalar("SELECT FSExpID FROM CLient WHERE ClientID = '" & txtClientAjax.Text.Trim().Replace("'", "''") & "';", Session("cnGlobal"))
                If lsClientQuery <> "" Then
                    cmbFSExp2.SelectedValue = lsClientQuery
                End If
                drProjects("FSExpID") = gf_ValidateConstraints(cmbFSExp2.SelectedValue, "String")
            Else
                drProjects("FSExpID") = gf_ValidateConstraints(cmbFSExp2.SelectedValue, "String")
            End If
            drProjects("FSID2") = gf_ValidateConstraints(cmbDFS2.SelectedValue, "String")
            drProjects("EstimateID") = gf_ValidateConstraints(ddlEstimate.SelectedValue, "String")
            drProjects("ProjectBillSchedFreq") = gf_ValidateConstraints(cmbFreq.SelectedValue, "String")
            drProjects("ProjectBillSchedRecurrAmt") = gf_ValidateConstraints(FormatNumber(CType(mskRecurring.Text, Decimal), HttpContext.Current.Session("DecimalPlacesForAmounts")), "String")
            ' Taxes are stored as absolute values, so a typed "-5" is saved as 5. CDbl parses with
            ' the server culture.
            drProjects("MainExpenseTax") = Math.Abs(CDbl(MainExpenseTax.Text))
            drProjects("MainServiceTax") = Math.Abs(CDbl(MainServiceTax.Text))
            drProjects("Joint_Invoice") = CInt(chkJoint_Invoice.Checked)
            drProjects("Email_Invoice") = CInt(chkEmail_Invoice.Checked)
            drProjects("ACRateSwitch") = CInt(chkACRateSwitch.Checked)
            drProjects("Use_ACfromBudgetOnly") = CInt(chkUse_ACfromBudgetOnly.Checked)
            drProjects("Use_EmpfromBudgetOnly") = CInt(chkUseEmpfromBudg.Checked)
            drProjects("Use_ECfromBudgetOnly") = CInt(chkUse_ECfromBudgetOnly.Checked)
            drProjects("ProjectOther5") = gf_ValidateConstraints(txtOther5.Text, "String")
            drProjects("ProjectOther6") = gf_ValidateConstraints(txtOther6.Text, "String")
            drProjects("ProjectOther7") = gf_ValidateConstraints(txtOther7.Text, "String")
            ' SendInvToContact is set here from the checkbox. A numeric
            ' Session("SendInvToContact") found further down overwrites it, so that session value
            ' wins.
            drProjects("SendInvToContact") = CInt(SendInvoiceToContacts.Checked)

            drProjects("SkipTEEval") = CInt(chkSkipTEEval.Checked)
            drProjects("SkipELEval") = CInt(chkSkipELEval.Checked)
            drProjects("AutoApproveTE") = CInt(chkautoappTE.Checked)
            drProjects("AutoApproveEL") = CInt(chkautoappEL.Checked)
            drProjects("LinkTEToInvoices") = CInt(chkTElnkInv.Checked)
            drProjects("LinkELToInvoices") = CInt(chkELlnkInv.Checked)

            'Set Default Account fields
            drProjects("IncomeAccountID") = gf_ValidateConstraints(ddIncomeAccount.SelectedValue, "String")
            drProjects("ExpenseAccountID") = gf_ValidateConstraints(ddExpenseAccount.SelectedValue, "String")
            drProjects("ARAccountID") = gf_ValidateConstraints(ddAccountsReceivable.SelectedValue, "String")
            drProjects("LiabilityAccountID") = gf_ValidateConstraints(ddRetLiabilityAcct.SelectedValue, "String")
            Dim sGeneralClass As String
            ' An empty class selection falls back to the GENERAL_PROJECT_CLASS setting. A value
            ' there that is not a GUID makes Guid.Parse throw, and a blank setting stores DBNull.
            If ddClassList.SelectedValue <> "" Then
                drProjects("ClassID") = gf_ValidateConstraints(ddClassList.SelectedValue, "String")
            Else
                sGeneralClass = gf_GetSettings(Session("cnGlobal"), "GENERAL_PROJECT_CLASS", "", False, "", False)
                If sGeneralClass <> "" Then
                    drProjects("ClassID") = System.Guid.Parse(sGeneralClass)
                Else
                    drProjects("ClassID") = DBNull.Value
                End If
            End If
            drProjects("StopatLimit") = CInt(chkStopatLimit.Checked)
            drProjects("UseProjectMemoOnInv") = CInt(chkProjectMemo.Checked)

            drProjects("AlwaysInBR") = CInt(chkAlwaysShowBR.Checked)
            drProjects("NoTax") = CInt(chkTaxExempted.Checked)
            'Phasing
            If Session("ProjectID") = txtProjPhase.Text Then
                txtProjPhase.Text = ""
                chkProjectIsPhase.Checked = False
            End If
            drProjects("ParentProjectID") = gf_ValidateConstraints(txtProjPhase.Text, "String")

            drProjects("ProjectIsPhase") = CInt(chkProjectIsPhase.Checked)
            drProjects("PhasePercent") = gf_ValidateConstraints(txtPhasePercent.Text, "String")

            drProjects("PreventTEEL") = CInt(chkUnPostTEEL.Checked)
            drProjects("PreventEL") = CInt(chkUnPostEL.Checked)

            drProjects("PhaseDescription") = gf_ValidateConstraints(txtPhaseDescription.Text, "String")
            ' CInt of a missing session value gives 0.
            drProjects("SeparatePhaseInvoice") = CInt(Session("SeparatePhaseInvoice"))

            'Check if Net labor Cost Amount was calculated
            If lblNetLaborCost.Text <> "" And IsNumeric((Val(lblNetLaborCost.Text))) Then
                drProjects("calc_TotLaborCostWOExtra") = Val(lblNetLaborCost.Text)
            End If

            'Check if Extra Labor Cost was calculated
            If lblExtraLaborCost.Text <> "" And IsNumeric((Val(lblExtraLaborCost.Text))) Then
                drProjects("calc_TotLaborCostExtra") = Val(lblExtraLaborCost.Text)
            End If

            'Check if Total Labor Cost amount was calculated
            If lblTotLbrCostAmt.Text <> "" And IsNumeric((Val(lblTotLbrCostAmt.Text))) Then
                drProjects("calc_TotalLaborCostAmt") = Val(lblTotLbrCostAmt.Text)
            End If

            'Check if Net labor Bill amoutn was calculated
            If lblNetLaborBillAmt.Text <> "" And IsNumeric((Val(lblNetLaborBillAmt.Text))) Then
                drProjects("calc_TotalLaborBillAmtWOExtra") = Val(lblNetLaborBillAmt.Text)
            End If

            'Check if Extra Labor Bill amount was calculated
            If lblExtraLaborAmt.Text <> "" And IsNumeric((Val(lblExtraLaborAmt.Text))) Then
                drProjects("calc_TotalExtraLaborBillAmt") = Val(lblExtraLaborAmt.Text)
            End If

            'Check if Total Labor Bill Amount was calculated
            If lblTotLbrBillAmt.Text <> "" And IsNumeric((Val(lblTotLbrBillAmt.Text))) Then
                drProjects("calc_TotalLaborBillAmt") = Val(lblTotLbrBillAmt.Text)
            End If

            'Check if Net Exp Cost was Calculated
            If lblNonReimbExpCost.Text <> "" And IsNumeric((Val(lblNonReimbExpCost.Text))) Then
                drProjects("calc_TotNonReimbExpCost") = Val(lblNonReimbExpCost.Text)
            End If

            'Check if Reimb Cost was calculated
            If lblReimbExpCost.Text <> "" And IsNumeric((Val(lblReimbExpCost.Text))) Then
                drProjects("calc_TotReimbExpCost") = Val(lblReimbExpCost.Text)
            End If

            'Check if Total Exp Cost was calculated
            If lblTotExpCostAmt.Text <> "" And IsNumeric((Val(lblTotExpCostAmt.Text))) Then
                drProjects("calc_TotalExpCostAmt") = Val(lblTotExpCostAmt.Text)
            End If

            'Check if the Project Cost Amount Was Calculated
            If Session("ProjectCost") <> "" AndAlso IsNumeric(Val(Session("ProjectCost"))) Then
                drProjects("ProjectCost") = Val(Session("ProjectCost"))
            End If

            'Check if the Tot Exp Bill amount was calculated
            If lblTotExpBillAmt.Text <> "" And IsNumeric((Val(lblTotExpBillAmt.Text))) Then
                drProjects("calc_TotalExpBillAmt") = Val(lblTotExpBillAmt.Text)
            End If

            'Check if the total amt billable was calculated
            If lblTotAmtBillable.Text <> "" And IsNumeric((Val(lblTotAmtBillable.Text))) Then
                drProjects("calc_TotalAmtBillable") = Val(lblTotAmtBillable.Text)
            End If

            'Check if the Total Amt Billed was Calculated
            If lblTotAmtBilled.Text <> "" And IsNumeric((Val(lblTotAmtBilled.Text))) Then
                drProjects("calc_TotalAmtBilled") = Val(lblTotAmtBilled.Text)
            End If

            'Check if the Total Amt Paid was calculated
            If lblTotAmtPaid.Text <> "" And IsNumeric((Val(lblTotAmtPaid.Text))) Then
                drProjects("calc_TotalAmtPaid") = Val(lblTotAmtPaid.Text)
            End If

            'Check if the Total Amt Owed was cacluated
            If lblTotalAmtOwed.Text <> "" And IsNumeric((Val(lblTotalAmtOwed.Text))) Then
                drProjects("calc_TotalAmtOwed") = Val(lblTotalAmtOwed.Text)
            End If

            'check if the Retainer Paid was Calculated
            If lblRetainerPaid.Text <> "" And IsNumeric((Val(lblRetainerPaid.Text))) Then
                drProjects("calc_RetainerPaid") = Val(lblRetainerPaid.Text)
            End If

            'Check if TotalBHours was calculated
            If LblTotalBHours.Text <> "" And IsNumeric((Val(LblTotalBHours.Text))) Then
                drProjects("calc_Total_bHours") = Val(LblTotalBHours.Text)
            End If

            'Check if Total AHours was cacluated
            If LblTotalAHours.Text <> "" And IsNumeric((Val(LblTotalAHours.Text))) Then
                drProjects("calc_Total_aHours") = Val(LblTotalAHours.Text)
            End If

            'Check if number of contacts was calculated
            If Session("SendInvToContact") <> "" AndAlso IsNumeric(Val(Session("SendInvToContact"))) Then
                drProjects("SendInvToContact") = Val(Session("SendInvToContact"))
            End If

            'Set the interest rate fields
            drProjects("ProjectIRate") = Math.Abs(CDbl(gf_ConvertUSNumToGlobalDecimal(txtInterestMonthly.Text)))
            drProjects("ProjectIRateDays") = gf_ValidateConstraints(txtInterestDays.Text, "String")


            'Set Control on Hrs and units fields
            drProjects("StopatCtrlHrs") = CInt(chkCtrlHrs.Checked)
            drProjects("StopatCtrlExp") = CInt(chkCtrlUnits.Checked)

            'get the client defaults for invoice files
            Dim lsclientsql As String = "SELECT ClientJointInvFile,ClientInvoiceFile,ClientMIFile,ClientStatementFile FROM Client WHERE ClientID ='" & Trim(txtClientAjax.Text).Replace("'", "''") & "';"
            Dim ldtClient As DataTable = gf_GetDataTable2(Session("cnGlobal"), lsclientsql, True)
            ' Invoice and statement templates come from the client first and then from the
            ' contract-type default. They are filled only when the field is blank.
            If txtInvFile.Text.Trim = "" Then
                If drProjects("ProjectConType") IsNot DBNull.Value Then
                    If Not ldtClient Is Nothing AndAlso ldtClient.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(Convert.ToString(ldtClient.Rows(0)("ClientInvoiceFile"))) Then
                        txtInvFile.Text = Convert.ToString(ldtClient.Rows(0)("ClientInvoiceFile"))
                    Else
                        txtInvFile.Text = gf_GetDefaultInvoices(cmbContractType.SelectedValue.ToString, False)
                    End If
                End If
            End If

            ' Manual and joint invoice templates fall back from the client to the global report
            ' settings, each with its own built-in path.
            If txtMIFile.Text.Trim = "" Then
                If Not ldtClient Is Nothing AndAlso ldtClient.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(Convert.ToString(ldtClient.Rows(0)("ClientMIFile"))) Then
                    txtMIFile.Text = Convert.ToString(ldtClient.Rows(0)("ClientMIFile"))
                Else
                    txtMIFile.Text = gf_GetSettings(Session("cnGlobal"), "REPORTS_MANUALINV", "Manual Invoices\Manual Invoice.rpc", False, "", False)
                End If
            End If

            If txtJointFile.Text.Trim = "" Then
                If Not ldtClient Is Nothing AndAlso ldtClient.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(Convert.ToString(ldtClient.Rows(0)("ClientJointInvFile"))) Then
                    txtJointFile.Text = Convert.ToString(ldtClient.Rows(0)("ClientJointInvFile"))
                Else
                    txtJointFile.Text = gf_GetSettings(Session("cnGlobal"), "REPORTS_JOINTINV", "Joint Invoices\Joint Invoice.rpc", False, "", False)
                End If
            End If

            If txtStatFile.Text.Trim = "" Then
                If drProjects("ProjectConType") IsNot DBNull.Value Then
                    If Not ldtClient Is Nothing AndAlso ldtClient.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(Convert.ToString(ldtClient.Rows(0)("ClientStatementFile"))) Then
                        txtStatFile.Text = Convert.ToString(ldtClient.Rows(0)("ClientStatementFile"))
                    Else
                        txtStatFile.Text = gf_GetDefaultInvoices(cmbContractType.SelectedValue.ToString, True)
                        ' The fixed statement report is the last fallback, used when no
                        ' contract-type default exists.
                        If txtStatFile.Text = "" Then
                            txtStatFile.Text = "Billing\Statement(by project).rpt"
                        End If
                    End If
                End If

            End If

            ' A ticked custom option stores "Custom". Otherwise the type is stored through the
            ' empty-string constraint path.
            If ddInvType.Checked Then
                drProjects("ProjectInvoiceType") = "Custom"
            Else
                drProjects("ProjectInvoiceType") = gf_ValidateConstraints("", "String")
            End If
            drProjects("ProjectInvoiceFile") = gf_ValidateConstraints(gf_CleanString(txtInvFile.Text), "String")
            If ddJointType.Checked Then
                drProjects("ProjectJointInvType") = "Custom"
            Else
                drProjects("ProjectJointInvType") = gf_ValidateConstraints("", "String")
            End If
            drProjects("ProjectJointInvFile") = gf_ValidateConstraints(gf_CleanString(txtJointFile.Text), "String")
            If ddStatType.Checked Then
                drProjects("ProjectStatementType") = "Custom"
            Else
                drProjects("ProjectStatementType") = gf_ValidateConstraints("", "String")
            End If
            drProjects("ProjectStatementFile") = gf_ValidateConstraints(gf_CleanString(txtStatFile.Text), "String")
            If ddMIType.Checked Then
                drProjects("ProjectMIType") = "Custom"
            Else
                drProjects("ProjectMIType") = gf_ValidateConstraints("", "String")
            End If
            drProjects("ProjectMIFile") = gf_ValidateConstraints(gf_CleanString(txtMIFile.Text), "String")
            ' A blank default group becomes "ALL", and that value is shown on the page and stored.
            If txtDefaultGroup.Text.Trim <> "" Then
                drProjects("DefaultGroupID") = gf_ValidateConstraints(txtDefaultGroup.Text.Trim, "String")
            Else
                txtDefaultGroup.Text = "ALL"
                drProjects("DefaultGroupID") = gf_ValidateConstraints(txtDefaultGroup.Text.Trim, "String")
            End If


            dtProjects.Rows.Add(drProjects)
            ' The added row is sent as one INSERT. If it fails, the exception goes to the outer
            ' Catch, and the group tables, employee control, event log and redirect below are all
            ' skipped.
            cboProjects.Update(dtProjects)
            dtProjects = Nothing
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Conformation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data Saved successfully!'); </script>")

            ' The group and employee control updates use the new ProjectID, so they run only after
            ' the insert has succeeded.
            gp_UpdateGroupTables(Session("cnGlobal"), Session("ProjectID").ToString, "Project", Session("gs_DataProvider"), "")
            'Added the code to record the information in the Employee control table
            If Session("giProject_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And (CStr(Session("gs_UserID") & "").ToUpper <> "SUPERVISOR") Then
                gp_UpdateEmployeeControlTable(Session("ProjectID").ToString, "Project", "", False)
            End If

            ' A logging failure is swallowed so it cannot undo a save that has already succeeded.
            Try
                WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "New", Session("ProjectID") & " ")
            Catch ex As Exception

            End Try

            ' The auto-increment counter advances only when both the auto-increment option and
            ' IncrProjectCode are set.
            If Session("chk_Auto_Inc_Proj_Code") = True Then
                Dim Project_Code As String = String.Empty
                If Not Session("IncrProjectCode") Is Nothing Then
                    Project_Code = gf_AutoIncrement(Session, gs_LastProjectID, "LAST_PROJECTID", False, "PROJ")
                    gp_UpdateInvoiceNum(Session, "PROJ", Project_Code)
                    AutoProjectID = False
                End If
            End If

            ' The new ID is kept for cloning.
            Session("NewPCloneID") = Session("ProjectID")
            lblID.Visible = True
            lblProject.Visible = True
            lblProjCode.Visible = False
            txtPhase.Visible = False
            lblProjPhase.Visible = False
            txtCode.Visible = False
            ' Returning false from the click stops the postback, so the button only opens the
            ' phase window.
            btnCreatePhase.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../Project/frmProjectPhase.aspx','ProjectPhase','status=0,top=230,left=250,toolbar=0,scrollbars=0,resizable=0,width=661,Height=500'); Nwnd.focus();return false;")
            ' The page reopens on the new project. The ID is URL-escaped so that the colon and
            ' other characters survive in the query string.
            Response.Redirect("ProjectEdit.aspx?ProjectID=" & Uri.EscapeDataString(Session("ProjectID") & "") & "&ProjectLevel=1 ")

            fp_ClickNew()
            Chk_Auto_Inc()
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
            gp_CloseReader(drClientReader)
        End Try
    End Sub
#End Region
End Class
