' Prepares the client edit form, either clearing it to new-client defaults, filling it from one
' stored Client row, or both in that order. The reset part clears every control, takes tax flags,
' invoice message and payment term from company settings, and stores the chosen term and a null
' currency in session. The fill part reads the row by ClientID, keeps a DataTable copy in
' ViewState, and copies each column into its control. It parks TermID and CurrencyID in session
' while reading and selects them in the dropdowns only after the reader is closed. Because reset
' runs first, any column the fill skips for null keeps its reset default.
Imports System.Data.OleDb
Partial Public Class Client_Edit
    Inherits BasePage
    Private Sub fp_ProcessSessionVariables(ByVal pDoReset As Boolean, Optional ByVal pDoFlood As Boolean = False, Optional ByVal pID As String = "")
        If pDoReset Then
            Me.txtCliID.Text = ""
            Me.txtCliCo.Text = ""
            Me.txtCliSt.Text = ""
            Me.txtStreet2.Text = ""
            Me.txtCliCity.Text = ""
            Me.txtCliState.Text = ""
            Me.txtCliZip.Text = ""
            Me.txtCliCountry.Text = ""
            Me.txtCliPhone.Text = ""
            Me.txtCliFax.Text = ""
            Me.txtCliEmail.Text = ""
            Me.txtCliWeb.Text = ""
            Me.txtCliFedId.Text = ""
            Me.txtOther1.Text = ""
            Me.txtOther2.Text = ""
            ' Today.Date is turned into text by implicit conversion, so the box shows the server
            ' culture's short date format.
            Me.txtClientSince.Text = Today.Date
            Me.cmbClientStatus.SelectedValue = "Active"
            Me.txtCliMemo.Text = ""
            Me.txtcClientManager.Text = ""
            Me.ddClientSalute.SelectedValue = ""
            Me.txtFName.Text = ""
            Me.txtMI.Text = ""
            Me.txtLastName.Text = ""
            Me.txtPhone.Text = ""
            Me.txtMobile.Text = ""
            Me.txtFax.Text = ""
            Me.txtExt.Text = ""
            fpgetMET_MST()
            ' The two tax boxes take their defaults from these session keys, which are read right
            ' after fpgetMET_MST runs; a missing key would make ToString fail.
            Me.MainServiceTax.Text = Session("ClieMainServiceTax").ToString
            Me.MainExpenseTax.Text = Session("ClieMainExpenseTax").ToString

            Me.chkTaxExempted.Checked = False
            Try
                ' gf_GetSettings is given "False" (CStr(False)) as its default, and the string it
                ' returns is converted to Boolean for Checked; any error in the lookup or the
                ' conversion leaves both boxes unchecked.
                Me.ChckMetToExcludeExpnstax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "METEXCLUDEEXPENSESTAX", CStr(False), False, "", False)
                Me.ChckMstToExcludeSrvctax.Checked = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "MSTEXCLUDESERVICETAX", CStr(False), False, "", False)
            Catch ex As Exception
                Me.ChckMetToExcludeExpnstax.Checked = False
                Me.ChckMstToExcludeSrvctax.Checked = False
            End Try

            Me.txtOther3.Text = ""
            Me.txtOther4.Text = ""
            Me.txtOther5.Text = ""

            Me.chkJointInvoice.Checked = False
            Me.chkEmailInvoice.Checked = False
            Try
                ' New clients start with the company-wide invoice message; if the query fails, the
                ' box is left blank.
                Me.txtMsgOnInvoice.Text = gf_ExecuteQueryScalar("Select MessageOnInvoice from Company", Session("cnGlobal"))
            Catch ex As Exception
                Me.txtMsgOnInvoice.Text = ""
            End Try

            ' The terms list is refilled here so the default term chosen below is picked from a
            ' fresh list; the currency list is refilled and then left with no selection.
            gp_FillTermsCombo(Me.ddClientTerm, True, True)
            gp_FillCurrencyCombo(Me.ddClientCurrency)
            Me.ddClientCurrency.SelectedValue = ""
            Me.txtClientDefaultGroup.Text = "ALL"

            ' The setting holds a term GUID as text; "False" comes back when the setting is
            ' missing, because that is the default passed in.
            Dim ls_Temp As String = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "GENERAL_CLIENT_TERM", CStr(False), False, "", False)
            ' An empty GUID, an empty string or "False" all mean no default term is set, and the
            ' term listed as "Net 30" is used instead.
            If ls_Temp = Guid.Empty.ToString _
            Or ls_Temp = String.Empty _
            Or ls_Temp = CStr(False) Then
                'and then highlight the cmbTerm as per the default Term
                Me.ddClientTerm.SelectedIndex = ddClientTerm.Items.IndexOf(ddClientTerm.Items.FindByText("Net 30"))
                ' ls_Temp is switched to the selected item's value, so the term name and
                ' Clie_TermID below describe the same term the dropdown shows.
                ls_Temp = Me.ddClientTerm.SelectedValue
            Else
                ' A stored default term is passed on so the dropdown can show it even when the
                ' list lacks that item.
                gf_HandleMissingComboItem(Me.ddClientTerm, ls_Temp, False, False)
            End If
            Session("Clie_TermName") = gf_GetTermName(ls_Temp)
            ' An empty value is stored as DBNull; any other value must parse as a GUID, or New
            ' Guid throws FormatException.
            If ls_Temp = String.Empty Then
                Session("Clie_TermID") = DBNull.Value
            Else
                Session("Clie_TermID") = New Guid(ls_Temp)
            End If
            ' Currency starts as DBNull, so the currency lookup after the fill runs only when the
            ' loaded row has a CurrencyID.
            Session("Clie_CurrencyID") = DBNull.Value
        End If



        If pDoFlood Then
            Dim lRead As IDataReader = Nothing
            Dim ls_Sql As String = String.Empty
            Dim ls_Temp As String = String.Empty
            Dim ls_Temp1 As String = String.Empty
            Dim ls_Memo As String = String.Empty
            Try
                If pID <> "" Then
                    ' Single quotes in pID are doubled, so an ID such as O'Neil becomes O''Neil
                    ' inside the quoted literal.
                    ls_Sql = "SELECT * FROM Client WHERE ClientID = '" & pID.Replace("'", "''") & "';"
                    lRead = gf_ExecuteReader(ls_Sql, Session("cnGlobal"))
                    ' Adding the value of curent row into Viewstate for update 
                    Me.ViewState("dt_ClientBeforeChanges") = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, True)
                    ' ClientID selects one row; if there were several, the last one read would
                    ' decide each control. If there is none, no control changes and ClientMode is
                    ' not set to Edit.
                    Do While lRead.Read
                        Session("ClientMode") = "Edit"
                        Session("cClientID") = lRead!ClientID & ""
                        Me.ViewState("ls_PrevClientID") = lRead!ClientID & ""
                        Me.lblSelectedClient.Visible = True
                        Me.lblSelectedClient.Text = lRead!ClientID & " - " & lRead!ClientFName & " " & lRead!ClientLName

                        Session("cClientCompany") = lRead!ClientCompany & ""
                        'flood page
                        'Company is not a key field,but for display row purpose,it is provided
                        Me.txtCliID.Text = lRead!ClientID & ""
                        Me.txtCliCo.Text = lRead!ClientCompany & ""
                        Me.txtCliSt.Text = lRead!ClientStreet & ""
                        Me.txtStreet2.Text = lRead!ClientStreet2 & ""
                        Me.txtCliCity.Text = lRead!ClientCity & ""
                        Me.txtCliState.Text = lRead!ClientState & ""
                        ' The zip mask is looked up once and cached in session, then reused for
                        ' every later load.
                        If Session("ClientZipFrmt") Is Nothing Then
                            Session("ClientZipFrmt") = gf_chkMask("Client", "Zip")
                        End If
                        Me.txtCliZip.Text = gf_FormatPhoneNumber2(lRead!ClientZip & "", CStr(Session("ClientZipFrmt")), "Zip")
                        Me.txtCliCountry.Text = lRead!ClientCountry & ""
                        Me.txtCliPhone.Text = gf_FormatPhoneNumber2(lRead!ClientPhone & "", CStr(Session("ClientDetPhonFrmt")), "Phone")
                        Me.txtCliFax.Text = gf_FormatPhoneNumber2(lRead!ClientFax & "", CStr(Session("ClientMainFaxFrmt")), "Phone")
                        Me.txtCliEmail.Text = lRead!ClientEmail & ""
                        Me.txtCliWeb.Text = lRead!ClientURL & ""
                        ' A null FedID leaves the box as it was, so after a reset it stays blank.
                        If Not IsDBNull(lRead!ClientFedID) Then
                            Me.txtCliFedId.Text = gf_FormatPhoneNumber(lRead!ClientFedID) & ""
                        End If
                        Me.txtOther1.Text = lRead!ClientOther1 & ""
                        Me.txtOther2.Text = lRead!ClientOther2 & ""
                        Dim ldt_Temp As Date
                        If Not IsDBNull(lRead!ClientSince) Then
                            ldt_Temp = lRead!ClientSince
                            Me.txtClientSince.Text = ldt_Temp
                        End If
                        Me.cmbClientStatus.SelectedValue = lRead!Status & ""
                        ls_Memo = lRead!ClientMemo & ""
                        ' The memo is stored as RTF and shown as plain text; an empty memo leaves
                        ' the box unchanged.
                        If ls_Memo.Length > 0 Then
                            Me.txtCliMemo.Text = CRTF2Text(ls_Memo)
                        End If
                        Me.txtcClientManager.Text = lRead!EmployeeID & ""

                        '-------------------------------------------------------------------
                        'Start   Main contact fields

                        If (lRead!ClientMainSalt & "") <> "" Then
                            gf_HandleMissingComboItem(ddClientSalute, gf_CleanString(lRead!ClientMainSalt.ToString), False, True)
                        End If

                        Me.ddClientSalute.SelectedValue = gf_CleanString(lRead!ClientMainSalt.ToString) & ""
                        Me.txtFName.Text = lRead!ClientFName & ""
                        Me.txtMI.Text = lRead!ClientMI & ""
                        Me.txtLastName.Text = lRead!ClientLName & ""
                        Me.txtPhone.Text = gf_FormatPhoneNumber2(lRead!ClientMainPhone & "", CStr(Session("ClientMainPhoneFrmt")), "Phone")
                        Me.txtMobile.Text = gf_FormatPhoneNumber2(lRead!MobileNumber & "", CStr(Session("ClientDetMobileFrmt")), "Phone")
                        Me.txtFax.Text = gf_FormatPhoneNumber2(lRead!ClientMainFax & "", CStr(Session("ClientDetFaxFrmt")), "Phone")
                        Me.txtExt.Text = lRead!ClientMainExt & ""
                        ' A null tax value is shown as "0" rather than kept from the reset
                        ' defaults.
                        If Not IsDBNull(lRead!MainServiceTax) Then
                            Me.MainServiceTax.Text = lRead!MainServiceTax
                        Else
                            Me.MainServiceTax.Text = "0"
                        End If
                        If Not IsDBNull(lRead!MainExpenseTax) Then
                            Me.MainExpenseTax.Text = lRead!MainExpenseTax
                        Else
                            Me.MainExpenseTax.Text = "0"
                        End If
                        'End  Main contact fields

                        '------------------------------------------------------------------------
                        If Not IsDBNull(lRead!NoTax) Then
                            Me.chkTaxExempted.Checked = lRead!NoTax
                        Else
                            ' The string "0" converts implicitly to False, so a null flag leaves
                            ' the box unchecked.
                            Me.chkTaxExempted.Checked = "0"
                        End If

                        If Not IsDBNull(lRead!MSTNoItemTax) Then
                            Me.ChckMstToExcludeSrvctax.Checked = lRead!MSTNoItemTax
                        Else
                            Me.ChckMstToExcludeSrvctax.Checked = "0"
                        End If
                        If Not IsDBNull(lRead!METNoItemTax) Then
                            Me.ChckMetToExcludeExpnstax.Checked = lRead!METNoItemTax
                        Else
                            Me.ChckMetToExcludeExpnstax.Checked = "0"
                        End If

                        'Invoice Type		
                        If Not lRead!ClientInvoiceType Is DBNull.Value Then
                            ' Only the exact text "Custom" checks the box; any other value, or
                            ' null, clears it.
                            If lRead!ClientInvoiceType = "Custom" Then
                                Me.chkInvType.Checked = True
                            Else
                                Me.chkInvType.Checked = False
                            End If
                        Else
                            Me.chkInvType.Checked = False
                        End If
                        'Invoice File 
                        Me.txtInvFile.Text = lRead!ClientInvoiceFile & ""

                        'Joint Invoice Type 
                        If Not lRead!ClientJointInvType Is DBNull.Value Then
                            If lRead!ClientJointInvType = "Custom" Then
                                Me.chkJointType.Checked = True
                            Else
                                Me.chkJointType.Checked = False
                            End If
                        Else
                            Me.chkJointType.Checked = False
                        End If
                        'Joint Invoice File 
                        Me.txtJointFile.Text = lRead!ClientJointInvFile & ""
                        ' A client with no joint invoice file gets the path from the
                        ' REPORTS_JOINTINV setting, or the given default path when that setting is
                        ' absent.
                        If Me.txtJointFile.Text = "" Then
                            Me.txtJointFile.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_JOINTINV", "Joint Invoices\Joint Invoice.rpc", False, "", False)
                        End If

                        'Statement Type
                        If Not lRead!ClientStatementType Is DBNull.Value Then
                            If lRead!ClientStatementType = "Custom" Then
                                Me.chkStatType.Checked = True
                            Else
                                Me.chkStatType.Checked = False
                            End If
                        Else
                            Me.chkStatType.Checked = False
                        End If
                        'Statement File
                        Me.txtStatFile.Text = lRead!ClientStatementFile & ""

                        'Manual Invoice Type
                        If Not lRead!ClientMIType Is DBNull.Value Then
                            If lRead!ClientMIType = "Custom" Then
                                Me.chkMIType.Checked = True
                            Else
                                Me.chkMIType.Checked = False
                            End If
                        Else
                            Me.chkMIType.Checked = False
                        End If
                        'Manual Invoice File
                        Me.txtMIFile.Text = lRead!ClientMIFile & ""
                        ' Manual invoice files use the same fallback, read from REPORTS_MANUALINV.
                        If Me.txtMIFile.Text = "" Then
                            Me.txtMIFile.Text = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "REPORTS_MANUALINV", "Manual Invoices\Manual Invoice.rpc", False, "", False)
                        End If

                        'Other Fields

                        Me.txtOther3.Text = lRead!ClientOther3 & ""
                        Me.txtOther4.Text = lRead!ClientOther4 & ""
                        Me.txtOther5.Text = lRead!ClientOther5 & ""

                        ' Both invoice flags are assigned straight from the columns, with no
                        ' DBNull check like the tax flags have.
                        Me.chkJointInvoice.Checked = lRead!Joint_Invoice
                        Me.chkEmailInvoice.Checked = lRead!Email_Invoice
                        ' The box is cleared first, so an empty stored message leaves it blank
                        ' instead of keeping the company message set by a reset.
                        Me.txtMsgOnInvoice.Text = ""
                        ls_Memo = lRead!MessageOnInvoice & ""
                        If ls_Memo.Length > 0 Then
                            Me.txtMsgOnInvoice.Text = CRTF2Text(ls_Memo)
                        End If

                        ' TermID and CurrencyID are only parked in session here; the dropdowns are
                        ' set after the loop. A null column leaves the earlier session value in
                        ' place.
                        If Not IsDBNull(lRead!TermID) Then
                            Session("Clie_TermID") = lRead!TermID
                        End If
                        If Not IsDBNull(lRead!CurrencyID) Then
                            Session("Clie_CurrencyID") = lRead!CurrencyID
                        End If

                        If Not IsDBNull(lRead!FSID) Then
                            ' Fund source selections are applied only when the column has a value;
                            ' otherwise the current selection remains.
                            Me.cmbsFS.SelectedValue = lRead!FSID
                        End If
                        If Not IsDBNull(lRead!FSExpID) Then
                            Me.cmbFSExp.SelectedValue = lRead!FSExpID
                        End If

                        ' A null default group keeps the current text, which is "ALL" after a
                        ' reset.
                        If Not IsDBNull(lRead!DefaultGroupID) Then
                            Me.txtClientDefaultGroup.Text = lRead!DefaultGroupID & ""
                        End If

                    Loop
                    'flood term and currency dropdowns
                    gp_CloseReader(lRead)

                    ' A missing, DBNull or empty-GUID term selects the first list item; any other
                    ' GUID is matched through its string form as the item value.
                    If Session("Clie_TermID") Is Nothing OrElse IsDBNull(Session("Clie_TermID")) Then
                        Me.ddClientTerm.SelectedIndex = 0
                    Else
                        If CType(Session("Clie_TermID"), Guid) <> Guid.Empty Then
                            Me.ddClientTerm.SelectedValue = Session("Clie_TermID").ToString
                        Else
                            Me.ddClientTerm.SelectedIndex = 0
                        End If
                    End If

                    ' The currency is matched by its Country text, because the dropdown's values
                    ' are country names read from CurrencyMultiplier.
                    If Not IsDBNull(Session("Clie_CurrencyID")) Then

                        If UCase(Session("gs_DataProvider")) = "SQL" Then
                            ' The GUID literal depends on the provider. With "SQL" (compared in
                            ' upper case) it is a braced string such as '{…}'; otherwise it uses
                            ' the {guid {…}} escape syntax.
                            ls_Sql = "SELECT Country FROM CurrencyMultiplier WHERE CurrencyID = '{" & Session("Clie_CurrencyID").ToString & "}'"
                        Else
                            ls_Sql = "SELECT Country FROM CurrencyMultiplier WHERE CurrencyID = {guid {" & Session("Clie_CurrencyID").ToString & "}}"
                        End If
                        ls_Temp1 = gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"))
                        Me.ddClientCurrency.SelectedValue = ls_Temp1.ToString
                    End If
                End If
                'Below code added for flooding Additioanl contact
                fp_fillAdditionalContacts()
                '----------------

            Catch ex As Exception
                ' The caller reports the failed load and withholds Update.
                Throw
            Finally
                ' The reader is closed here again so it is also released when an exception escapes
                ' the load; the local strings are then cleared.
                gp_CloseReader(lRead)
                ls_Sql = Nothing
                ls_Temp = Nothing
                ls_Temp1 = Nothing
                ls_Memo = Nothing
            End Try
        End If

    End Sub
End Class
