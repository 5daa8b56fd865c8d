Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI

Partial Public Class Project_ProjectEdit
    Inherits BasePage


    ''' <summary>
    ''' Runs the project form checks in order and returns True at the first failure, after
    ''' registering one modal alert; when every check passes, the function ends without a Return and
    ''' so yields False. Blank or invalid amount boxes are also rewritten as formatted currency as a
    ''' side effect.
    ''' </summary>
    Private Function ff_IsPartialEntry() As Boolean

        'check for blank amount fields
        If Trim(txtContractAmt.Text) = "" Then
            ' A blank contract amount becomes zero, formatted with the session's decimal places,
            ' so the conversion below always has text to parse.
            txtContractAmt.Text = FormatCurrency(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If

        ' The string holds the amount in the global decimal form; when the text is numeric, CDec's
        ' result is stored back into it as a string.
        Dim lbl_AmountVal As String = ""

        'Format text of the contract amount and set empty fields to zero
        lbl_AmountVal = gf_ConvertUSNumToGlobalDecimal(txtContractAmt.Text)

        ' Non-numeric text, for example "abc", resets the box to formatted zero and the working
        ' value to "0", so the CDec checks that follow cannot fail on it.
        If IsNumeric(lbl_AmountVal) = True Then
            lbl_AmountVal = CDec(lbl_AmountVal)
            txtContractAmt.Text = FormatCurrency(lbl_AmountVal, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        Else
            txtContractAmt.Text = FormatCurrency(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
            lbl_AmountVal = "0"
        End If

        'amt should not be negative
        If CDec(lbl_AmountVal) < 0 Then
            ' A negative amount stops validation here, before any required-field check runs.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You need to specify a contract amount greater than zero.'); </script>")
            Return True
        End If

        ' The settlement, labor and expense boxes are only defaulted to zero when blank; unlike
        ' the contract amount, their contents are not checked as numbers.
        If Trim(txtProjectSettelementAmt.Text) = "" Then
            txtProjectSettelementAmt.Text = FormatCurrency(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If
        If Trim(txtLaborAmt.Text) = "" Then
            txtLaborAmt.Text = FormatCurrency(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If
        If Trim(txtExpAmt.Text) = "" Then
            txtExpAmt.Text = FormatCurrency(0, HttpContext.Current.Session("DecimalPlacesForAmounts"))
        End If

        'check for empty required fields
        If Trim(txtCode.Text) = "" Or Trim(txtName.Text) = "" Or Trim(txtClientAjax.Text) = "" Or Trim(txtMangr.Text).ToString() = "" Then
            ' Every alert in this function uses the same type and key. Because the function
            ' returns right after registering one, each request shows a single message.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','The following fields are required when entering or modifying a " & _
                        Session("gs_Project_CusLabels_0") & ":\n" & Session("gs_Project_CusLabels_0") & " Code, " & Session("gs_Project_CusLabels_0") & " Name, Client, Contract Type, " & Session("gs_Project_CusLabels_0") & " Manager, and " & Session("gs_Project_CusLabels_0") & " Status.'); </script>")
            Return True
        End If

        'check that a contract type is selected
        If Trim(cmbContractType.SelectedItem.Text) <> "Recurring" And Trim(cmbContractType.SelectedItem.Text) <> "Hourly" And Trim(cmbContractType.SelectedItem.Text) <> "Marketing" And Trim(cmbContractType.SelectedItem.Text) <> "Overhead" And (Trim(cmbContractType.SelectedItem.Text) = "" Or Trim(cmbContractType.SelectedItem.Text) = "0") Then
            ' The condition can only be true when the selected text is empty or "0". For example,
            ' "Fixed" or "Percentage" passes this check, and the type-specific rules below apply
            ' to it.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You need to specify a contract amount greater than zero.'); </script>")
            Return True
        End If
        ' The contract box now holds formatted currency text, so CDec here reads that formatted
        ' value back.
        If Trim(cmbContractType.SelectedItem.Text) = "Fixed" And CDec(txtContractAmt.Text) <= 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You need to specify a contract amount greater than zero.'); </script>")
            Return True
        End If
        If Trim(cmbStatus.SelectedItem.Text) = "Archived" Then
            ' The Archived status cannot be set from this page, whatever the other field values
            ' are.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You cannot assign the Archive status to a " & Session("gs_Project_CusLabels_0") & _
                        ". In order to archive project, run Archive Restore in BillQuick application.'); </script>")
            Return True
        End If

        'Check for % Comp values
        If (Trim(cmbContractType.SelectedItem.Text) = "Percentage" Or Trim(cmbContractType.SelectedItem.Text) = "Recurring With Cap" Or Trim(cmbContractType.SelectedItem.Text) = "Hourly Not to Exceed") AndAlso CDec(txtContractAmt.Text) <= 0 Then
            ' AndAlso means CDec on the amount is evaluated only for these three contract types.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You need to specify a contract amount greater than zero.'); </script>")
            Return True
        Else
            ' This check compares SelectedValue, while the checks above compare the item's text.
            If Trim(cmbContractType.SelectedValue) = "Cost + Fixed Fee" Then
                ' Val reads only leading numeric characters, so a fixed fee such as "50abc" counts
                ' as 50 and text with no leading digits counts as 0, which fails the check.
                If ((CDec(txtContractAmt.Text) <= 0) Or (Val(txtFixedFee.Text) <= 0)) Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','The contract type selected is Cost + Fixed Fee. You need to specify a contract and Fixed Fee amount greater than zero.' ); </script>")
                    Return True
                End If
            End If
        End If

        ' A False result from the phased-project check counts as a failure.
        If Not fp_CheckPhasedProject() Then
            Return True
        End If

        If txtClientAjax.Text.Trim() <> String.Empty Then
            ' By this point the required-field check has already rejected a blank client, so this
            ' lookup sees trimmed, non-empty text.
            If Not gf_IsClientExists(txtClientAjax.Text.Trim()) Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','" & _
                        Session("Client_CustomLabel") & " ID you have entered does not exist in the database.' ); </script>")
                Return True
            End If
        End If
        If txtMangr.Text <> String.Empty Then
            ' The manager box cannot be blank here either, because the earlier required-field
            ' check rejected whitespace-only input.
            If Not gf_IsEmployeeExists(txtMangr.Text.Trim()) Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','The manager you have entered does not exist in the database.' ); </script>")
                Return True
            End If
        End If
    End Function

    Private Sub fp_defaultValues()
        If chkProjectIsPhase.Checked = False Then
            chkProjectIsPhase.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one Project row has this ID, and False otherwise. Apostrophes are
    ''' doubled so the ID fits inside the SQL literal. Pass pShowMessage = False to test for a
    ''' duplicate without showing an alert.
    ''' </summary>
    Private Function ff_IsDuplicateProjectID(ByVal ProjID As String, Optional ByVal pShowMessage As Boolean = True) As Boolean
        'check the Project for duplicate entry
        Dim lsSQL_Duplicate As String
        ' The COUNT(*) result is requested as a Double through the "Double" type argument, so any
        ' value greater than zero counts as a duplicate.
        Dim lbl_compnentId As Double
        lsSQL_Duplicate = ""
        lsSQL_Duplicate = "SELECT COUNT(*) FROM Project WHERE ProjectID='" & Trim(ProjID).Replace("'", "''") & "'"
        lbl_compnentId = gf_ExecuteQueryScalar(lsSQL_Duplicate, CType(Session("cnGlobal"), OleDbConnection), "Double")
        Try
            If lbl_compnentId > 0 Then
                If pShowMessage Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Project_ProjectEdit), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('" & Session("gs_Project_CusLabels_0") & "','You have entered a duplicate " & _
                                Session("gs_Project_CusLabels_0") & " ID. Code and phase combination must be unique.'); </script>")
                End If
                Return True

            End If
            Return False
        Catch objException As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies the selected client's address, other fields, payment term and currency into the
    ''' project form. A client ID that matches no row leaves every field unchanged.
    ''' </summary>
    Private Sub fp_UseClientAddress()

        Dim strSQLString As String
        Dim dtData As DataTable

        strSQLString = "SELECT ClientStreet, ClientStreet2, ClientCity, ClientState, ClientZip, ClientCountry,ClientOther1,ClientOther2, TermID, CurrencyID "
        strSQLString = strSQLString & "FROM Client WHERE ClientID = '" & Trim(txtClientAjax.Text).Replace("'", "''") & "';"

        dtData = New DataTable

        dtData = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSQLString, 1, 10, 10, True)

        If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
            ' A NULL column leaves the existing project value in place rather than clearing it.
            If Not IsDBNull(dtData.Rows(0)("ClientStreet")) Then txtStreet.Text = dtData.Rows(0)("ClientStreet")
            If Not IsDBNull(dtData.Rows(0)("ClientStreet2")) Then txtStreet2.Text = dtData.Rows(0)("ClientStreet2")
            If Not IsDBNull(dtData.Rows(0)("ClientCity")) Then txtCity.Text = dtData.Rows(0)("ClientCity")
            If Not IsDBNull(dtData.Rows(0)("ClientState")) Then txtState.Text = dtData.Rows(0)("ClientState")
            If Not IsDBNull(dtData.Rows(0)("ClientZip")) Then txtZip.Text = dtData.Rows(0)("ClientZip")
            If Not IsDBNull(dtData.Rows(0)("ClientCountry")) Then txtCountry.Text = dtData.Rows(0)("ClientCountry")
            ' Other1 is filled from the client only when the project's Other1 box is blank, while
            ' Other2 is always overwritten when the client has a value.
            If Trim(txtOther1.Text) = "" And Not IsDBNull(dtData.Rows(0)("ClientOther1")) Then txtOther1.Text = dtData.Rows(0)("ClientOther1")
            If Not IsDBNull(dtData.Rows(0)("ClientOther2")) Then txtOther2.Text = dtData.Rows(0)("ClientOther2")
            Dim strFiedValue As String = String.Empty
            Dim strSQL As String = String.Empty
            If Not IsDBNull(dtData.Rows(0)("TermID")) Then
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ' The SQL provider receives the GUID as a quoted string in braces; other
                    ' providers get an unquoted brace literal.
                    strSQL = "Select Name from TermsTable where TermID = '{" & dtData.Rows(0)("TermID").ToString() & "}'"
                Else
                    strSQL = "Select Name from TermsTable where TermID = {" & dtData.Rows(0)("TermID").ToString() & "}"
                End If
                strFiedValue = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                ' The dropdown is selected by the term's Name, so its item values must be term
                ' names rather than TermIDs.
                ddProjectTerm.SelectedValue = strFiedValue.ToString()
            End If
            If Not IsDBNull(dtData.Rows(0)("CurrencyID")) Then
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    strSQL = "Select Country  from CurrencyMultiplier  where CurrencyID= '{" & dtData.Rows(0)("CurrencyID").ToString() & "}'"
                Else
                    ' The non-SQL branch wraps the currency GUID in the {guid {...}} escape, and
                    ' the Country column found this way becomes the currency dropdown's selected
                    ' value.
                    strSQL = "Select Country  from CurrencyMultiplier  where CurrencyID = {guid {" & dtData.Rows(0)("CurrencyID").ToString() & "}}"
                End If
                strFiedValue = gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDbConnection))
                ddProjectCurrency.SelectedValue = strFiedValue.ToString()
            End If

        End If

    End Sub

End Class
