Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports Microsoft.Exchange.WebServices.Data
Imports ClsBQLogin
Imports BQTimeLock2017Netx64.TimeLock64

Partial Public Class frmVendorBills
    Inherits BasePage


#Region " Local Variables "


#End Region

#Region "Controls"

#End Region


    ''' <summary>
    ''' Checks the bill date against the session closing date, then saves the bill header. If a
    ''' VendorBill row with the ViewState bill key exists, it builds an UPDATE; otherwise it builds
    ''' an INSERT under a new GUID. JET gets # date literals and {guid {...}} term keys, and other
    ''' providers get quoted values. pExitStatus becomes True only when a new bill is refused for a
    ''' duplicate number. Other early exits leave it unchanged, and exceptions are logged rather
    ''' than rethrown, so callers get no other failure signal.
    ''' </summary>
    Private Sub fp_AddinVendorBillTable(Optional ByRef pExitStatus As Boolean = False)
        'To log execution time
        Dim ldtStartTime As DateTime = Now()

        Dim ls_sql As String
        Dim rowCount As String
        Try
            ' A fresh GUID is made on every call but is used only by the insert branch. The update
            ' branch keys on ViewState("VendorBillGuidID") instead.
            VendorGuid = System.Guid.NewGuid()
            ' The bill date text can carry SQL quoting and a trailing comma. Each CDate below
            ' therefore strips apostrophes and commas first.
            ls_VBdate = VBill_Date()

            ' Both branches apply the same closing-date test, whether or not the items grid has
            ' rows. A bill date on or before Session("gs_ClosingDate") shows the alert, sets
            ' blnIsClosed and returns before any SQL is built or run.
            If gridVendorBillsItems.Items.Count > 0 Then
                If CDate(ls_VBdate.Replace("'", "").Replace(",", "")) <= CDate(Session("gs_ClosingDate")) Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BQEShowModalAlert('Vendor Bill','Vendor Bill date cannot be older than the closing date.'); </script>")
                    blnIsClosed = True
                    Return

                Else
                    blnIsClosed = False
                End If
            Else
                If gridVendorBillsItems.Items.Count = 0 And CDate(ls_VBdate.Replace("'", "").Replace(",", "")) <= CDate(Session("gs_ClosingDate")) Then

                    Me.Page.ClientScript.RegisterStartupScript(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BQEShowModalAlert('Vendor Bill','Vendor Bill date cannot be older than the closing date.'); </script>")
                    blnIsClosed = True
                    Return

                Else
                    blnIsClosed = False
                End If

            End If

            ' CDate throws on an empty or unparsable due date. That sends control to the Catch, so
            ' nothing is saved.
            ls_VBduedate = txtDueDate.Text.Trim
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_VBduedate = " #" & CDate(ls_VBduedate) & "#, "

            Else
                ls_VBduedate = " '" & CDate(ls_VBduedate) & "',"

            End If

            'Check Entry for Mode
            ls_sql = "SELECT COUNT(*) FROM VendorBill WHERE VendorBillID ='" & gf_IsGuidMalformed(ViewState("VendorBillGuidID")) & "';"

            ' gf_ExecuteQueryScalar returns text. A non-empty count picks the update path (above
            ' zero) or the insert path (zero). An empty result skips saving entirely and shows no
            ' message.
            rowCount = ""

            rowCount = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))

            If rowCount <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' Both dates are stripped back to plain text and rewrapped with MakeUSDATE.
                    ' Each keeps a trailing comma, because the SET and VALUES lists append the
                    ' next column right after the date literal. For example, "BillDate= " &
                    ' ls_VBdate is followed directly by "VendorID = ...".
                    ls_VBdate = "#" & MakeUSDATE(ls_VBdate.Replace("'", "").Replace(",", ""), False) & "#,"
                    ls_VBduedate = "#" & MakeUSDATE(ls_VBduedate.Replace("'", "").Replace(",", ""), False) & "#,"

                Else
                    ls_VBdate = "'" & MakeUSDATE(ls_VBdate.Replace("'", "").Replace(",", ""), False) & "',"
                    ls_VBduedate = "'" & MakeUSDATE(ls_VBduedate.Replace("'", "").Replace(",", ""), False) & "',"

                End If

                If CInt(rowCount) > 0 Then

                    ' The duplicate check runs only when ViewState("fb_AllowDuplicateVBNum") is
                    ' False. The update variant also receives the current bill's key. A hit exits
                    ' quietly, without a message from this method and without setting pExitStatus.
                    If ViewState("fb_AllowDuplicateVBNum") = False Then
                        ' If Duplicate Check is enabled ; then REJECT saving record ; and IF disabled then ALLOW saving...
                        If ff_IsDuplicateVBNumUpdate(txtBillNo.Text.Trim, gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID"))) = True Then
                            Exit Sub
                        End If
                    End If

                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ls_sql = "UPDATE VendorBill SET "
                        ls_sql = ls_sql & "BillDate= " & ls_VBdate & ""
                        ls_sql = ls_sql & "VendorID = '" & gf_CleanString(txtVendorID.Text) & "', "
                        ls_sql = ls_sql & "BillMemo = '" & gf_CleanString(txtMemo.Text) & "', "
                        ls_sql = ls_sql & "BillRef = '" & gf_CleanString(txtReference.Text) & "', "
                        ls_sql = ls_sql & "BillDueDate =" & ls_VBduedate & ""
                        ' Apostrophes are removed from the bill number rather than doubled as in
                        ' the other text fields. So a number typed as A'12 is stored as A12.
                        ls_sql = ls_sql & "BillNumber = '" & txtBillNo.Text.Trim.Replace("'", "") & "', "
                        ls_sql = ls_sql & "LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"
                        ' TermID and APAccountID are added to the SET list only when a value is
                        ' selected. An empty dropdown therefore leaves the stored value unchanged
                        ' on update, whereas the insert writes NULL.
                        If ddVBTerm.SelectedValue <> String.Empty Then
                            ' New Guid throws if the selected term value is not a GUID. The Catch
                            ' then logs it and no update runs.
                            ls_sql = ls_sql & ",TermID={guid {" & New Guid(ddVBTerm.SelectedValue).ToString & "}}"
                        End If
                        If ddAcctPayable.SelectedValue <> String.Empty Then
                            ls_sql = ls_sql & ",APAccountID='" & ddAcctPayable.SelectedValue.ToString.Replace("'", "''") & "'"
                        End If

                        ' The WHERE key uses gf_GetBackendCompatibleGuidString. The existence
                        ' check above instead used the gf_IsGuidMalformed form in quotes.
                        ls_sql = ls_sql & " WHERE VendorBillID = " & gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID")) & ";"

                    Else
                        ls_sql = "UPDATE VendorBill SET "
                        ls_sql = ls_sql & "BillDate= " & ls_VBdate & ""
                        ls_sql = ls_sql & "VendorID = '" & gf_CleanString(txtVendorID.Text) & "', "
                        ls_sql = ls_sql & "BillMemo = '" & gf_CleanString(txtMemo.Text) & "', "
                        ls_sql = ls_sql & "BillRef = '" & gf_CleanString(txtReference.Text) & "', "
                        ls_sql = ls_sql & "BillDueDate =" & ls_VBduedate & ""
                        ls_sql = ls_sql & "BillNumber = '" & txtBillNo.Text.Trim.Replace("'", "") & "', "
                        ls_sql = ls_sql & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                        If ddVBTerm.SelectedValue <> String.Empty Then
                            ls_sql = ls_sql & " ,TermID='" & New Guid(ddVBTerm.SelectedValue).ToString & "'"
                        End If
                        If ddAcctPayable.SelectedValue <> String.Empty Then
                            ls_sql = ls_sql & ",APAccountID='" & ddAcctPayable.SelectedValue.ToString.Replace("'", "''") & "'"
                        End If

                        ls_sql = ls_sql & " WHERE VendorBillID = " & gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID")) & ";"

                    End If

                    ' Permission is checked only after the statement is built. The update runs
                    ' when giVB_AllowUpdate is true or the session is in NewMode. On refusal the
                    ' memo box is also cleared.
                    If (Session("giVB_AllowUpdate") = False) AndAlso (Not Session("NewMode") = True) Then
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BQEShowModalAlert('Vendor Bill','You do not have permission to Update Record, Please contact your System Administrator.'); </script>")
                        txtMemo.Text = ""
                        Exit Sub
                    Else

                        ' After the update, Session("ls_VBdate") keeps the displayed date text,
                        ' not the SQL literal built above.
                        gf_ExecuteQuery(Session("cnGlobal"), ls_sql)
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
                        WriteToEventLogFile(Session("gs_UserID").ToString, "Vendor Bills", "Modify", txtBillNo.Text)
                        Session("ls_VBdate") = txtDate.Text.Trim

                    End If

                Else

                    ' A duplicate number on insert clears and focuses the bill-number box. It also
                    ' switches the inner tab to item editing, calls AddNewAccountRow and reports
                    ' the failure through pExitStatus.
                    If ViewState("fb_AllowDuplicateVBNum") = False Then
                        ' If Duplicate Check is enabled ; then REJECT saving record ; and IF disabled then ALLOW saving...
                        If ff_IsDuplicateVBNum(txtBillNo.Text.Trim) = True Then
                            hdnInnerTabSel.Value = "ItemsEdit"
                            txtBillNo.Text = ""
                            txtBillNo.Focus()
                            AddNewAccountRow(False, False)
                            pExitStatus = True 'Set variable to pass error value back to calling procedure
                            Exit Sub
                        End If
                    End If

                    ' Twelve columns are listed here. The VALUES list must follow the same order:
                    ' ID, number, date, vendor, memo, due date, reference, LastUpdated, TermID,
                    ' APAccountID, IsSystem, CreatedOn.
                    ls_sql = "INSERT INTO VendorBill(VendorBillID,BillNumber,BillDate, "
                    ls_sql = ls_sql + "VendorID,BillMemo,BillDueDate,BillRef,LastUpdated,TermID,APAccountID,IsSystem,CreatedOn)"

                    If UCase(Session("gs_DataProvider")) = "JET" Then
                        ' The key is written as '{guid}' text for JET. The other branch writes it
                        ' as a plain quoted GUID.
                        ls_sql = ls_sql + " VALUES ('{" & VendorGuid.ToString & "}','" & txtBillNo.Text.Trim.Replace("'", "") & "'," & ls_VBdate & ""
                        ls_sql = ls_sql + "'" & txtVendorID.Text.Trim().Replace("'", "''") & "'"
                        If txtMemo.Text.Trim <> (String.Empty) Then
                            ls_sql = ls_sql + " ,'" & gf_CleanString(txtMemo.Text.Trim) & "'"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If
                        ' ls_VBduedate already ends with a comma, so the reference value or NULL
                        ' is appended without one.
                        ls_sql = ls_sql + "," & ls_VBduedate

                        If txtReference.Text.Trim <> (String.Empty) Then
                            ls_sql = ls_sql + "'" & txtReference.Text.Trim.Replace("'", "''") & "'"
                        Else
                            ls_sql = ls_sql + "NULL"
                        End If

                        ls_sql += ",#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"

                        If ddVBTerm.SelectedValue <> (String.Empty) Then
                            ls_sql = ls_sql + ",{guid {" & New Guid(ddVBTerm.SelectedValue).ToString & "}}"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If
                        If ddAcctPayable.SelectedValue <> (String.Empty) Then
                            ls_sql = ls_sql + ",'" & ddAcctPayable.SelectedValue.ToString.Replace("'", "''") & "'"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If

                        'Default System entry to 0  when shich reflects False

                        ls_sql += ",0"

                        ' CreatedOn gets the same UTC-converted current time as LastUpdated,
                        ' formatted by MakeUSDATE.
                        ls_sql += ",#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#"

                        ls_sql += ");"
                    Else
                        ls_sql = ls_sql + " VALUES ( '" & VendorGuid.ToString & "','" & txtBillNo.Text.Trim.Replace("'", "") & "'," & ls_VBdate & ""
                        ls_sql = ls_sql + "'" & txtVendorID.Text.Trim().Replace("'", "''") & "'"
                        If txtMemo.Text.Trim <> (String.Empty) Then
                            ls_sql = ls_sql + " ,'" & gf_CleanString(txtMemo.Text.Trim) & "'"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If
                        ls_sql = ls_sql + "," & ls_VBduedate

                        If txtReference.Text.Trim <> (String.Empty) Then
                            ls_sql = ls_sql + "'" & txtReference.Text.Trim.Replace("'", "''") & "'"
                        Else
                            ls_sql = ls_sql + "NULL"
                        End If

                        ls_sql = ls_sql + ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                        If ddVBTerm.SelectedValue <> (String.Empty) Then
                            ls_sql = ls_sql + " ,'" & New Guid(ddVBTerm.SelectedValue).ToString & "'"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If

                        If ddAcctPayable.SelectedValue <> (String.Empty) Then
                            ls_sql = ls_sql + ",'" & ddAcctPayable.SelectedValue.ToString.Replace("'", "''") & "'"
                        Else
                            ls_sql = ls_sql + ",NULL"
                        End If

                        'Default System entry to 0  when shich reflects False

                        ls_sql += ",0"

                        ls_sql = ls_sql + ",'" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"

                        ls_sql += ");"
                    End If

                    ' The add permission is checked after the INSERT text is built. On refusal
                    ' nothing is written and pExitStatus stays False.
                    If Session("giVB_AllowAddNew") = False Then
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BQEShowModalAlert('Vendor Bill','You do not have  permission to Add New record, Please contact your System Administrator.'); </script>")
                        Exit Sub
                    Else
                        ' The new key is stored in ViewState("NewVBID") before the insert runs.
                        ' After the insert, the same key is passed to fp_GetVendorBillIDJetSql.
                        ViewState("NewVBID") = VendorGuid.ToString
                        gf_ExecuteQuery(Session("cnGlobal"), ls_sql)

                        fp_GetVendorBillIDJetSql(VendorGuid.ToString)

                        ' Save the last Vendor Bill Number entered here...

                        If txtBillNo.Text = ViewState("VBInvNumFull").ToString.Replace("{", "").Replace("}", "") Then
                            ' The VB_LASTVBNUM setting is written only when the saved number
                            ' equals the generated ViewState("VBInvNumFull") with braces removed.
                            ' The setting receives the unstripped ViewState value.
                            gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "VB_LASTVBNUM", ViewState("VBInvNumFull"), False, "", False)
                        End If

                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")
                        WriteToEventLogFile(Session("gs_UserID").ToString, "Vendor Bills", "New", txtBillNo.Text)
                        Session("ls_VBdate") = txtDate.Text.Trim
                        ' The project journal link is enabled only after a new bill has been
                        ' inserted.
                        lnklistProjJournal.Enabled = True
                    End If

                End If

            End If

        Catch ex As Exception
            ' Every exception ends here, including CDate and Guid parse failures. The caller is
            ' not told, and pExitStatus keeps its incoming value.
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Resets the vendor header and item-entry boxes and checkboxes, with units defaulting to "1".
    ''' It then reloads the items grid with an empty bill key and 0.
    ''' </summary>
    Public Sub fp_ClearControls()

        txtVendorID.Text = ""
        txtReference.Text = ""
        txtMemo.Text = ""
        txtReference.Text = ""
        txtProj.Text = ""
        txtActivity.Text = ""
        TxtDescription.Text = ""
        txtUnits.Text = "1"
        txtrate.Text = ""
        txtMarkUp.Text = ""
        txtAmount.Text = ""
        txtNewMemo.Text = ""
        txtClassification.Text = ""
        txtPurchaseTax.Text = ""
        chkdServiceOrExp.Checked = False
        txtBillNo.Text = ""
        chkXtra.Checked = False
        chkBillable.Checked = False

        ' The grid is refilled after the boxes are cleared, so the page shows an empty bill
        ' consistently.
        fp_fillGridVendorBillItems(String.Empty, 0)
    End Sub


End Class
