' Loads one saved time entry into the page's edit form and then decides which actions the user may
' take on it. The entry is chosen by the TEID query-string value or by the selected grid row. Its
' fields are copied into the form. Update, Delete and Attach Files are then enabled or disabled in
' several passes: bill status, approval, submission, closing date and the AP link. Later passes
' overwrite earlier ones, so their order decides the final state. A second routine packs the
' grid's view options into one comma-separated per-user setting.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.Conversion
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.DateAndTime

Imports System.Globalization
Imports WebSuite.BQENUMS

Partial Public Class TC1_AJAX
    Inherits System.Web.UI.Page

#Region "   fp FillTimeEntryDetails"

    ''' <summary>
    ''' With pSelection "SELECTENTRY" the entry comes from the TEID query-string value. Any other
    ''' value, including the default empty string, takes it from the third cell of the grid's
    ''' selected row.
    ''' </summary>
    Public Sub FillTimeEntryDetails(Optional ByVal pSelection As String = "")
        ' Cleared first so an earlier entry's AP-link flag does not survive if this method exits
        ' early.
        ViewState("TELinkedToAP") = Nothing
        Session("TCViewMode") = "Edit"
        ' Restores the user's saved TEMoreSectionState setting into a hidden field for the page.
        hdnTEMoreSectionState.Value = mdlGProc.gf_GetSettings(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDb.OleDbConnection), "TEMoreSectionState", "", True, CStr(System.Web.HttpContext.Current.Session("gs_UserID")), False)
        fp_HideEditPanel(False)

        ' In SELECTENTRY mode with no TEID in the query string, txtTEID keeps whatever text it
        ' already held.
        If pSelection <> "" AndAlso pSelection = "SELECTENTRY" Then
            If Request.QueryString("TEID") IsNot Nothing AndAlso Request.QueryString("TEID") <> "" Then
                Me.txtTEID.Text = Request.QueryString("TEID").ToString.Trim
            End If
        Else
            ' An empty ID cell stops the load before the TimeEntry object is built, so the form
            ' keeps its earlier contents.
            If gridTE.SelectedItem.Cells(2).Text = String.Empty Then
                Exit Sub
            End If
            txtTEID.Text = gridTE.SelectedItem.Cells(2).Text
        End If

        Dim selectStr As String = ""
        Dim teGuid As Guid
        ' The snapshot query is built only from text that parses as a GUID. Jet gets the literal
        ' TEID= {guid {…}}, and other providers get a quoted brace string, TEID= '{…}'.
        If txtTEID.Text.Trim <> "" AndAlso Guid.TryParse(txtTEID.Text.Trim, teGuid) Then
            selectStr = "Select * from TimeEntry Where TEID="
            If UCase(System.Web.HttpContext.Current.Session("gs_DataProvider")) = "JET" Then
                selectStr = selectStr & " {guid {" & teGuid.ToString & "}}"
            Else
                selectStr = selectStr & " '{" & teGuid.ToString & "}'"
            End If
            ' Stores the row as it stood when loaded; ViewState keeps it across postbacks.
            ViewState("dt_TEBeforeChanges") = mdlGDataAccess.gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), selectStr, True)
        End If

        txtActivity.Visible = True
        txtEmpProj2.Visible = True
        txtTEDate.Visible = True

        ' The same provider test as the snapshot query picks the Access or SQL dialect. Both tests
        ' ignore case, so they always agree.
        Dim TE As BQWS_TimeEntry.TimeEntry
        If CType(Session("gs_DataProvider").ToString.ToUpper, String) = "JET" Then
            TE = New BQWS_TimeEntry.TimeEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            TE = New BQWS_TimeEntry.TimeEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' TE.TEID comes from the same source as txtTEID, but without trimming or GUID checking.
        If pSelection <> "" AndAlso pSelection = "SELECTENTRY" Then
            If Request.QueryString("TEID") IsNot Nothing Then
                TE.TEID = Request.QueryString("TEID").ToString
            End If
        Else
            TE.TEID = gridTE.SelectedItem.Cells(2).Text
        End If

        ' When the lookup fails, the method returns after ViewState, the edit panel and txtTEID
        ' have already been reset.
        If Not TE.GetTimeEntryDetails("") Then
            Exit Sub
        End If

        Me.txtTEDate.Text = TE.TEDate

        ' View-by choices 0 and 2 put the employee in the first box and the project in the second.
        ' Any other choice swaps them.
        If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
            Me.txtEmpProj2.Text = TE.ProjectID
            Me.txtEmpProj.Text = TE.EmployeeID
        Else
            Me.txtEmpProj.Text = TE.ProjectID
            Me.txtEmpProj2.Text = TE.EmployeeID
        End If
        Me.txtProjectName.Text = TE.ProjectName
        Me.txtActivity.Text = TE.ActivityID
        Me.txtaHours.Text = TE.aHours
        Me.txtTEHours.Text = TE.TEHours

        Dim li As ListItem
        Dim sdate As String
        li = Nothing
        sdate = ""
        ' A start time equal to the default value leaves the drop-down alone. Otherwise it is
        ' formatted with invariant culture (14:05 becomes "2:05 PM") and selected only if a list
        ' item has exactly that value.
        If TE.StartTime <> Nothing Then
            sdate = TE.StartTime.ToString("h:mm tt", DateTimeFormatInfo.InvariantInfo)
            li = Me.ddStartTime.Items.FindByValue(sdate)
            If Not li Is Nothing Then
                ddStartTime.SelectedValue = li.ToString
            End If
        End If

        If TE.StopTime <> Nothing Then
            sdate = TE.StopTime.ToString("h:mm tt", DateTimeFormatInfo.InvariantInfo)
            li = Me.ddStartTime.Items.FindByValue(sdate)
            If Not li Is Nothing Then
                ddStopTime.SelectedValue = li.ToString
            End If
        End If

        Me.txtTECostRate.Text = TE.CostRate
        Me.txtTEBillRate.Text = TE.BillRate
        Me.txtTETax1.Text = TE.Tax1
        Me.txtTETax2.Text = TE.Tax2
        Me.txtTETax3.Text = TE.Tax3
        Me.txtTEMemo.Text = TE.Memo
        Me.txtTEDescription.Text = TE.Description
        Me.chkBillable.Checked = CType(TE.Billable, Boolean)
        Me.chkApproved.Checked = CType(TE.IsApproved, Boolean)
        Me.chkOT.Checked = CType(TE.IsOverTime, Boolean)
        Me.chkXtra.Checked = CType(TE.ExtraWork, Boolean)
        Me.chkComp.Checked = CType(TE.IsCompTime, Boolean)
        Me.chkSubmit.Checked = CType(TE.ApprovalStatus, Boolean)
        ' The custom field is filled only when the session flag holds the text "True".
        If Session("HasCustomField1") = "True" Then
            Me.txtTEOther1.Text = TE.TEOther1
        End If
        Me.txtOther1.Text = TE.Other1
        Me.txtOther2.Text = TE.Other2
        Me.txtOther3.Text = TE.Other3
        Me.txtOther4.Text = TE.Other4
        Me.txtOther5.Text = TE.Other5
        Me.txtOther6.Text = TE.Other6
        Me.chkMemoOnJournal.Checked = TE.ShowMemoOnJournal
        Me.chkMemoOnInvoice.Checked = TE.ShowMemoOnInvoice
        Me.chkFlag1.Checked = CType(TE.Flag1, Boolean)
        Me.chkFlag2.Checked = CType(TE.Flag2, Boolean)
        Me.chkFlag3.Checked = CType(TE.Flag3, Boolean)
        Me.txtClassification.Text = TE.TEClassification

        'Account
        If Session("TcSVIncomeExpenseAccountTableAJAX") IsNot Nothing Then
            Dim dt As DataTable
            dt = CType(Session("TcSVIncomeExpenseAccountTableAJAX"), DataTable)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow
                    Me.txtIncomeAccount.Text = ""
                    Me.txtExpenseAccount.Text = ""
                    If TE.TEIncomeAccountID <> "" AndAlso TE.TEIncomeAccountID <> "12000" Then
                        Try
                            ' When Select finds no row, indexing (0) throws; the catch then shows
                            ' the raw account ID and leaves the hidden ID field unset.
                            dr = dt.Select("AccountID = '" & TE.TEIncomeAccountID & "'")(0)
                            Me.hdnIncomeAccountID.Value = CStr(dr("AccountID"))
                            Me.txtIncomeAccount.Text = mdlAP.GetAccountDisplayName(CStr(dr("AccountID")), False)
                        Catch ex As Exception
                            Me.txtIncomeAccount.Text = TE.TEIncomeAccountID
                        End Try
                    End If
                    If TE.TEExpenseAccountID <> "" AndAlso TE.TEExpenseAccountID <> "12000" Then
                        Try
                            dr = dt.Select("AccountID='" & TE.TEExpenseAccountID & "'")(0)
                            Me.hdnExpenseAccountID.Value = CStr(dr("AccountID"))
                            Me.txtExpenseAccount.Text = mdlAP.GetAccountDisplayName(CStr(dr("AccountID")), False)
                        Catch ex As Exception
                            Me.txtExpenseAccount.Text = TE.TEExpenseAccountID
                        End Try
                    End If

                    dr = Nothing
                End If
            End If
            dt = Nothing
        End If

        Me.hdnClassID.Value = TE.ClassID
        Me.txtClass.Text = TE.ClassName


        ' First permission pass. Entries with bill status "P" tick the billed box. If billed edits
        ' are off, both Update and Delete are disabled. Otherwise the general update and delete
        ' permissions apply.
        lnkUpdate.Enabled = True
        lnkDelete.Enabled = True
        If TE.BillStatus = "P" And Not TE.BillStatus = "" Then
            Me.chkBillStatus.Checked = True
            If Session("gi_TEAllowBilledEdit") = False Then
                lnkUpdate.Enabled = False
                lnkDelete.Enabled = False
                lnkAttachFiles.Enabled = True
            Else
                If Session("giTEAllowUpdate") = True Then
                    lnkUpdate.Enabled = True
                    lnkAttachFiles.Enabled = True
                Else
                    lnkUpdate.Enabled = False
                    lnkAttachFiles.Enabled = True
                End If
                If Session("giTEAllowDelete") = True Then
                    lnkDelete.Enabled = True
                Else
                    lnkDelete.Enabled = False
                End If
            End If
        Else
            Me.chkBillStatus.Checked = False
            If Session("giTEAllowUpdate") = True Then
                lnkUpdate.Enabled = True
                lnkAttachFiles.Enabled = True
            Else
                lnkUpdate.Enabled = False
                lnkAttachFiles.Enabled = True
            End If
            If Session("giTEAllowDelete") = True Then
                lnkDelete.Enabled = True
            Else
                lnkDelete.Enabled = False
            End If
        End If

        ' Second pass, for approved entries. With posted edits off, Update and Delete are both
        ' disabled; otherwise the general permissions decide them again.
        Me.chkApproved.Checked = CType(TE.IsApproved, Boolean)
        If Me.chkApproved.Checked = True Then
            If Session("gi_TEAllowPostedEdit") = True Then
                If Session("giTEAllowUpdate") = True Then
                    lnkUpdate.Enabled = True
                Else
                    lnkUpdate.Enabled = False
                End If
                If Session("giTEAllowDelete") = True Then
                    lnkDelete.Enabled = True
                Else
                    lnkDelete.Enabled = False
                End If
            Else
                lnkUpdate.Enabled = False
                lnkDelete.Enabled = False
                lnkAttachFiles.Enabled = True
            End If
        End If
        ' For status "L" the fields are locked and security is applied. Overtime, extra work and
        ' billable are disabled afterwards, so they stay off whatever setSecurity set.
        If TE.BillStatus = "L" Then
            Call fp_LockForEdit(True)
            Call setSecurity()
            chkOT.Enabled = False
            chkXtra.Enabled = False
            chkBillable.Enabled = False
        Else
            Call fp_LockForEdit(False)
            Call setSecurity()
            'Added if condition to disable new if TC is opened from TE. 
            If Request.QueryString("ShowTimeEntryDetails") IsNot Nothing AndAlso Request.QueryString("ShowTimeEntryDetails") <> "" Then
                lnkNew.Enabled = False
            End If
        End If
        ' Viewing an existing entry leaves only Update active; Save stays off until something
        ' re-enables it.
        lnkSave.Enabled = False
        lnkCancelAll.Enabled = True

        'For Vendor Bill
        Try
            Dim CmdStr As String = ""
            Dim res As String = ""
            Dim TEIDval As String
            ' Falls back to the query string only when no grid row is selected.
            If gridTE.SelectedItem Is Nothing And Request.QueryString("TEID") IsNot Nothing Then
                TEIDval = Request.QueryString("TEID")
            Else
                TEIDval = Me.gridTE.SelectedItem.Cells(2).Text
            End If
            ' Parsing and re-printing normalizes the ID to the lowercase hyphenated form. Text
            ' that is not a GUID throws here and skips the check.
            TEIDval = New Guid(TEIDval).ToString
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                CmdStr = "SELECT COUNT(TEID) FROM TimeEntry WHERE TEID = '{" & TEIDval & "}' " & _
                          " AND VendorBillID IS NOT NULL;"
                ' The SQL2000 session flag replaces the IS NOT NULL test with a non-empty-string
                ' test.
                If Session("IsSQL2000") = True Then 'True for SQL 2000 & false for SQL 2008 &2012
                    CmdStr = "SELECT COUNT(*) FROM TimeEntry WHERE TEID = '{" & TEIDval & "}'" & _
                         " AND VendorBillID <>''  "
                End If


            Else
                CmdStr = "SELECT COUNT(TEID) FROM TimeEntry WHERE TEID = {guid {" & TEIDval & "}} " & _
                          " AND VendorBillID IS NOT NULL;  "
            End If

            res = mdlGDataAccess.gf_ExecuteQueryScalar(CmdStr, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If CInt(res) > 0 Then
                Dim tmpBillStatus As Short
                tmpBillStatus = 1
                lblVB.Visible = True
                imgVB.Visible = True
                imgVB.ImageUrl = "~/Theme/CustomImages/VendorBills.PNG"
                ' The window receives whatever is in txtEmpProj, which holds the employee or the
                ' project depending on the view-by choice.
                imgVB.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../VendorBills/frmVendorBills.aspx?teVendorID=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.txtEmpProj.Text) & "&VBcaldFrm=TEEL');" & "Nwnd.focus();")
            Else
                imgVB.ImageUrl = ""
                imgVB.Attributes.Remove("onclick")
                lblVB.Visible = False
                imgVB.Visible = False
            End If
        Catch ex As Exception
        End Try
        'For Vendor Bill

        If gridTE.SelectedItem IsNot Nothing Then
            Dim chkTEID As CheckBox
            chkTEID = CType(gridTE.SelectedItem.Cells(0).FindControl("chkSelected"), CheckBox)
            chkTEID.Checked = True
        End If

        ' Third pass. A ticked billed box with billed edits off disables Update and Delete again.
        ' Statuses "P" and "B" then recheck Update, but Delete is not touched here.
        If chkBillStatus.Checked = True And Session("gi_TEAllowBilledEdit") = False Then
            lnkUpdate.Enabled = False
            lnkDelete.Enabled = False
            lnkAttachFiles.Enabled = True
        End If
        If TE.BillStatus <> "" Then
            If TE.BillStatus = "P" Or TE.BillStatus = "B" Then
                If Session("gi_TEAllowBilledEdit") = False Then
                    lnkUpdate.Enabled = False
                    lnkAttachFiles.Enabled = True
                ElseIf Session("giTEAllowUpdate") = True Then
                    lnkUpdate.Enabled = True
                    lnkAttachFiles.Enabled = True
                End If
            End If
        End If

        'Disable when locked and Posted
        If TE.IsApproved = True AndAlso TE.BillStatus <> "" Then
            If TE.BillStatus <> "P" And TE.BillStatus <> "B" Then
                If Session("gi_TEAllowPostedEdit") = False Then
                    lnkUpdate.Enabled = False
                    lnkAttachFiles.Enabled = True
                ElseIf Session("giTEAllowUpdate") = True Then
                    lnkUpdate.Enabled = True
                    lnkAttachFiles.Enabled = True
                End If
            End If
        End If
        ' Entries whose ApprovalStatus is 1 or 3 lose Update and Delete unless editing submitted
        ' entries is allowed.
        If TE.ApprovalStatus = 1 OrElse TE.ApprovalStatus = 3 Then
            If Session("giAllowEditSubmittedTE") = False Then
                lnkUpdate.Enabled = False
                lnkDelete.Enabled = False
                lnkAttachFiles.Enabled = True
            End If
        End If

        'Locking Date
        Dim sTEDate As String = ""
        ' The date text is parsed with CDate in the current culture. An entry dated on the closing
        ' date or earlier cannot be updated.
        sTEDate = Me.txtTEDate.Text.Trim

        If Session("gs_ClosingDate") IsNot Nothing AndAlso Session("gs_ClosingDate").ToString.Trim <> "" Then
            If CDate(sTEDate) <= CDate(Session("gs_ClosingDate")) Then
                lnkUpdate.Enabled = False
                lnkAttachFiles.Enabled = True
            End If
        End If

        ' The workflow link prefers the ID in the text box and falls back to the query string. It
        ' is wired only for a valid GUID, which is JavaScript-encoded into the URL.
        Dim workflowTEID As String = ""
        If txtTEID.Text <> "" Then
            workflowTEID = txtTEID.Text.Trim
        ElseIf Request.QueryString("TEID") IsNot Nothing AndAlso Request.QueryString("TEID") <> String.Empty Then
            workflowTEID = Request.QueryString("TEID")

        End If
        Dim workflowGuid As Guid
        If workflowTEID <> "" AndAlso Guid.TryParse(workflowTEID, workflowGuid) Then
            lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & System.Web.HttpUtility.JavaScriptStringEncode(workflowTEID) & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');" & "Nwnd.focus();")
        End If

        fp_PopulateClassification()


        'To Check if the TE is Linked to AP 
        ViewState("TELinkedToAP") = mdlTimeExpense.gf_TEELLinkedToAP(Me.txtTEID.Text, "")
        If ViewState("TELinkedToAP") = True Then
            Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('LinkedToAP'); </script>")
            Exit Sub
        Else
            ' A non-empty TransactionID marks the entry as billed for the page. The script
            ' argument depends on the billed-edit and update permissions. All three calls share
            ' the key "Alert1Message", so at most one such script is registered per request.
            If Not String.IsNullOrEmpty(TE.TransactionID) Then
                hdnisBilledSelected.Value = "True"
                If Session("gi_TEAllowBilledEdit") = False Then
                    lnkUpdate.Enabled = False
                    lnkAttachFiles.Enabled = True
                    Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry('Disable All'); </script>")
                Else
                    If Session("giTEAllowUpdate") = True Then
                        lnkUpdate.Enabled = True
                        lnkAttachFiles.Enabled = True
                        Me.Page.ClientScript.RegisterStartupScript(GetType(TC1_AJAX), "Alert1Message", "<script language=Javascript>disableElementsOnBilledEntry(''); </script>")
                    End If
                End If

            Else
                hdnisBilledSelected.Value = "False"
            End If
        End If

    End Sub
#End Region

#Region "   fp_SaveDisplaySettings"

    ''' <summary>
    ''' Stores the grid's view options as one comma-separated string under TCSV_DisplaySettings,
    ''' keyed by the upper-cased user ID. Each value is identified only by its position, so
    ''' inserting or reordering a field shifts every later one. The string has 13 fields, or 15 when
    ''' the period is Custom. Any exception discards the whole save silently.
    ''' </summary>
    Private Sub fp_SaveDisplaySettings()
        Dim lsValueString As String
        Dim lsUserID As String
        Try
            lsUserID = Session("gs_UserID").ToUpper
            lsValueString = ""
            ' Indexes are converted to text implicitly. For example, view-by 1, an empty employee
            ' box and period 3 start the string as "1,,3,".
            lsValueString = cmbViewBy.SelectedIndex
            lsValueString = lsValueString & "," & txtEmpProj.Text.Trim
            lsValueString = lsValueString & "," & cmbPeriod.SelectedIndex
            lsValueString = lsValueString & "," & txtPeriodIncludeDate.Text.Trim
            ' Fields five and six are always written as the fixed values "1" and "2013".
            lsValueString = lsValueString & "," & "1"
            lsValueString = lsValueString & "," & "2013"
            lsValueString = lsValueString & "," & ddRows.SelectedIndex
            ' CInt on a Boolean yields -1 for True and 0 for False, so ticked boxes are stored as
            ' -1.
            lsValueString = lsValueString & "," & CInt(chkFilters.Checked)
            lsValueString = lsValueString & "," & CInt(chkMatchByName.Checked)
            lsValueString = lsValueString & "," & CInt(chkShowTotals.Checked)
            lsValueString = lsValueString & "," & CInt(chkSetStartTime.Checked)
            lsValueString = lsValueString & "," & CInt(chkShowControlHours.Checked)
            lsValueString = lsValueString & "," & ddApplyFilters.SelectedIndex
            ' Only a custom period appends its from and to dates, as fields 14 and 15.
            If cmbPeriod.SelectedValue = "Custom" Then
                lsValueString = lsValueString & "," & txtDateFrom.Text.Trim
                lsValueString = lsValueString & "," & txtDateTo.Text.Trim
            End If
            mdlGProc.gf_WriteSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "TCSV_DisplaySettings", lsValueString, True, lsUserID, False)
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
