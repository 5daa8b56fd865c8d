' Backs a check-writing page: one routine loads AP transaction rows into a shared dataset, one
' prepares the form to edit an existing check, and one resets it for a new check. Edit takes the
' transaction ID from hdnAPTransID, fills details and item grids through helpers, then records the
' loaded amount and date in hidden fields and computes the amount in words. New picks the paying
' bank account, asks for that account's next check number, then blanks the hidden fields, inputs
' and grids. Both disable the Save link in the browser when the session forbids check updates.
Imports System.Data.OleDb

Partial Public Class APWriteChecks
    Inherits BasePage 'System.Web.UI.Page
    ''' <summary>
    ''' Holds the adapter built by the latest call of fp_APTransactionTable; each call replaces it
    ''' along with its command builder.
    ''' </summary>
    Private da_APTransactionTable As OleDbDataAdapter

    Protected WithEvents lnkVoid As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkMemorizeOnSave As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtPaymentDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblAmountInWords As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAPCompany As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAPPayeeName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStreet1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblStreet2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCity As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblState As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblZip As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCountry As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMainMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkAccountNew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents divItems As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkItemNew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents divGridPaidBills As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents gridPaidBills As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents txtAccountMemo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkItemBillable As Global.System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Builds the SELECT from the flags: schema-only returns columns with no rows, a non-empty ID
    ''' narrows the result to that one transaction, and an empty ID with schema-only False loads
    ''' every row of the table.
    ''' </summary>
    Private Sub fp_APTransactionTable(Optional ByVal lb_SchemaOnly As Boolean = False, Optional ByVal APTransactionID As String = "")
        'Created 7/29/2006
        'Description:   'Filling AP Transaction Table
        'Parameters :   
        'Returns    :   Nothing

        Dim ls_SQLString As String
        Dim lcb_APTransactionTable As OleDbCommandBuilder

        Try
            ls_SQLString = "SELECT * FROM APTransactionTable "
            If lb_SchemaOnly Then
                ' 1=2 is never true, so Fill creates the table's columns but adds no rows.
                ls_SQLString = ls_SQLString & " WHERE 1=2; "
            Else
                ' 1=1 lets the optional ID filter below always begin with AND.
                ls_SQLString = ls_SQLString & " WHERE 1=1 "
                If APTransactionID <> "" Then
                    Dim lg_APTransactionID As Guid
                    ' Text that does not parse as a GUID is swapped for the empty GUID, so the
                    ' concatenated filter holds GUID text and simply matches nothing.
                    If Not Guid.TryParse(APTransactionID, lg_APTransactionID) Then
                        APTransactionID = Guid.Empty.ToString
                    End If
                    ' Jet needs its own {guid {...}} literal; other providers compare the column
                    ' against a quoted, braced string.
                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ls_SQLString = ls_SQLString & "AND APTransactionID = {guid {" & APTransactionID & "}}"
                    Else
                        ls_SQLString = ls_SQLString & "AND APTransactionID = '{" & APTransactionID & "}'"
                    End If
                End If
            End If

            da_APTransactionTable = New OleDbDataAdapter(ls_SQLString, CType(Session("CnGlobal"), OleDbConnection))

            ' The builder derives insert, update and delete commands from the SELECT;
            ' OverwriteChanges makes updates and deletes match on the key alone, so a later save
            ' overwrites a concurrent change instead of raising a concurrency error.
            lcb_APTransactionTable = New OleDbCommandBuilder(da_APTransactionTable)
            lcb_APTransactionTable.ConflictOption = ConflictOption.OverwriteChanges

            ' Fill adds to rows already present, so the old rows are cleared first; otherwise
            ' results of an earlier call would mix with this one.
            If (ds_APTransactionTable.Tables("TransactionTable") Is Nothing) = False Then
                ds_APTransactionTable.Tables("TransactionTable").Rows.Clear()
            End If
            da_APTransactionTable.Fill(ds_APTransactionTable, "TransactionTable")
        Catch ex As Exception
            ' Rethrows with the original stack trace for the caller to handle.
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Relies on hdnAPTransID already holding the transaction to edit; both data loads read it
    ''' before any hidden field is changed.
    ''' </summary>
    Public Sub fp_Edit()
        'Created 9/24/2006
        'Description:  Filling the Write Check form when Invoice selected
        'Parameters :   Nothing
        'Returns    :   Nothing

        fp_APTransactionDetails(False, hdnAPTransID.Value)
        gridItems.Columns(5).Visible = False
        fp_APItemTable(False, hdnAPTransID.Value)
        hdnMode.Value = "Edit"
        hdnReImbursable.Value = ""
        hdnIsSystem.Value = ""
        hdnFromPayVb.Value = ""
        hdnFromTxtPayee.Value = "false"
        hdnPayeeCheck.Value = ""
        txtPreviousChecks.Enabled = True
        ' Snapshots the amount and date as loaded, so later requests can compare against the
        ' values before editing.
        hdnPrevTransactionAmount.Value = txtAmount.Text
        lnkVoid.Text = hdnVoidUnVoid.Value
        hdnPreviousCheckDate.Value = txtPaymentDate.Text
        WriteChecks.Visible = True
        lnkItemNew.Visible = False
        lnkAccountNew.Visible = False
        divAccountsGridContainer.Visible = True
        txtPayee.Enabled = True
        fp_SetVisibilityCssStyle(divItems, False)
        If gf_IsAccountInactive(hdnPayAcctID.Value) Then
            ' Set from the current account on every edit, so a value from an earlier
            ' request cannot survive.
            hdnIsMainAccountActive.Value = False
        Else
            hdnIsMainAccountActive.Value = True
        End If
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        gridItems.Columns(gridItems.Columns.Count - 1).Visible = True
        ' Runs after the detail load, so it spells whatever amount the text box holds at that
        ' point.
        lblAmountInWords.Text = SpellNumber(txtAmount.Text)
        ' Drops deleted-row lists kept from an earlier check so those deletions are not applied to
        ' this one.
        ViewState("fdt_DeletedAccounts") = Nothing
        ViewState("fdt_DeletedItems") = Nothing
        ' The onclick returning false stops the browser from posting back through the link; the
        ' server-side handler itself is unchanged.
        If Session("AllowUpdate_Checks") = False Then
            lnkSave.Attributes.Add("onclick", "javascript: return false;")
        End If
        ' Stored in a hidden field so the result travels with the page to later requests.
        hdnIsLinkedToCreditUsed.Value = fp_IsLinkedToCreditUsed(hdnAPTransID.Value)
    End Sub

    Public Sub fp_New()
        'Created 9/24/2006
        'Description:  Filling the Write Check form when new
        'Parameters :   Nothing
        'Returns    :   Nothing
        'Modification history
        '   Date        Reason
        '   15Nov07  Changes for multicurrency.
        Dim APWriteCheck As mdlAP.APWriteChecks
        Dim ls_BankAccID As String
        Dim ls_CheckNumber As String
        ' A per-user setting; an empty result means no default account, and the account then comes
        ' from the display settings or the session list.
        ls_BankAccID = mdlGProc.gf_GetSettings(Session("cnGlobal"), "AP_DEFAULT_ACC_WRITE_CHECKS", "", False, UCase(Session("gs_UserID")), False)
        If ls_BankAccID <> "" Then
            hdnPayAcctID.Value = ls_BankAccID
            txtBankAccount.Text = WebSuite.mdlAP.GetAccountDisplayName(ls_BankAccID, False)
        Else
            GetDisplaySettings()
            If txtBankAccount.Text = String.Empty Then
                Dim dt_BankAccounts As DataTable = Session("WriteCheckBankAccounts")
                If hdnAcctDisplayType.Value = "-1" Then
                    ' Entries look like "1010.Checking | ...": the part before "|" is trimmed, and
                    ' with display type "-1" the box shows "Checking" while the ID is "1010";
                    ' otherwise the box shows "1010.Checking". The session table needs at least
                    ' one row with a "." in it, or the indexing fails.
                    txtBankAccount.Text = dt_BankAccounts.Rows(0).Item("ID").ToString.Split("|")(0).Trim.Split(".")(1)
                    hdnPayAcctID.Value = dt_BankAccounts.Rows(0).Item("ID").ToString.Split("|")(0).Trim.Split(".")(0)
                Else
                    txtBankAccount.Text = dt_BankAccounts.Rows(0).Item("ID").ToString.Split("|")(0).Trim
                    hdnPayAcctID.Value = dt_BankAccounts.Rows(0).Item("ID").ToString.Split("|")(0).Trim.Split(".")(0)
                End If
                SaveDisplaySettings()
            End If
        End If
        ' Recomputed for the chosen account so a flag from an earlier check cannot remain.
        If gf_IsAccountInactive(hdnPayAcctID.Value) Then
            hdnIsMainAccountActive.Value = False
        Else
            hdnIsMainAccountActive.Value = True
        End If
        APWriteCheck = New mdlAP.APWriteChecks
        ' The check number comes back through the first argument and depends on hdnPayAcctID, so
        ' the account must be settled first.
        Call APWriteCheck.GetCheckNumber(ls_CheckNumber, True, False, hdnPayAcctID.Value)
        txtCheckNo.Text = ls_CheckNumber
        ' Mode and the hidden fields below are cleared so no IDs, amounts or address text from a
        ' previously shown check reach the new one.
        hdnMode.Value = "New"
        hdnAPTransID.Value = ""
        hdnPayeeId.Value = ""
        hdnCheckId.Value = ""
        hdnPayeeType.Value = ""
        hdnAccountMode.Value = ""
        hdnItemMode.Value = ""
        hdnItemType.Value = ""
        hdnAcctSelectedAPTransDetailID.Value = ""
        hdnPrevTransactionAmount.Value = ""
        hdnPrevAccountAmt.Value = ""
        hdnAddress.Value = ""
        hdnDeleteTEEntries.Value = ""
        hdnVoidUnVoid.Value = ""
        hdnDelAmount.Value = ""
        hdnIsSystem.Value = ""
        hdnVendorBillID.Value = ""
        hdnAPCompany.Value = ""
        hdnAPPayeeName.Value = ""
        hdnStreet1.Value = ""
        hdnStreet2.Value = ""
        hdnCity.Value = ""
        hdnState.Value = ""
        hdnZip.Value = ""
        hdnCountry.Value = ""
        hdnAccountsOnly.Value = ""
        hdnPayeeCheck.Value = ""
        hdnFromTxtPayee.Value = "false"
        hdnIsLinkedToCreditUsed.Value = ""
        hdnIsPreviousCheck.Value = ""
        hdnPayID.Value = ""
        chkToPrint.Checked = False
        chkMemorizeOnSave.Checked = False
        txtPreviousChecks.Enabled = False
        txtPayee.Text = ""
        txtMainMemo.Text = ""
        ' Defaults the payment date to today's date, with no time part.
        txtPaymentDate.Text = Date.Now.Date
        txtAmount.Text = "0"
        lblAPCompany.Text = ""
        lblAPPayeeName.Text = ""
        lblStreet1.Text = ""
        lblStreet2.Text = ""
        lblCity.Text = ""
        lblState.Text = ""
        lblZip.Text = ""
        lblCountry.Text = ""
        txtAccountID.Text = ""
        txtAcctAmount.Text = ""
        txtAccountMemo.Text = ""
        ' Selecting index 0 requires both class lists to hold at least one entry.
        ddClassAcct.SelectedIndex = 0
        txtItemID.Text = ""
        txtItemDescription.Text = ""
        txtItemProject.Text = ""
        txtItemQuantity.Text = ""
        txtItemCost.Text = ""
        txtItemAmount.Text = ""
        txtItemExpAcct.Text = ""
        ddItemClass.SelectedIndex = 0
        chkItemBillable.Checked = False
        txtPreviousChecks.Text = ""
        gridItems.DataSource = Nothing
        gridAccountss.DataSource = Nothing
        gridPaidBills.DataSource = Nothing
        fp_SetVisibilityCssStyle(WriteChecks, True)
        fp_SetVisibilityCssStyle(divAccountsGridContainer, True)
        fp_SetVisibilityCssStyle(divGridPaidBills, False)
        fp_SetVisibilityCssStyle(divItems, True)
        lnkItemNew.Visible = False
        lnkAccountNew.Visible = False
        lblAmountInWords.Text = ""
        hdnTabOrder.Value = "lnkItems"
        hdnAccountsOnly.Value = "False"
        gridItems.Columns(5).Visible = False
        txtPayee.Enabled = True
        If Session("AllowUpdate_Checks") = False Then
            lnkSave.Attributes.Add("onclick", "javascript: return false;")
        End If
        ' Both the view-state flag and the hidden field must be True; the branch clears each of
        ' them, so it runs once per return from bill payment.
        If ViewState("FromPayVB") = True Then
            If hdnFromPayVb.Value = "True" Then
                WriteChecks.Visible = True
                divAccountsGridContainer.Visible = True
                divItems.Visible = True
                mdlWebUI.SetVisibilityCssStyle(divGridPaidBills, False)
                hdnFromPayVb.Value = False
                txtPayee.Enabled = True
                ViewState("FromPayVB") = False
            End If
        End If
        ' Removes both the client disabled attribute and the server flag so the check number can
        ' be edited even if earlier state had locked it.
        txtCheckNo.Attributes.Remove("disabled")
        txtCheckNo.Enabled = True
    End Sub

End Class
