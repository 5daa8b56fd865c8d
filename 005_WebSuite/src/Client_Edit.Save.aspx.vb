' Saves a new client from the edit form. A chain of checks runs first: required fields, the
' auto-add project inputs, a duplicate ID, the Other-tab fields and whether the manager exists.
' Any failure ends the save without writing. The record is then inserted by filling an empty
' DataTable shaped like the Client table, adding one row and letting an OleDbCommandBuilder
' generate the INSERT. Afterwards the page logs history, keeps a snapshot of the stored row,
' updates group tables, switches into edit mode and can auto-create a project from values
' ChkNewProjValues copied into page fields. Session carries the shared connection and intermediate
' values such as the term, currency and client ID between these steps.
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class Client_Edit
    Inherits BasePage

#Region "Double Click Prevention Routine"

    ''' <summary>
    ''' Runs the checks in order and returns at the first failure, so later checks never run once
    ''' one fails. Each validator registers its own alert, so this method shows nothing itself for
    ''' those exits. Any exception, from date parsing to the insert, is caught by the outer handler
    ''' and logged. In that case the success message and the switch to edit mode never happen.
    ''' </summary>
    Private Sub fp_SaveRecord()

        Dim strSQLString, strDate As String
        Dim strNow As Object
        Dim er As String = String.Empty

        Dim udpCmd As OleDbCommand
        Dim udpDA As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim dt As DataTable
        Dim eventId As String
        strSQLString = String.Empty
        strDate = String.Empty
        eventId = String.Empty

        Dim udpCmdSynch As OleDbCommand

        Try
            Dim dr As DataRow

            'Check to see if the required fields (user defined) have a value, if not nothing
            'should be saved to the db.
            If ff_RequiredFieldsExists() = False Then
                ' Only this exit records a flag in ViewState; the other early exits leave no trace
                ' apart from their alert.
                Me.ViewState("ValidationFailed") = True
                Exit Sub
            End If


            ' ChkNewProjValues returns True only when the auto-add box is checked and its inputs
            ' pass, so the save stops here when a project was requested with incomplete values.
            If chkAutoAdd.Checked = True Then
                Dim retValue As Boolean
                retValue = ChkNewProjValues()
                If retValue = False Then Exit Sub
            End If


            'PRB1100 CHECK IF THE CLIENT IS DUPLICATE BEFORE ADDING RECORD
            If ff_IsDuplicateClientID(txtCliID.Text) = True Then Exit Sub

            ' Check if all required fields are entered for the Other tab control
            ' If not then no update takes place and the function displays a MessageBox stated the same.
            '
            If objCustomUIClient.ValidateOtherFieldsForTypes(Page) = False Then
                ' A False result from ValidateOtherFieldsForTypes stops the save silently here;
                ' any message has to come from that call.
                Exit Sub
            End If

            ' The manager is optional. A non-blank entry must match an existing employee, or the
            ' save stops with an alert.
            If (txtcClientManager.Text.Trim() <> String.Empty) Then
                If Not gf_IsEmployeeExists(txtcClientManager.Text.Trim()) Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','The manager you have entered does not exist in the database.' ); </script>")
                    Return
                End If
            End If


            ' A blank "client since" falls back to today. A typed value is parsed with CDate, so
            ' text that is not a date throws into the outer handler and nothing is saved.
            If txtClientSince.Text.Length < 1 Then
                Session("ClientSinceDate") = Today.Date
                strNow = gf_ConvertDateToString(DateTime.Today.Day, DateTime.Today.Month, DateTime.Today.Year)
            Else
                Session("ClientSinceDate") = txtClientSince.Text
                strNow = gf_ConvertDateToString(CDate(txtClientSince.Text).Day, CDate(txtClientSince.Text).Month, CDate(txtClientSince.Text).Year)
            End If
            'Save a record to the table simply by updating the data table.
            '
            strSQLString = "SELECT Client.* " &
            "FROM Client " &
            "WHERE 1 = 2 ;"
            ' The WHERE 1 = 2 filter returns no rows but still gives the adapter the Client
            ' table's column layout. This lets the DataTable and the command builder know every
            ' column without loading data.
            udpDA = New OleDbDataAdapter(strSQLString, CType(Session("cnGlobal"), OleDbConnection))
            dt = New DataTable
            ' The builder must exist before Update is called, because it derives the INSERT
            ' command from the adapter's SELECT.
            cb = New System.Data.OleDb.OleDbCommandBuilder(udpDA)
            udpDA.Fill(dt)


            ' The new row has one slot per Client column. Columns not assigned below are left at
            ' the row's default value.
            dr = dt.NewRow

            ''ClientID  Client Code
            Session("cClientID") = txtCliID.Text.Trim()
            ' The trimmed ID is also kept in Session("cClientID"), which gp_UpdateGroupTables
            ' reads after the insert.
            dr.Item("ClientID") = txtCliID.Text.Trim()
            ''ClientCompany  Company
            dr.Item("ClientCompany") = gf_ValidateConstraints(txtCliCo.Text.Trim(), "String")
            ''ClientStreet  Address
            dr.Item("ClientStreet") = gf_ValidateConstraints(txtCliSt.Text.Trim(), "String")
            ''ClientStreet2  Address 2
            dr.Item("ClientStreet2") = gf_ValidateConstraints(txtStreet2.Text.Trim(), "String")
            ''ClientCity  City
            dr.Item("ClientCity") = gf_ValidateConstraints(txtCliCity.Text.Trim(), "String")
            ''ClientState  State
            dr.Item("ClientState") = gf_ValidateConstraints(txtCliState.Text.Trim(), "String")
            ''ClientCountry  Country
            dr.Item("ClientCountry") = gf_ValidateConstraints(txtCliCountry.Text.Trim(), "String")
            ''ClientEmail  Email
            dr.Item("ClientEmail") = gf_ValidateConstraints(txtCliEmail.Text.Trim(), "String")
            ''ClientURL  Web
            dr.Item("ClientURL") = gf_ValidateConstraints(txtCliWeb.Text.Trim(), "String")
            ''ClientOther1  Other 1
            dr.Item("ClientOther1") = gf_ValidateConstraints(txtOther1.Text.Trim(), "String")
            ''ClientOther2  Other 2
            dr.Item("ClientOther2") = gf_ValidateConstraints(txtOther2.Text.Trim(), "String")

            ''ClientZip  Zip

            dr.Item("ClientZip") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtCliZip.Text, False), "String")
            ''ClientPhone  Phone

            dr.Item("ClientPhone") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtCliPhone.Text, True), "String")

            ''MobileNumber
            dr.Item("MobileNumber") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtMobile.Text, True), "String")

            ''ClientFax  Fax
            dr.Item("ClientFax") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtCliFax.Text, True), "String")

            ''ClientFedID  FedID
            dr.Item("ClientFedID") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtCliFedId.Text, True), "String")

            ''ClientMemo  Note
            dr.Item("ClientMemo") = gf_ValidateConstraints(txtCliMemo.Text.Trim(), "String")

            ''TblClients Status 
            dr.Item("Status") = gf_ValidateConstraints(cmbClientStatus.SelectedValue, "String")

            ''ClientMainSalt Salutation
            dr.Item("ClientMainSalt") = gf_ValidateConstraints(ddClientSalute.SelectedValue, "String")

            ''ClientFName  Main Contact
            dr.Item("ClientFName") = gf_ValidateConstraints(txtFName.Text, "String")
            ''ClientMI  Main Contact
            dr.Item("ClientMI") = gf_ValidateConstraints(txtMI.Text, "String")
            ''ClientLName  Main Contact
            dr.Item("ClientLName") = gf_ValidateConstraints(txtLastName.Text, "String")
            ''ClientMainExt Main Contact
            dr.Item("ClientMainExt") = gf_ValidateConstraints(txtExt.Text, "String")
            'ClientMainPhone Main Contact
            dr.Item("ClientMainPhone") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtPhone.Text, True), "String")
            'ClientMainFax Main Contact
            dr.Item("ClientMainFax") = gf_ValidateConstraints(gf_CleanPhoneNumber(txtFax.Text, True), "String")
            'MainExpenseTax Tax
            dr.Item("MainExpenseTax") = gf_ValidateConstraints(MainExpenseTax.Text, "String")
            ''MainServiceTax Tax
            dr.Item("MainServiceTax") = gf_ValidateConstraints(MainServiceTax.Text, "String")

            ''NoTax Tax Exempted
            dr.Item("NoTax") = CShort(chkTaxExempted.Checked)
            ''Exclude Service Tax Item Tax from this customer field
            dr.Item("MSTNoItemTax") = CShort(ChckMstToExcludeSrvctax.Checked)
            ''Exclude Expense Tax Item Tax from this customer field
            dr.Item("METNoItemTax") = CShort(ChckMetToExcludeExpnstax.Checked)
            'ClientOther3 Other3
            dr.Item("ClientOther3") = gf_ValidateConstraints(txtOther3.Text, "String")
            'ClientOther4 Other4
            dr.Item("ClientOther4") = gf_ValidateConstraints(txtOther4.Text, "String")
            'ClientOther5 Other5
            dr.Item("ClientOther5") = gf_ValidateConstraints(txtOther5.Text, "String")

            ' CShort on a Boolean gives -1 for True and 0 for False, so a checked box is stored as
            ' -1. The other checkbox columns use the same conversion.
            dr.Item("Joint_Invoice") = CShort(chkJointInvoice.Checked)

            'EmployeeID ClientManager
            dr.Item("EmployeeID") = gf_ValidateConstraints(txtcClientManager.Text, "String")
            ' Uses the same -1/0 conversion as the other checkbox columns.
            dr.Item("Email_Invoice") = CShort(chkEmailInvoice.Checked)
            ' Text longer than 255 characters is cut to its first 255.
            If txtMsgOnInvoice.Text.Length > 255 Then
                ' The textbox itself is shortened, so the user sees the cut text after the
                ' postback. The 255-character limit applies to the text before gf_CleanString
                ' runs.
                txtMsgOnInvoice.Text = txtMsgOnInvoice.Text.Substring(0, 255)
            End If
            dr.Item("MessageOnInvoice") = gf_ValidateConstraints(gf_CleanString(txtMsgOnInvoice.Text), "String")
            'ClientSince Main Contact

            dr.Item("ClientSince") = strNow

            ''ClientLast Updated
            dr.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())

            ''TermID Term (ID to Name)

            Dim strTermName As String
            Dim strTermID As String
            Dim strCurrencyCountry As String
            Dim strCurrencyID As String


            ' The dropdown values seed the term and currency in Session; the lookups below may
            ' overwrite them.
            Session("Clie_TermID") = ddClientTerm.SelectedValue.ToString
            Session("Clie_CurrencyCountry") = ddClientCurrency.SelectedValue.ToString

            ''------------------------------------------------------
            ''TermID Term (ID to Name)
            ''------------------------------------------------------
            If (Session("Clie_TermName") <> "") Then
                ' When a term name is held in Session, the term ID is looked up by that name and
                ' replaces the dropdown value. Single quotes are doubled so a name such as O'Neil
                ' stays inside the SQL string literal.
                strSQLString = "SELECT TermID FROM TermsTable WHERE Name = '" & Replace(CStr(Session("Clie_TermName")), "'", "''") & "'"
                strTermID = gf_ExecuteQueryScalar(strSQLString, Session("cnGlobal"))
                Session("Clie_TermID") = strTermID.ToString
            End If

            ' When the currency country is empty, the client and its auto-added project get no
            ' currency.
            Session("Clie_CurrencyID") = DBNull.Value
            ' The currency ID is looked up by country name, with the same quote doubling.
            If (Session("Clie_CurrencyCountry") <> "") Then
                strSQLString = "SELECT CurrencyID FROM CurrencyMultiplier WHERE Country = '" & Replace(CStr(Session("Clie_CurrencyCountry")), "'", "''") & "'"
                strCurrencyID = gf_ExecuteQueryScalar(strSQLString, Session("cnGlobal"))
                Session("Clie_CurrencyID") = strCurrencyID.ToString
            End If


            If Not Session("Clie_TermID") Is Nothing Then
                If (Session("Clie_TermID") <> "") Then
                    If Not (IsDBNull(Session("Clie_TermID"))) Then

                        ' The ID is wrapped in braces, so a stored value abc is written as {abc}.
                        ' It is written only when the value is present and non-empty; otherwise
                        ' TermID keeps the row default.
                        dr.Item("TermID") = "{" & Session("Clie_TermID").ToString & "}"

                    End If
                End If
            End If

            If Not Session("Clie_CurrencyID") Is Nothing AndAlso Session("Clie_CurrencyCountry") <> "" Then
                If Not (IsDBNull(Session("Clie_CurrencyID"))) AndAlso Session("Clie_CurrencyID").ToString <> "" Then

                    ' CurrencyID is set only when both the country and the looked-up ID are
                    ' non-empty. With no country, Clie_CurrencyID stays DBNull and the column
                    ' keeps the row default.
                    dr.Item("CurrencyID") = "{" & Session("Clie_CurrencyID").ToString & "}"

                End If
            End If


            ' Both IDs come from the selected item of each dropdown and are stored without
            ' gf_ValidateConstraints.
            dr.Item("FSID") = cmbsFS.SelectedItem.Value
            dr.Item("FSExpID") = cmbFSExp.SelectedItem.Value


            ''Default Group Change
            If txtClientDefaultGroup.Text.Trim() <> "" Then
                dr.Item("DefaultGroupID") = gf_ValidateConstraints(txtClientDefaultGroup.Text.Trim(), "String")
            Else
                ' A blank default group becomes "ALL" in both the textbox and the row.
                txtClientDefaultGroup.Text = "ALL"
                dr.Item("DefaultGroupID") = gf_ValidateConstraints(txtClientDefaultGroup.Text.Trim(), "String")
            End If

            ''Template Folder changes
            If chkInvType.Checked = True Then
                ' Each of the four template types follows the same pattern: a checked box stores
                ' "Custom", otherwise an empty value. The matching file name is saved whether or
                ' not the box is checked.
                dr.Item("ClientInvoiceType") = "Custom"
            Else
                dr.Item("ClientInvoiceType") = gf_ValidateConstraints("", "String")
            End If
            dr.Item("ClientInvoiceFile") = gf_ValidateConstraints(gf_CleanString(txtInvFile.Text), "String")

            If chkJointType.Checked = True Then
                dr.Item("ClientJointInvType") = "Custom"
            Else
                dr.Item("ClientJointInvType") = gf_ValidateConstraints("", "String")
            End If
            dr.Item("ClientJointInvFile") = gf_ValidateConstraints(gf_CleanString(txtJointFile.Text), "String")

            If chkStatType.Checked = True Then
                dr.Item("ClientStatementType") = "Custom"
            Else
                dr.Item("ClientStatementType") = gf_ValidateConstraints("", "String")
            End If
            dr.Item("ClientStatementFile") = gf_ValidateConstraints(gf_CleanString(txtStatFile.Text), "String")

            If chkMIType.Checked = True Then
                dr.Item("ClientMIType") = "Custom"
            Else
                dr.Item("ClientMIType") = gf_ValidateConstraints("", "String")
            End If
            dr.Item("ClientMIFile") = gf_ValidateConstraints(gf_CleanString(txtMIFile.Text), "String")

            ' Adding the row marks it as Added, so Update issues exactly one INSERT for it.
            dt.Rows.Add(dr)

            ' A key or constraint violation here throws into the outer handler. History, group
            ' updates, the mode switch and the success message are then all skipped.
            udpDA.Update(dt)
            udpDA.Dispose() : udpDA = Nothing
            dt.Dispose() : dt = Nothing
            cb.Dispose() : cb = Nothing

            ''History log
            Try
                'Enhancement for history tracking
                'Save the record to event history 
                WriteToEventLogFile(Session("gs_UserID").ToString(), "Client", "New", txtCliID.Text)

                'Save a copy of the fields prior to any updates
                strSQLString = "SELECT * FROM Client WHERE ClientID = '" & Replace(txtCliID.Text.Trim(), "'", "''") & "';"
                ' The snapshot is read back from the database after the insert and kept in
                ' ViewState so it lasts across this page's postbacks. The inner Try swallows any
                ' error in logging or this read, so the save continues regardless.
                Me.ViewState("dt_ClientBeforeChanges") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), strSQLString, True)
                ' IDs are appended only when the table already exists in Session. Keys count up
                ' from the current size: with two entries present the new key is CliID2.
                If Not Session("hashtblCliIDS") Is Nothing Then
                    Dim htSaveComments As Hashtable
                    htSaveComments = Session("hashtblCliIDS")
                    htSaveComments.Add("CliID" & htSaveComments.Count, txtCliID.Text.Trim())
                    Session("hashtblCliIDS") = htSaveComments
                End If
            Catch Exp As Exception

            End Try

            ''Add and update of clients is failing for access connectivity
            gp_UpdateGroupTables(CType(Session("cnGlobal"), OleDbConnection), Session("cClientID").ToString(), "Client", Session("gs_DataProvider"), "")

            lnkUpdate.Enabled = Session("AllowUpdate_Client")
            ' Disabling Save after a successful insert keeps a second click from inserting the
            ' same client again. Update is enabled only if the session permission allows it.
            lnkSave.Enabled = False
            btnGeneral.Enabled = True
            btnOther.Enabled = True
            Session("ClientMode") = "Edit"

            ' If the permission is set but the box is unchecked, the project fields are left as
            ' they are. Without the permission they are cleared whether or not the box was
            ' checked.
            If Session("AllowAddNew_ProjthroClient") = True Then ''Add new project in a client

                If chkAutoAdd.Checked = True Then

                    ' Runs after the client row exists, using the values ChkNewProjValues stored
                    ' in the f_str fields.
                    fp_AutoAddNewProject()

                    ''Make the project status to inactive if the client is made inactive
                    fp_UpdateInactiveClientProjects(Request.Form("Hidden2"))
                    chkAutoAdd.Checked = False
                    txtProjCode.Text = ""
                    txtProjPhase.Text = ""
                    txtcProjectID.Text = ""

                End If

            Else    ''Add new project in a client
                chkAutoAdd.Checked = False
                txtProjCode.Text = ""
                txtProjPhase.Text = ""
                txtcProjectID.Text = ""
            End If
            ' Reached only when no step above threw, so this message confirms that the insert and
            ' the follow-up steps completed.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
        Catch Exp As Exception
            'Enhanced Exception logging with Double Click prevention Strategy

            gp_LogExceptionHandler(Exp, False, "")
        Finally
            er = Nothing
            ' Clears local variables only; the shared connection in Session is not touched.
            strSQLString = Nothing : strDate = Nothing : strNow = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Counts existing rows with the trimmed ID, doubling quotes in the literal, and returns True
    ''' when the count is above zero. On a duplicate it clears the ID box and queues a startup alert
    ''' built from the client label in Session.
    ''' </summary>
    Private Function ff_IsDuplicateClientID(ByVal NewClientID As String) As Boolean


        'check if clientID already exists.
        If gf_ExecuteQueryScalar("SELECT COUNT(ClientID) FROM Client WHERE ClientID='" & Replace(Trim$(NewClientID), "'", "''") & "'", Session("cnGlobal"), "Double") > 0 Then
            txtCliID.Text = ""
            Page.ClientScript.RegisterStartupScript(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','You have entered a duplicate " & Session("Client_CustomLabel") & " ID." & Session("Client_CustomLabel") & " ID must be a unique value.'" & "); </script>")
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Validates the auto-add project inputs. When displayMsg is False, the alerts and focus
    ''' changes are suppressed but the same result is returned. The only True path also copies the
    ''' form values into the page's f_str fields. If the box is unchecked, or an exception is
    ''' swallowed, the function falls through with its default False.
    ''' </summary>
    Private Function ChkNewProjValues(Optional ByVal displayMsg As Boolean = True) As Boolean
        Try
            ' And binds tighter than Or, so this reads Checked And (code blank Or (copy-from blank
            ' And manager blank)). With code P1, no copy-from and manager JD, the test passes.
            ' Blanking JD as well makes it fail.
            If (chkAutoAdd.Checked And (txtProjCode.Text.Trim() = "" Or txtcProjectID.Text = "" And txtcClientManager.Text = "")) Then
                Dim msg As String
                If txtProjCode.Text.Trim() = "" Then
                    msg = "You have chosen to create a new " & Session("gs_Project_CusLabels_0") & " for this " & Session("Client_CustomLabel") & " automatically. This \n"
                    msg = msg & "operation cannot be completed if the " & Session("gs_Project_CusLabels_0") & " Code / " & Session("gs_Project_CusLabels_0") & " ID are left blank. \n"

                    If displayMsg = True Then
                        txtProjCode.Focus()
                        Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','" & msg & "'); </script>")
                    End If
                Else
                    ' Reached when the code is present but neither a copy-from project nor a
                    ' manager is given.
                    msg = "You have chosen to create a new " & Session("gs_Project_CusLabels_0") & " for this " & Session("Client_CustomLabel") & " automatically. This "
                    msg = msg & "operation cannot be completed without specifying the " & Session("Client_CustomLabel") & " Manager. "
                    msg = msg & "Please select the " & Session("Client_CustomLabel") & " Manager, who will be assigned as the Manager "
                    msg = msg & "of this  " & Session("gs_Project_CusLabels_0") & ". Alternatively you can select the Copy From " & Session("gs_Project_CusLabels_0") & " where "
                    msg = msg & "from the details will be copied for this " & Session("gs_Project_CusLabels_0")
                    If displayMsg = True Then
                        txtcProjectID.Focus()
                        ' Only the later Focus call takes effect, so the manager box ends up
                        ' focused.
                        txtcClientManager.Focus()
                        Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','" & msg & "'); </script>")
                    End If
                End If
                ChkNewProjValues = False

            ElseIf txtProjCode.Text.Trim().Length + txtProjPhase.Text.Trim().Length > 64 Then
                ' Rejects a code and phase whose trimmed lengths add up to more than 64; for
                ' example, 40 plus 30 characters gives 70 and fails.
                If displayMsg = True Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Client_Edit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("Client_CustomLabel") & "','" & "The length of " & Session("gs_Project_CusLabels_0") & " code and phase cannot be more that 64 characters." & "'); </script>")
                End If
                ChkNewProjValues = False
            Else
                If chkAutoAdd.Checked Then
                    ' These fields hold the project and client values that the auto-add step uses
                    ' after the client row is saved.
                    f_strcmbProj = txtcProjectID.Text
                    f_strProjectManger = txtcClientManager.Text
                    f_strProjCode = txtProjCode.Text.Trim()
                    f_strProjPhase = txtProjPhase.Text.Trim()
                    f_strCliID = txtCliID.Text.Trim()
                    f_strCliCo = txtCliCo.Text.Trim()
                    f_strCliSt = txtCliSt.Text.Trim()
                    f_strCliCity = txtCliCity.Text.Trim()
                    f_strCliState = txtCliState.Text.Trim()
                    f_strCliZip = txtCliZip.Text.Trim()
                    f_strCliCountry = txtCliCountry.Text.Trim()
                    f_strCliMgr = txtcClientManager.Text
                    ChkNewProjValues = True
                End If
            End If
        Catch ex As Exception

        Finally

        End Try
    End Function

#End Region

End Class
