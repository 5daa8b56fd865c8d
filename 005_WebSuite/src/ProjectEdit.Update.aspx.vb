Imports System.Data.OleDb
Imports Microsoft.Exchange.WebServices.Data
Partial Public Class Project_ProjectEdit
    Inherits BasePage

#Region "Subs"

    ''' <summary>
    ''' Saves the edit form back to its Project row. It validates first, then builds one UPDATE
    ''' statement from the page controls and runs it. After that it handles the archive calls, the
    ''' client PO, the event log and journal, the accounting sync and the custom field prompt for
    ''' phases. Last, it resets the hidden tracking fields so the next postback starts fresh. Any
    ''' exception that escapes the inner handlers is caught by the outermost Catch, which only logs
    ''' it.
    ''' </summary>
    Private Sub fp_Update()
        Try
            ' Starts as True but is replaced from the FRMPROJECT_PROJECT_TRACKING setting after
            ' the save, using a default of "-1". CBool("-1") gives True, so when the setting is
            ' absent the journal entry is still written.
            Dim blnTrackInJournal As Boolean = True
            ' Must be set before the statement is built, because the WHERE clause at the end reads
            ' Session("ProjectID") rather than lblID directly.
            Session("ProjectID") = lblID.Text
            Dim ls_ProjStartDate As DateTime
            Dim ls_ProjDueDate As DateTime
            Dim ls_sql As String
            Dim ls_MainMessage As String = ""
            Dim ls_cleanString As String
            Dim ls_ClientWhere As String
            Dim ls_OldProjectStatus As String
            Dim ls_ProjCurrency As String
            Dim ls_ProjTerm As String
            Dim ls_ClassID As String
            Dim larr_SubProjects As ArrayList
            Dim ls_SubProjects As String

            ' This inner Try covers validation, building the SQL and running it. On failure it
            ' logs the error and shows a "could not be updated" alert, but the accounting sync,
            ' the custom field checks and the resets further down still run.
            Try
                ' An Exit Sub here or at any later validation leaves the whole method. That skips
                ' the accounting sync, the security group update and the hidden field resets at
                ' the end.
                If ff_IsPartialEntry() Then
                    Exit Sub
                End If

                ls_sql = ""
                ls_ClientWhere = hdnOldClient.Value
                ls_OldProjectStatus = cmbStatus.SelectedValue
                'Check for custom field validationtypes 
                If objCustomUIProject.ValidateOtherFieldsForTypes(Me.Page) = False Then
                    ' A failed custom field type check stops the save before any SQL is built or
                    ' run.
                    Exit Sub
                End If
                'Update the shipping address and the billing address for The client

                If ChkSameasClient.Checked = True Then
                    ' Runs before the address text boxes are read into the UPDATE, so whatever it
                    ' puts in those controls is what gets saved.
                    fp_UseClientAddress()
                End If
                ' Compares the trimmed client text with the client captured before the edit.
                ' hdnOldClient is set to the new client near the end of the method, so this block
                ' runs once per client change, not on every save.
                If txtClientAjax.Text.Trim <> hdnOldClient.Value Then
                    fp_UpdatedClientID()
                    fp_UseClientTaxExp()
                    fp_SetClientFeeSchedule()
                End If
                'Ptovide an alert if the phase is assigned a status of active and has a contract type of recurring
                If cmbStatus.SelectedValue = "Main" And cmbContractType.SelectedValue = "Recurring" Then
                    ' Both "Main" alerts and the recurring alert below register under the same
                    ' type and key, "Alert Message". RegisterClientScriptBlock ignores a second
                    ' block with a key already used, so when several conditions hold only the
                    ' first message reaches the browser.
                    ls_MainMessage = "If you assign the status Main to a " & Session("gs_Project_CusLabels_0") & ", you will"
                    ls_MainMessage = ls_MainMessage & " not be able to record time and expenses against this " & Session("gs_Project_CusLabels_0") & " ID."
                    ls_MainMessage = ls_MainMessage & " When the contract type is specified recurring, you will need to specify the frequency at which you like to bill on the billing tab."
                    ls_MainMessage = ls_MainMessage & " See help file for more information for phased " & Session("gs_Project_CusLabels_0") & "s and "
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & ls_MainMessage & "'); </script>")
                End If
                ' Shown only when hiddenProjPhase does not already hold "Main". That hidden field
                ' is emptied at the end of this method.
                If cmbStatus.SelectedValue = "Main" And hiddenProjPhase.Value <> "Main" Then
                    ls_MainMessage = "If you assign the status Main to a " & Session("gs_Project_CusLabels_0") & ", you will"
                    ls_MainMessage = ls_MainMessage & " not be able to record time and expenses against this " & Session("gs_Project_CusLabels_0") & " ID."
                    ls_MainMessage = ls_MainMessage & " See help file for more information for phased " & Session("gs_Project_CusLabels_0") & "s."
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & ls_MainMessage & "'); </script>")
                End If
                ' Recurring type must have a fixed price.
                If (cmbContractType.SelectedValue = "Recurring" Or cmbContractType.SelectedValue = "Recurring With Cap" Or cmbContractType.SelectedValue = "Recurring + Expense" Or cmbContractType.SelectedValue = "Recurring + Hourly") And (Val(mskRecurring.Text) <= 0 Or cmbFreq.SelectedValue = "" Or cmbFreq.Text = "") Then
                    ' This is only a warning and does not stop the save. Val returns 0 for
                    ' non-numeric text, so an amount like "abc" counts as missing, the same as 0
                    ' or a negative value.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "The contract type selected is Recurring type. Please select the recurring amount and frequency at which you like to bill on the billing tab." & "' ); </script>")
                End If

                ' Single quotes in the term name are doubled before the name goes into the query
                ' text. ls_ProjTerm is assigned only inside this branch, and the TermID column
                ' further down reads it only when the same selection is non-empty.
                If ddProjectTerm.SelectedValue.ToString <> "" Then
                    ls_sql = "Select TermID from TermsTable where Name = '" & ddProjectTerm.SelectedValue.Replace("'", "''") & "'"
                    ' Returns the TermID for the chosen name. The value is later written as a guid
                    ' through gf_AppendSQLUpdateString.
                    ls_ProjTerm = mdlGDataAccess.gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
                End If
                If ddProjectCurrency.SelectedValue <> "" Then
                    ls_sql = "Select CurrencyID from CurrencyMultiplier where Country = '" & ddProjectCurrency.SelectedValue.Replace("'", "''") & "'"
                    ls_ProjCurrency = mdlGDataAccess.gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
                End If
                ' When custom invoice numbers are on and no number was typed, the number is taken
                ' from Session("LastInvNum"): the text between the first "{" and the next "}".
                If chkCustInvoiceNo.Checked And txtLastInvNo.Text = "" Then
                    txtLastInvNo.Text = Session("LastInvNum").ToString()
                    ' Example: "INV{1005}X" becomes "1005}X" after this line. If there is no "{",
                    ' IndexOf returns -1, so 0 characters are removed.
                    txtLastInvNo.Text = txtLastInvNo.Text.Remove(0, txtLastInvNo.Text.IndexOf("{") + 1)
                    ' Keeps the text before the first "}", so "1005}X" becomes "1005". With no
                    ' "}", Substring(0, -1) throws, and the inner handler reports that the data
                    ' could not be updated.
                    txtLastInvNo.Text = txtLastInvNo.Text.Substring(0, txtLastInvNo.Text.IndexOf("}"))
                End If

                Dim strCheckInvNumLength As String = String.Empty

                strCheckInvNumLength = txtLastInvNo.Text + txtLastInvNoPrefix.Text + txtLastInvNoSuffix.Text

                ' The limit applies to number, prefix and suffix together. Example: a 90-character
                ' number with a 4-character prefix and a 2-character suffix gives 96, so the save
                ' is cancelled with an alert.
                If strCheckInvNumLength.Length > 95 Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "Last Invoice Number exceeds its maximum limit,please specify number within limits." & "' ); </script>")
                    Exit Sub
                End If

                'Update the Project phases

                fp_UpdateProjectPhases(fs_HierarchyData)

                ' One UPDATE statement is built by appending "column = value," pieces. Every piece
                ' ends in a comma except the last column, ProjectOther7, so the text stays valid
                ' when the WHERE clause is added.
                ls_sql = "UPDATE Project SET "
                'Set the datetime range for the phase/Project
                If txtStartDay.Text.Length < 1 Then
                    ' An empty start date is passed to gf_AppendSQLUpdateString with an empty
                    ' value and the "JET" provider. A filled date uses the session's provider.
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStartDate", "", "Date", "JET") & ","
                Else
                    ' The typed date is parsed with CDate under the current culture and rebuilt
                    ' from its day, month and year. That drops any time of day before MakeUSDATE
                    ' formats it for the statement.
                    ls_ProjStartDate = CDate(mdlGProc.gf_ConvertDateToString(CDate(txtStartDay.Text).Day, CDate(txtStartDay.Text).Month, CDate(txtStartDay.Text).Year))
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStartDate", MakeUSDATE(ls_ProjStartDate), "Date", Session("gs_DataProvider")) & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("LastUpdated", "", "Date", Session("gs_DataProvider")) & ","


                ' Same pattern as the start date: empty text goes through with "JET", and a filled
                ' date is rebuilt from its parts and passed with the session's provider.
                If txtProjDueDate.Text.Length < 1 Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DueDate", "", "Date", "JET") & ","
                Else
                    ls_ProjDueDate = CDate(mdlGProc.gf_ConvertDateToString(CDate(txtProjDueDate.Text).Day, CDate(txtProjDueDate.Text).Month, CDate(txtProjDueDate.Text).Year))
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DueDate", MakeUSDATE(ls_ProjDueDate), "Date", Session("gs_DataProvider")) & ","
                End If

                ' Text columns are passed with the "JET" provider whatever
                ' Session("gs_DataProvider") holds. Only the date and guid columns use the
                ' session's provider.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectCode", txtCode.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectPhase", txtPhase.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectName", txtName.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectPONum", txtPONumber.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStreet", txtStreet.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStreet2", txtStreet2.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectCity", txtCity.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectState", txtState.Text, "String", "JET") & ","
                ' Hyphens are stripped before gf_CleanString, so "12345-6789" is stored as
                ' "123456789".
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectZip", mdlGProc.gf_CleanString(txtZip.Text.Replace("-", "")), "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectCountry", txtCountry.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther1", txtOther1.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther2", txtOther2.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther3", txtOther3.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther4", txtOther4.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectMemo", txtMemo.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ClientID", txtClientAjax.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("EmployeeID", txtMangr.Text, "String", "JET") & ","
                ' limit the length of the memo on invoice because gf_updatesql cuts off the end of the string instead of the beginning
                If txtMenoOnInvoice.Text.Length > 255 Then
                    ' The memo is cut to its first 255 characters before MessageOnInvoice is
                    ' appended. Because the cut text is written back into the text box, the user
                    ' sees the shortened memo after the postback.
                    ls_cleanString = txtMenoOnInvoice.Text
                    txtMenoOnInvoice.Text = ls_cleanString.Substring(0, 255)
                End If

                ' In VB, CInt of a Boolean gives -1 for True and 0 for False. These flag columns
                ' therefore get -1 or 0 written straight into the statement, not through
                ' gf_AppendSQLUpdateString.
                ls_sql = ls_sql & "MSTNoItemTax = " & CInt(chkMSTExcServiceTax.Checked) & ", "
                ls_sql = ls_sql & "METNoItemTax = " & CInt(chkMETExcExpenseTax.Checked) & ", "
                ls_sql = ls_sql & "ExpPartofContract = " & CInt(chkExpensePartOfContract.Checked) & ", "
                ls_sql = ls_sql & "UseCustomInvNum = " & CInt(chkCustInvoiceNo.Checked) & ", "
                ls_sql = ls_sql & "ProjectControlOff = " & CInt(ChkPCOff.Checked) & ", "
                ls_sql = ls_sql & "TEMemoRequired = " & CInt(chkTEMemoRequired.Checked) & ", "
                ls_sql = ls_sql & "ELMemoRequired = " & CInt(chkELMemoRequired.Checked) & ", "
                ls_sql = ls_sql & "ShowGST = " & CInt(chkShowGSTOnInvoices.Checked) & ", "
                ls_sql = ls_sql & "ShowACTSummary = " & CInt(ChkShowAccountSummaryOnInvoices.Checked) & ", "
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("InvNum", txtLastInvNo.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("InvPrefix", txtLastInvNoPrefix.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("InvPostFix", txtLastInvNoSuffix.Text, "String", "JET") & ","

                ' clean values for binding
                If txtRetainage.Text = "" Then
                    ' Empty numeric boxes are set to 0 so that CDec below does not throw. The 0 is
                    ' written back to the control and shows after the postback.
                    txtRetainage.Text = 0
                End If
                If txtRetainageMaxAmt.Text = "" Then
                    ' The default is zero formatted to Session("DecimalPlacesForAmounts") places,
                    ' for example "0.00" when that setting is 2.
                    txtRetainageMaxAmt.Text = FormatNumber(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
                End If

                ' CDec parses the text under the current culture. The result is passed through
                ' gf_ConvertNumToUSDecimal and placed in the SQL without quotes.
                ls_sql = ls_sql & "RetainagePercent = " & gf_ConvertNumToUSDecimal(CDec(txtRetainage.Text).ToString()) & ", "
                ls_sql = ls_sql & "MaxRetainageAmt = " & gf_ConvertNumToUSDecimal(FormatNumber(CDec(txtRetainageMaxAmt.Text), HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ", "
                If txtMinRetainer.Text = "" Then
                    txtMinRetainer.Text = 0
                End If
                ' Rounded to the session's decimal places before conversion. With 2 places, "12.5"
                ' becomes "12.50".
                ls_sql = ls_sql & "MinimumRetainer = " & gf_ConvertNumToUSDecimal(FormatNumber(CDbl(txtMinRetainer.Text), HttpContext.Current.Session("DecimalPlacesForAmounts"))) & ", "
                If txtFixedFee.Text = "" Then
                    txtFixedFee.Text = 0
                End If
                ls_sql = ls_sql & "FixedFee = " & gf_ConvertNumToUSDecimal(CDec(txtFixedFee.Text).ToString()) & ", "
                If txtFixedFeePercentage.Text = "" Then
                    txtFixedFeePercentage.Text = 0
                End If
                ' Unlike the other numeric columns built by hand, FixedFeePercentage is wrapped in
                ' single quotes.
                ls_sql = ls_sql & "FixedFeePercentage = '" & gf_ConvertNumToUSDecimal(CDec(txtFixedFeePercentage.Text).ToString()) & "', "

                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("MessageOnInvoice", txtMenoOnInvoice.Text, "String", "JET") & ","
                ' The first list entry means no trigger, and the stored type is the list index
                ' minus one. Picking index 2 stores "1"; index 0 stores an empty value.
                If ddlTriggerType.SelectedIndex > 0 Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DelayFSTriggerType", (ddlTriggerType.SelectedIndex - 1), "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DelayFSTriggerType", "", "String", "JET") & ","
                End If
                If txtTriggerValue.Text = "" Then
                    txtTriggerValue.Text = 0
                End If
                ' txtTriggerValue is defaulted to 0 just above, so CDec always gets numeric text
                ' here unless the user typed something non-numeric.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DelayFSTriggerValue", CDec(txtTriggerValue.Text).ToString(), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("PercentComplete", gf_ConvertNumToUSDecimal(txtProjPercentComplete.Text), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectConType", cmbContractType.SelectedValue, "String", "JET") & ","

                ' clean value for binding
                If txtContractAmt.Text = "" Then
                    ' Only the contract amount is defaulted. The settlement, labor and expense
                    ' amounts below go into FormatNumber as typed, and FormatNumber throws on an
                    ' empty string, which ends in the inner "could not be updated" handler.
                    txtContractAmt.Text = 0
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectConAmt", gf_ConvertNumToUSDecimal(FormatNumber(txtContractAmt.Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))), "Number", "JET") & ","
                ' Each amount is rounded to Session("DecimalPlacesForAmounts") places and then
                ' passed through gf_ConvertNumToUSDecimal.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectConSettlementPercent", gf_ConvertNumToUSDecimal(FormatNumber(txtProjectSettelementAmt.Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ContractLaborAmount", gf_ConvertNumToUSDecimal(FormatNumber(txtLaborAmt.Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ContractExpAmount", gf_ConvertNumToUSDecimal(FormatNumber(txtExpAmt.Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))), "Number", "JET") & ","
                'Check if this is a parnt/sub phase before updating the status
                If (hdnParentOnly.Value = "True") Then
                    ' The newly chosen status is written only when hdnParentOnly is "True".
                    ' Otherwise the status loaded before the edit, from hdnOldProjectStatus, is
                    ' written back, so the column keeps its old value.
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStatus", cmbStatus.SelectedValue, "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStatus", hdnOldProjectStatus.Value, "String", "JET") & ","
                End If

                ' The session copy of the status is stored with a trailing comma, for example
                ' "Active,".
                Session("ProjectStatus") = cmbStatus.SelectedValue & ","

                ' Each of the four document kinds (invoice, joint invoice, statement, MI) stores
                ' "Custom" when its checkbox is ticked and "Standard" otherwise. Its file name is
                ' saved either way.
                If ddInvType.Checked = True Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectInvoiceType", "Custom", "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectInvoiceType", "Standard", "String", "JET") & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectInvoiceFile", txtInvFile.Text, "String", "JET") & ","
                If ddJointType.Checked = True Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectJointInvType", "Custom", "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectJointInvType", "Standard", "String", "JET") & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectJointInvFile", txtJointFile.Text, "String", "JET") & ","
                If ddStatType.Checked = True Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStatementType", "Custom", "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStatementType", "Standard", "String", "JET") & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectStatementFile", txtStatFile.Text, "String", "JET") & ","
                If ddMIType.Checked = True Then
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectMIType", "Custom", "String", "JET") & ","
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectMIType", "Standard", "String", "JET") & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectMIFile", txtMIFile.Text, "String", "JET") & ","
                If mskRecurring.Text = "" Then
                    ' An empty recurring amount is replaced with "0" so that FormatNumber on the
                    ' next line does not throw.
                    mskRecurring.Text = "0"

                End If
                ls_sql = ls_sql + mdlGProc.gf_AppendSQLUpdateString("ProjectBillSchedRecurrAmt", gf_ConvertNumToUSDecimal(FormatNumber(mskRecurring.Text, HttpContext.Current.Session("DecimalPlacesForAmounts"))), "Number", "JET") & ","
                ls_sql = ls_sql + mdlGProc.gf_AppendSQLUpdateString("ProjectBillSchedFreq", cmbFreq.SelectedValue, "String", "JET") & ","
                ' No selection writes a literal NULL. Otherwise the guid looked up by name near
                ' the top of the method is written.
                If ddProjectTerm.SelectedValue = "" Then
                    ls_sql = ls_sql & "TermID = NULL , "
                Else
                    ' ls_ProjTerm comes from gf_ExecuteQueryScalar. If no term matches the name,
                    ' ToString is called on whatever that call returned.
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("TermID", ls_ProjTerm.ToString, "guid", Session("gs_DataProvider")) & ","
                End If

                If ddProjectCurrency.SelectedValue = "" Then
                    ls_sql = ls_sql & "CurrencyID = NULL , "
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("CurrencyID", ls_ProjCurrency.ToString, "guid", Session("gs_DataProvider")) & ","
                End If

                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("BudgetID", cmbBudget.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("FSID", cmbFS2.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("FSExpID", cmbFSExp2.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("FSID2", cmbDFS2.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("EstimateID", ddlEstimate.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProfileCode", txtProfileCode.Text, "String", "JET") & ","

                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("CliConID", cmbContact2.SelectedValue, "String", "JET") & ","

                ' The retainer text goes through gf_ValidateConstraints before the decimal
                ' conversion, unlike the other amounts.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectConRetainer", gf_ConvertNumToUSDecimal(gf_ValidateConstraints(mskRetainerAmt.Text, "String")), "Number", "JET") & ","
                ' Stored as -1 or 0, and txtProjPhase supplies the parent project's ID in the same
                ' statement.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectIsPhase", CInt(chkProjectIsPhase.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ParentProjectID", txtProjPhase.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("PhaseDescription", txtPhaseDescription.Text, "String", "JET") & ","
                ' PhasePercent is passed with the "String" type even though its text is converted
                ' like a number.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("PhasePercent", gf_ConvertNumToUSDecimal(txtPhasePercent.Text), "String", "JET") & ","


                ' These flags are passed as -1 or 0 through gf_AppendSQLUpdateString with the
                ' "Number" type, while the flags at the start of the statement are written by
                ' hand.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("SendInvToContact", CInt(SendInvoiceToContacts.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("SkipTEEval", CInt(chkSkipTEEval.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("SkipELEval", CInt(chkSkipELEval.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("StopatLimit", CInt(chkStopatLimit.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("PreventTEEL", CInt(chkUnPostTEEL.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("PreventEL", CInt(chkUnPostEL.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("LinkTEToInvoices", CInt(chkTElnkInv.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("LinkELToInvoices", CInt(chkELlnkInv.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ACRateSwitch", CInt(chkACRateSwitch.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("Use_ACfromBudgetOnly", CInt(chkUse_ACfromBudgetOnly.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("Use_ECfromBudgetOnly", CInt(chkUse_ECfromBudgetOnly.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("Use_EmpfromBudgetOnly", CInt(chkUseEmpfromBudg.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("Email_Invoice", CInt(chkEmail_Invoice.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("Joint_Invoice", CInt(chkJoint_Invoice.Checked), "Number", "JET") & ","

                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("AutoApproveTE", CInt(chkautoappTE.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("AutoApproveEL", CInt(chkautoappEL.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("UseProjectMemoOnInv", CInt(chkProjectMemo.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("AlwaysInBR", CInt(chkAlwaysShowBR.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("StopatCtrlHrs", CInt(chkCtrlHrs.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("StopatCtrlExp", CInt(chkCtrlUnits.Checked), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("NoTax", CInt(chkTaxExempted.Checked), "Number", "JET") & ","

                If ("" & txtInterestDays.Text & "") = "" Then
                    ' Concatenating with "" turns Nothing into an empty string, so both a missing
                    ' and an empty value store 0 without calling CDec.
                    ls_sql = ls_sql & "ProjectIRateDays = 0,"
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectIRateDays", CDec(txtInterestDays.Text).ToString(), "Number", "JET") & ","
                End If

                If ("" & txtInterestMonthly.Text & "") = "" Then
                    ls_sql = ls_sql & "ProjectIRate = 0,"
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectIRate", gf_ConvertNumToUSDecimal(txtInterestMonthly.Text), "Number", "JET") & ","
                End If
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("IncomeAccountID", ddIncomeAccount.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ExpenseAccountID", ddExpenseAccount.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ARAccountID", ddAccountsReceivable.SelectedValue, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("LiabilityAccountID", ddRetLiabilityAcct.SelectedValue, "String", "JET") & ","
                ' class value can be null
                If ddClassList.SelectedValue = "" Then
                    ' With no class selected, the GENERAL_PROJECT_CLASS setting supplies a
                    ' default. If that setting is also empty, the column is set to NULL.
                    Dim lcnGlobal As OleDbConnection = Session("cnGlobal")
                    Dim ls_ProjectsSettings As String = "GENERAL_PROJECT_CLASS"
                    ls_ClassID = mdlGProc.gf_GetSettings(lcnGlobal, ls_ProjectsSettings)
                    If ls_ClassID <> "" Then
                        ' The default class from the settings is written as a guid with the
                        ' session's provider.
                        ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ClassID", ls_ClassID, "guid", Session("gs_DataProvider")) & ","
                    Else
                        ' This is the path when neither a class is selected nor a default class is
                        ' set.
                        ls_sql = ls_sql & "ClassID = NULL , "
                    End If
                Else
                    ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ClassID", ddClassList.SelectedValue, "guid", Session("gs_DataProvider")) & ","
                End If

                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("MainServiceTax", gf_ConvertNumToUSDecimal(MainServiceTax.Text), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("MainExpenseTax", gf_ConvertNumToUSDecimal(MainExpenseTax.Text), "Number", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther5", txtOther5.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther6", txtOther6.Text, "String", "JET") & ","
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("DefaultGroupID", txtDefaultGroup.Text, "String", "JET") & ","
                ' The last column ends with an empty string instead of a comma, so the WHERE
                ' clause follows directly.
                ls_sql = ls_sql & mdlGProc.gf_AppendSQLUpdateString("ProjectOther7", txtOther7.Text, "String", "JET") & ""

                ' Only the row whose ID is in Session("ProjectID") is updated.
                ls_sql = ls_sql + (" WHERE ProjectID IN ('" & Session("ProjectID") & "');")


                ' Session("ls_ConType") holds the contract type from before the edit. Leaving
                ' Marketing or Overhead marks the time entries billable. This runs before the
                ' UPDATE executes, so a later failure of the UPDATE does not undo it.
                If Session("ls_ConType") <> cmbContractType.SelectedValue And (Session("ls_ConType") = "Marketing" Or Session("ls_ConType") = "Overhead") Then
                    Dim strcontractTypeMessage As String
                    strcontractTypeMessage = "Change detected to a marketing / overhead type " & Session("gs_Project_CusLabels_0") & ". "
                    strcontractTypeMessage &= " Time entries will automatically marked as Billable for this " & Session("gs_Project_CusLabels_0") & ""
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript>BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & strcontractTypeMessage & "' ); </script>")
                    fp_MarkTEBillableStatus(True)
                End If
                ' Example: moving from Marketing to Overhead meets both conditions.
                ' fp_MarkTEBillableStatus runs with True and then False, leaving the entries
                ' non-billable, but only the first alert text is shown because both alerts use the
                ' same key.
                If Session("ls_ConType") <> cmbContractType.SelectedValue And (cmbContractType.SelectedValue = "Overhead" Or cmbContractType.SelectedValue = "Marketing") Then
                    Dim strcontractTypeMessage As String
                    strcontractTypeMessage = "Change detected to a marketing / overhead type " & Session("gs_Project_CusLabels_0") & ". "
                    strcontractTypeMessage &= " Time entries will automatically marked as NonBillable for this " & Session("gs_Project_CusLabels_0") & ""
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript>BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & strcontractTypeMessage & "' ); </script>")
                    fp_MarkTEBillableStatus(False)
                End If

                ' Runs the built statement on the session connection. The success message uses its
                ' own key, "Confirmation Message", so an earlier alert does not block it.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & "Data Updated successfully!" & "'); </script>")
                ' Errors from here on are logged only. The success message has already been
                ' registered, so the user is not told about them.
                Try
                    ' The project ID is the first and, except in the phase branch, the only entry
                    ' in the list passed to gp_ArchiveProjectData.
                    If hdnProjectStatusChanged.Value = "True" Then
                        larr_SubProjects = New ArrayList
                        larr_SubProjects.Add(lblID.Text)
                        ' A status of Active calls gp_ArchiveProjectData with False for this
                        ' project alone.
                        If cmbStatus.SelectedValue = "Active" Then
                            mdlGProc.gp_ArchiveProjectData(False, larr_SubProjects)
                        ElseIf hdnPrjPhasesStatusChange.Value = "True" And hdnParentOnly.Value = "False" Then
                            ' When the phase status changed and the project is not parent-only,
                            ' the project itself gets False, then every sub-project gets True.
                            mdlGProc.gp_ArchiveProjectData(False, larr_SubProjects)
                            ls_SubProjects = fp_GetAllSubProjects(lblID.Text.Trim)
                            larr_SubProjects.Clear()
                            ' fp_GetAllSubProjects returns IDs joined by Chr(254). Splitting an
                            ' empty result gives a list with one empty entry.
                            larr_SubProjects.AddRange(ls_SubProjects.Split(Chr(254)))
                            mdlGProc.gp_ArchiveProjectData(True, larr_SubProjects)
                        Else
                            ' Any other new status calls gp_ArchiveProjectData with True for this
                            ' project alone.
                            mdlGProc.gp_ArchiveProjectData(True, larr_SubProjects)
                        End If
                    End If

                    ' hdnPrevClient is updated right after, so the client PO update runs only once
                    ' per client change.
                    If txtClientAjax.Text <> hdnPrevClient.Value Then
                        'update client PO only if the PO field in Project page is empty
                        fpUpdateClientPO()
                        ' Keeps the comparison above from firing again on the next save with the
                        ' same client.
                        hdnPrevClient.Value = txtClientAjax.Text
                    End If
                Catch ex As Exception
                    gp_LogExceptionHandler(ex)
                End Try

                ' Journal and event log writes have their own Try, so a failure here does not
                ' affect the archive and client PO steps above.
                Try
                    Dim lcnGlobal As OleDbConnection = Session("cnGlobal")
                    Dim ls_Settings As String = "FRMPROJECT_PROJECT_TRACKING"
                    ' CBool accepts the stored text; the default "-1" converts to True.
                    blnTrackInJournal = CBool(mdlGProc.gf_GetSettings(lcnGlobal, ls_Settings, "-1"))
                    ' Any hidden change flag adds an extra "Contract Amount, type or Project
                    ' Status Modified" log entry. The journal entry is also written, but only when
                    ' tracking is enabled.
                    If hdnContractAmountChanged.Value = "True" Or hdnContractTypeChanged.Value = "True" Or hdnProjectStatusChanged.Value = "True" Or hdnProjectChangeTrackFields.Value <> "False" Then
                        mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "Modify", "Contract Amount,type or Project Status Modified (" & lblID.Text.Trim & ")")
                        If blnTrackInJournal Then
                            fp_InsertProjectJournalEntery()
                        End If
                    End If
                    ' A plain Modify entry is logged on every save that reaches this point,
                    ' whether or not tracked fields changed.
                    mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString, "Project", "Modify", lblID.Text.Trim & " ")
                Catch ex As Exception
                    gp_LogExceptionHandler(ex)
                End Try
            Catch ex As Exception
                ' Reached for any failure from the partial-entry check through the UPDATE. Nothing
                ' after that failure within the inner Try runs, including the archive steps and
                ' the event log.
                gp_LogExceptionHandler(ex)
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Error Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & "Data could not be updated." & "' ); </script>")
            End Try

            'to make sure the changes in accounts will be refected in journal entries for the project
            Try
                ' Runs even when the save above failed, because it sits outside that Try. The
                ' hidden value is cleared only after fp_UpdateAccounting returns, so a failed sync
                ' is tried again on the next save.
                If hdnTrackChangesInAccounting.Value <> "" Then
                    fp_UpdateAccounting(hdnTrackChangesInAccounting.Value)
                    ' Cleared so the same account change is not passed to fp_UpdateAccounting
                    ' again on a later postback.
                    hdnTrackChangesInAccounting.Value = ""
                End If
            Catch ex As Exception
                gp_LogExceptionHandler(ex)
            End Try

            ' Each custom field is compared with its value captured before the edit. This method
            ' only ever sets these flags to "True" and never clears them.
            If txtOther1.Text <> ls_ProjectOther1.Value Then
                blnProjectOther1.Value = "True"
            End If

            If txtOther2.Text <> ls_ProjectOther2.Value Then
                blnProjectOther2.Value = "True"
            End If

            If txtOther3.Text <> ls_ProjectOther3.Value Then
                blnProjectOther3.Value = "True"
            End If

            If txtOther4.Text <> ls_ProjectOther4.Value Then
                blnProjectOther4.Value = "True"
            End If

            If txtOther5.Text <> ls_ProjectOther5.Value Then
                blnProjectOther5.Value = "True"
            End If

            If txtOther6.Text <> ls_ProjectOther6.Value Then
                blnProjectOther6.Value = "True"
            End If

            If txtOther7.Text <> ls_ProjectOther7.Value Then
                blnProjectOther7.Value = "True"
            End If

            ' For each changed custom field, fp_CheckCustomFieldValueOFPhases is called and
            ' blnPhaseCustomFieldMatch is read right after. The first match shows the panel asking
            ' whether to apply the change to phases; blnUpdatePhases keeps later fields from
            ' setting it up again.
            If blnProjectOther1.Value = "True" Or blnProjectOther2.Value = "True" Or blnProjectOther3.Value = "True" Or blnProjectOther4.Value = "True" Or blnProjectOther5.Value = "True" Or blnProjectOther6.Value = "True" Or blnProjectOther7.Value = "True" Then

                If blnProjectOther1.Value = "True" Then

                    ' Checks the phases against the field's previous value, passed from
                    ' ls_ProjectOther1.
                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther1", ls_ProjectOther1.Value)

                    ' Only this first field also makes popDiv visible, and it sets blnUpdatePhases
                    ' without checking its current value.
                    If blnPhaseCustomFieldMatch.Value = "True" Then
                        LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                        pnlUpdateCustomFields.Style.Add("top", "170px")
                        pnlUpdateCustomFields.Style.Add("left", "270px")
                        pnlUpdateCustomFields.Visible = True
                        pnlBottom.Enabled = False
                        popDiv.Visible = True
                        blnUpdatePhases.Value = "True"
                    End If

                    ' The match result and the matched project list are reset after each field, so
                    ' one field's result does not carry into the next check.
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty
                End If

                If blnProjectOther2.Value = "True" Then

                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther2", ls_ProjectOther2.Value)
                    If blnPhaseCustomFieldMatch.Value = "True" Then

                        ' If an earlier field already set up the prompt, the panel and the message
                        ' are left as they are.
                        If blnUpdatePhases.Value <> "True" Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty

                End If

                If blnProjectOther3.Value = "True" Then
                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther3", ls_ProjectOther3.Value)
                    If blnPhaseCustomFieldMatch.Value = "True" Then
                        If blnUpdatePhases.Value <> "True" Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty

                End If

                If blnProjectOther4.Value = "True" Then
                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther4", ls_ProjectOther4.Value)
                    If blnPhaseCustomFieldMatch.Value = "True" Then
                        If blnUpdatePhases.Value <> "True" Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty

                End If

                If blnProjectOther5.Value = "True" Then
                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther5", ls_ProjectOther5.Value)
                    ' The hidden value is converted to Boolean implicitly. "True" and "False"
                    ' convert; an empty value would throw and be caught by the outer handler.
                    If blnPhaseCustomFieldMatch.Value Then
                        ' CBool on an empty blnUpdatePhases value throws, which skips the
                        ' remaining custom field checks and resets through the outer Catch.
                        If Not CBool(blnUpdatePhases.Value) Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty
                End If

                If blnProjectOther6.Value = "True" Then

                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther6", ls_ProjectOther6.Value)
                    If blnPhaseCustomFieldMatch.Value = "True" Then
                        If blnUpdatePhases.Value <> "True" Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty


                End If
                If blnProjectOther7.Value = "True" Then
                    fp_CheckCustomFieldValueOFPhases(lblID.Text.Trim, "ProjectOther7", ls_ProjectOther7.Value)
                    If blnPhaseCustomFieldMatch.Value = "True" Then
                        If Not blnUpdatePhases.Value = "True" Then
                            blnUpdatePhases.Value = "True"
                            LblMsgUnbilledTendEl.Text = "Would you like the changes in Custom Field to be applied to all the phases and sub phases of this " & Session("gs_Project_CusLabels_0")
                            pnlUpdateCustomFields.Style.Add("top", "170px")
                            pnlUpdateCustomFields.Style.Add("left", "270px")
                            pnlUpdateCustomFields.Visible = True
                            pnlBottom.Enabled = False
                        End If
                    End If
                    blnPhaseCustomFieldMatch.Value = "False"
                    strCustomFieldMatchedProjects.Value = String.Empty
                End If
            End If
            ' Update the security groups selected in the update panel
            mdlGProc.gp_SetLstGroup(lblID.Text.Trim, "Project", lstGroups)
            ' Clear the selected client in the Before update field
            hdnOldClient.Value = txtClientAjax.Text.Trim
            ' Removing onchange and clearing the tracking hidden fields means the next postback
            ' detects only changes made after this save.
            txtContractAmt.Attributes.Remove("onchange")
            ' Emptying this means the "Main" alert is shown again on any later save with status
            ' Main.
            hiddenProjPhase.Value = ""
            hdnMainProjAddress.Value = ""
            FSChildNodes.Clear()
            Session("ProjectID") = lblID.Text
            hdnContractAmountChanged.Value = ""
            hdnPrjPhasesStatusChange.Value = ""
            ' Marks that an update has run, for code that reads fs_isUpdate later.
            fs_isUpdate = True
            ' Assigning the Boolean False to the string Value stores "False".
            hdnPrjPhasesCustomInvoicenoChange.Value = False
        Catch ex As Exception
            ' Catches anything the inner handlers miss, including a failure in the custom field
            ' prompt or the resets. It only logs the error and shows no alert.
            gp_LogExceptionHandler(ex)
        End Try
    End Sub

#End Region

End Class
