Imports System.Data.OleDb
Imports BQTimeLock2017Netx64
Imports Jayrock
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Partial Public Class Client_Edit
    Inherits BasePage

#Region "Update Section"

    ''' <summary>
    ''' Saves the edited client. It checks input and works out the client-since date first, then
    ''' builds one UPDATE Client statement by string concatenation and may also update the client's
    ''' projects. It then runs the follow-up steps: change flags, event log, optional auto-created
    ''' project, inactive-project and project-data updates, and the address prompt. The first Try
    ''' block returns on any failure before SQL is built. The second logs the exception and skips
    ''' every remaining step after the failing one.
    ''' </summary>
    Private Sub fp_Update()
        Dim ls_SQL As String = String.Empty
        Dim ls_ClientSinceString As String = String.Empty


        Try
            ' If the custom fields fail validation, the method returns before anything is written.
            ' That validation step is expected to show its own message.
            If Not objCustomUIClient.ValidateOtherFieldsForTypes(Page) Then
                Return
            End If
            ' The manager is checked only when one was typed. A blank manager skips the lookup and
            ' is written as an empty EmployeeID.
            If (txtcClientManager.Text <> String.Empty) Then
                If (mdlGproc.gf_IsEmployeeExists(txtcClientManager.Text.Trim()) = False) Then
                    ' The alert shows the custom client label as its title. Returning here leaves
                    ' the Client row untouched.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session.Item("Client_CustomLabel") & "','The manager you have entered does not exist in the database.' ); </script>")
                    Return
                End If
            End If
            ' With no date entered, today's date is used. Otherwise the typed text is parsed with
            ' CDate. Text that is not a date throws, and the catch below logs it and abandons the
            ' save.
            If txtClientSince.Text.Length < 1 Then
                ' The session gets a Date value in this branch but the raw textbox string in the
                ' other. Readers of ClientSinceDate must accept both.
                Session("ClientSinceDate") = Date.Today.Date
                ls_ClientSinceString = mdlGproc.gf_ConvertDateToString(Date.Today.Day, Date.Today.Month, Date.Today.Year)
            Else
                Session("ClientSinceDate") = txtClientSince.Text
                ls_ClientSinceString = mdlGproc.gf_ConvertDateToString(CDate(txtClientSince.Text).Day, CDate(txtClientSince.Text).Month, CDate(txtClientSince.Text).Year)
            End If

        Catch ex As Exception
            ' Any failure in this validation block ends the save here. Nothing from the second
            ' block runs.
            gp_LogExceptionHandler(ex)
            Return
        End Try

        Dim ls_CurrencyID As String
        Dim ls_CurrencyCriteria As String
        Dim ls_TermID As String
        Dim lg_TermID As System.Guid
        Dim lg_CurrencyID As System.Guid
        Dim ls_TermCriteria As String
        Dim ls_UpdateProjectSQL As String
        Try
            ' Every assignment below ends in a comma except the last one, ClientMIFile. That final
            ' assignment must stay last, directly before the WHERE clause is added.
            ls_SQL = "UPDATE Client SET "

            ' Jet needs date literals wrapped in #...#, while other providers take quoted strings.
            ' LastUpdated is the current local time converted to UTC and passed with True to
            ' MakeUSDATE. ClientSince is passed with False.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_SQL = ls_SQL & "ClientSince = #" & mdlGProc.MakeUSDATE((ls_ClientSinceString), False) & "#, "
                ls_SQL = ls_SQL & "LastUpdated = #" & mdlGProc.MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "#, "
            Else
                ls_SQL = ls_SQL & "ClientSince = '" & mdlGProc.MakeUSDATE((ls_ClientSinceString), False) & "',"
                ls_SQL = ls_SQL & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "',"
            End If
            ' Most text fields have single quotes removed and then go through gf_CleanString.
            ' Company, memo, tax, group and template file names are passed as typed.
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientCompany", txtCliCo.Text, "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientStreet", mdlGproc.gf_CleanString(txtCliSt.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientStreet2", mdlGproc.gf_CleanString(txtStreet2.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientCity", mdlGproc.gf_CleanString(txtCliCity.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientState", mdlGproc.gf_CleanString(txtCliState.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientCountry", mdlGproc.gf_CleanString(txtCliCountry.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientEmail", mdlGproc.gf_CleanString(txtCliEmail.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientURL", mdlGproc.gf_CleanString(txtCliWeb.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientOther1", mdlGproc.gf_CleanString(txtOther1.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientOther2", mdlGproc.gf_CleanString(txtOther2.Text.Replace("'", "")), "String") & ","
            ' The zip code goes through the phone-number cleaner with a second argument of False.
            ' Phone, fax, federal ID and mobile use the call's default.
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientZip", gf_CleanPhoneNumber(txtCliZip.Text.Replace("'", ""), False), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientPhone", gf_CleanPhoneNumber(txtCliPhone.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientFax", gf_CleanPhoneNumber(txtCliFax.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientFedID", gf_CleanPhoneNumber(txtCliFedId.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMemo", txtCliMemo.Text, "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("Status", mdlGproc.gf_CleanString(cmbClientStatus.SelectedValue), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("EmployeeID", mdlGproc.gf_CleanString(txtcClientManager.Text), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMainSalt", mdlGproc.gf_CleanString(ddClientSalute.SelectedValue), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientFName", mdlGproc.gf_CleanString(txtFName.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMI", mdlGproc.gf_CleanString(txtMI.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientLName", mdlGproc.gf_CleanString(txtLastName.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMainExt", mdlGproc.gf_CleanString(txtExt.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMainPhone", gf_CleanPhoneNumber(txtPhone.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("MobileNumber", gf_CleanPhoneNumber(txtMobile.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMainFax", mdlWebUI.gf_CleanPhoneNumber(txtFax.Text.Replace("'", "")), "String") & ","
            ' The dropdown values go into the session first. Clie_TermID keeps the dropdown value
            ' unless the name lookup below returns a parsable GUID.
            Session("Clie_TermID") = ddClientTerm.SelectedValue.ToString()
            Session("Clie_TermName") = ddClientTerm.SelectedItem.Text
            Session("Clie_CurrencyCountry") = ddClientCurrency.SelectedValue.ToString()
            If Session("Clie_TermName") <> "" Then
                ' The term is looked up by its display name, with quotes doubled for the SQL
                ' literal.
                ls_TermCriteria = "SELECT TermID FROM TermsTable WHERE Name = '" & Session("Clie_TermName").ToString().Replace("'", "''") & "'"
                ls_TermID = mdlGDataAccess.gf_ExecuteQueryScalar(ls_TermCriteria, Session("cnGlobal"))


                ' The "D" format accepts only the 36-character hyphenated form. A braced,
                ' unhyphenated or empty result fails to parse and leaves the dropdown value in
                ' place.
                If (System.Guid.TryParseExact(ls_TermID, "D", lg_TermID)) Then
                    Session("Clie_TermID") = lg_TermID.ToString
                End If
            End If
            ' Reset to DBNull on every save. If the country is blank or the lookup returns no
            ' valid GUID, the CurrencyID column is left out and keeps its stored value.
            Session("Clie_CurrencyID") = DBNull.Value
            If Session("Clie_CurrencyCountry") <> "" Then
                ls_CurrencyCriteria = "SELECT CurrencyID FROM CurrencyMultiplier WHERE Country = '" & Session("Clie_CurrencyCountry").ToString().Replace("'", "''") & "'"
                ls_CurrencyID = mdlGDataAccess.gf_ExecuteQueryScalar(ls_CurrencyCriteria, Session("cnGlobal"))
                If (System.Guid.TryParseExact(ls_CurrencyID, "D", lg_CurrencyID)) Then
                    Session("Clie_CurrencyID") = lg_CurrencyID.ToString
                End If
            End If

            ' Nothing or DBNull skips the TermID assignment entirely. SQL Server gets a quoted,
            ' braced GUID, and every other provider gets an unquoted braced literal.
            If Session("Clie_TermID") IsNot Nothing Then
                If Not IsDBNull(Session("Clie_TermID")) Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQL = ls_SQL & "TermID = '{" & Session("Clie_TermID").ToString() & "}', "
                    Else
                        ls_SQL = ls_SQL & "TermID = {" & Session("Clie_TermID").ToString() & "}, "
                    End If
                End If
            End If

            If Session("Clie_CurrencyID") IsNot Nothing Then
                If Not IsDBNull(Session("Clie_CurrencyID")) Then
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_SQL = ls_SQL & "CurrencyID = '{" & Session("Clie_CurrencyID").ToString() & "}', "
                    Else
                        ls_SQL = ls_SQL & "CurrencyID = {" & Session("Clie_CurrencyID").ToString() & "}, "
                    End If
                End If
            End If
            ' SelectedItem must exist on both fund-source lists. If it is Nothing, the exception
            ' is caught below and the client is not updated.
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("FSID", cmbsFS.SelectedItem.Value, "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("FSExpID", cmbFSExp.SelectedItem.Value, "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientOther3", mdlGproc.gf_CleanString(txtOther3.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientOther4", mdlGproc.gf_CleanString(txtOther4.Text.Replace("'", "")), "String") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientOther5", mdlGproc.gf_CleanString(txtOther5.Text.Replace("'", "")), "String") & ","

            ' The tax rates are passed with the "Number" type and without quote stripping or
            ' cleaning.
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("MainServiceTax", Me.MainServiceTax.Text, "Number") & ","
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("MainExpenseTax", Me.MainExpenseTax.Text, "Number") & ","
            ' Checkbox states are added as the provider-specific boolean from
            ' gf_GetCheckBoxBooleanValue, without quotes.
            ls_SQL = ls_SQL & "NoTax = " & mdlWebUI.gf_GetCheckBoxBooleanValue(chkTaxExempted.Checked) & ", "
            ls_SQL = ls_SQL & "MSTNoItemTax = " & mdlWebUI.gf_GetCheckBoxBooleanValue(ChckMstToExcludeSrvctax.Checked) & ", "
            ls_SQL = ls_SQL & "METNoItemTax = " & mdlWebUI.gf_GetCheckBoxBooleanValue(ChckMetToExcludeExpnstax.Checked) & ", "

            ls_SQL = ls_SQL & "Joint_Invoice = " & mdlWebUI.gf_GetCheckBoxBooleanValue(chkJointInvoice.Checked) & ", "
            ls_SQL = ls_SQL & "Email_Invoice = " & mdlWebUI.gf_GetCheckBoxBooleanValue(chkEmailInvoice.Checked) & ", "

            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("DefaultGroupID", txtClientDefaultGroup.Text, "String") & ","

            ' The message is truncated to 255 characters before quotes are removed, so the stored
            ' value can be shorter. Writing back to the textbox means the user sees the truncated
            ' text after postback.
            If txtMsgOnInvoice.Text.Length > 255 Then
                txtMsgOnInvoice.Text = txtMsgOnInvoice.Text.Substring(0, 255)
            End If
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("MessageOnInvoice", mdlGproc.gf_CleanString(txtMsgOnInvoice.Text.Replace("'", "")), "String") & ","

            ' Each of the four document kinds (invoice, joint invoice, statement, MI) stores
            ' "Custom" or "Standard" from its checkbox, followed by its file name.
            If chkInvType.Checked Then
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientInvoiceType", "Custom", "String") & ","
            Else
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientInvoiceType", "Standard", "String") & ","
            End If

            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientInvoiceFile", ((txtInvFile.Text)), "String") & ","

            If chkJointType.Checked Then
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientJointInvType", "Custom", "String") & ","
            Else
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientJointInvType", "Standard", "String") & ","
            End If

            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientJointInvFile", ((txtJointFile.Text)), "String") & ","

            If chkStatType.Checked Then
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientStatementType", "Custom", "String") & ","
            Else
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientStatementType", "Standard", "String") & ","
            End If

            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientStatementFile", ((txtStatFile.Text)), "String") & ","

            If chkMIType.Checked Then
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMIType", "Custom", "String") & ","
            Else
                ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMIType", "Standard", "String") & ","
            End If
            ls_SQL = ls_SQL & gf_AppendSQLUpdateString("ClientMIFile", ((txtMIFile.Text)), "String") & " "

            ' Runs only when the hidden field holds exactly "true". The Project update executes
            ' before the Client update, so it is kept even if the client statement fails.
            If hdnUpdateProjectTemplate.Value = "true" Then
                ls_UpdateProjectSQL = "UPDATE Project SET "
                ' LastUpdated always comes first, so every optional column below can safely start
                ' with a comma.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_UpdateProjectSQL = ls_UpdateProjectSQL & " LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "# "
                Else
                    ls_UpdateProjectSQL = ls_UpdateProjectSQL & " LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "' "
                End If
                ' Only kinds marked Custom are pushed to the projects. An empty file name writes
                ' NULL, and unchecked kinds leave the projects' values alone.
                If chkInvType.Checked Then
                    If txtInvFile.Text = "" Then
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectInvoiceFile = NULL"
                    Else
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectInvoiceFile='" & txtInvFile.Text.Replace("'", "''") & "'"
                    End If
                End If
                If chkJointType.Checked Then
                    If txtJointFile.Text = "" Then
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectJointInvFile = NULL"
                    Else
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectJointInvFile='" & txtJointFile.Text.Replace("'", "''") & "'"
                    End If
                End If
                If chkStatType.Checked Then
                    If txtStatFile.Text = "" Then
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectStatementFile = NULL"
                    Else
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectStatementFile='" & txtStatFile.Text.Replace("'", "''") & "'"
                    End If
                End If
                If chkMIType.Checked Then
                    If txtMIFile.Text = "" Then
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectMIFile = NULL"
                    Else
                        ls_UpdateProjectSQL = ls_UpdateProjectSQL & ",ProjectMIFile='" & txtMIFile.Text.Replace("'", "''") & "'"
                    End If
                End If
                ' Every project whose ClientID matches the session's current client is affected.
                ls_UpdateProjectSQL = ls_UpdateProjectSQL + " WHERE ClientID = '" & Session("cClientID") & "';"
                mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), ls_UpdateProjectSQL)
            End If
            ls_SQL = ls_SQL + " WHERE ClientID = '" & Session("cClientID") & "';"

            mdlGDataAccess.gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), ls_SQL)
            ' Called only after the client UPDATE has executed without throwing.
            fp_SetChangedFieldFlags()
            ' Event-log failures are swallowed so they cannot stop the auto-add and project
            ' updates that follow. When an automatic note exists, the previous client ID with the
            ' note appended is logged instead of the current ID.
            Try
                If (fs_AutomaticPJNote = String.Empty) Then
                    mdlGproc.WriteToEventLogFile(Session("gs_UserID").ToString(), "Client", "Modify", Session("cClientID"))
                Else
                    mdlGproc.WriteToEventLogFile(Session("gs_UserID").ToString(), "Client", "Modify", ViewState("ls_PrevClientID") + fs_AutomaticPJNote)
                End If
            Catch ex As Exception

            End Try
            ' An auto-added project needs a project code. With the box checked and the code blank,
            ' only an alert is shown and no project is created.
            If chkAutoAdd.Checked And txtProjCode.Text = "" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session.Item("Client_CustomLabel") & "','You have chosen to create a new Project for this client automatically. This operation can not be completed if the Project Code is blank.'); </script>")
            Else
                If chkAutoAdd.Checked Then
                    ' After a successful add, the checkbox and code fields are cleared so the next
                    ' save does not create the same project again.
                    If ChkNewProjValues(True) = True Then
                        fp_AutoAddNewProject()
                        chkAutoAdd.Checked = False
                        txtProjCode.Text = ""
                        txtProjPhase.Text = ""
                    End If
                End If
            End If
            fp_UpdateInactiveClientProjects(Hidden1.Value)
            fp_UpdateClientProjectData()
            ' Registered only if all the preceding steps completed. Any earlier exception jumps to
            ' the catch, and no success message appears.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
            fp_ConfirmAddressChangeProjects()
            ' Exit Try leaves through the Finally block, like a normal fall-through.
            Exit Try
        Catch ex As Exception
            gp_LogExceptionHandler(ex)
        Finally


            ls_SQL = Nothing
            ls_ClientSinceString = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Asks whether to copy an address change to the client's projects. It exits when the Project
    ''' security setting 1 is off, or when the client has no projects. The old address in
    ''' hdnOldAddress is compared with the current raw fields joined as
    ''' street|street2|country|city|state|zip. For example, "1 Main||US|Austin|TX|78701" versus "1
    ''' Main||US|Austin|TX|78702" differs, so the confirm dialog is raised. The user's answer goes
    ''' into hdnUpdateProjectAddress.
    ''' </summary>
    Private Sub fp_ConfirmAddressChangeProjects()

        If Not mdlGproc.gf_GetSingleSecuritySetting(SecurityModuleID.Project, 1) Then
            Exit Sub
        End If

        ' The count comes back as a String. VB converts it to a number for the > 0 comparison.
        Dim ls_Data As String = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT COUNT(ProjectID) FROM Project WHERE ClientID='" & Session("cClientID") & "'", Session("cnGlobal"), "Integer")
        If ls_Data > 0 Then
            Dim ls_OldAddress As String = hdnOldAddress.Value
            ' Unlike the UPDATE, these values are neither cleaned nor stripped of quotes. The old
            ' address must be stored in the same raw format and field order for unchanged
            ' addresses to compare equal.
            Dim ls_NewAddress As String = txtCliSt.Text + "|" + txtStreet2.Text + "|" + txtCliCountry.Text + "|" + txtCliCity.Text + "|" + txtCliState.Text + "|" + txtCliZip.Text
            If ls_OldAddress <> ls_NewAddress Then
                BQJavaScriptGlobalLib.Confirm("Would you like to update the address of all projects associated to the client?", "hdnUpdateProjectAddress", "Confirmation", "Ok", "Cancel", "false")
            End If
        End If

    End Sub
    Private Sub fpgetMET_MST()
        ' The company's default service and expense tax rates are cached in the session as Double
        ' values for the client form.
        Session("ClieMainServiceTax") = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT MainServiceTax FROM company;", Session("cnGlobal"), "Double")
        Session("ClieMainExpenseTax") = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT MainExpenseTax FROM company;", Session("cnGlobal"), "Double")
    End Sub

    ''' <summary>
    ''' Returns False and shows a startup-script alert when the client ID is blank or only
    ''' whitespace. ValidationFailed is reset to False on every call and is not set back to True
    ''' here.
    ''' </summary>
    Private Function ff_RequiredFieldsExists() As Boolean
        ViewState("ValidationFailed") = False

        If Trim(txtCliID.Text) = "" Then
            ' RegisterStartupScript runs the alert after the page has rendered. The update path
            ' instead uses RegisterClientScriptBlock.
            Me.Page.ClientScript.RegisterStartupScript(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session.Item("Client_CustomLabel") & "','" & Session.Item("Client_CustomLabel") & " ID is a required field and cannot be left blank.'); </script>")
            Return False
        End If
        Return True
    End Function
#End Region
End Class
