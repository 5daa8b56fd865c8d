Imports WELLEZA.Global.ErrorLogging
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Web.HttpContext
Imports System.Text

''' <summary>
''' Page that applies one set of field changes to many vendor rows of the Employee table in one
''' save. The first request builds every dropdown and the vendor grid, and ticks the vendors passed
''' in the query string. The Save click loads the target rows, sets only the fields whose checkbox
''' is ticked, and writes them back in a single adapter Update. The permission flags in Session are
''' read by several methods here, and fp_SecurityCheckVendor can overwrite them for the rest of the
''' session.
''' </summary>
Public Class VendorBatchChange

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the checkbox state of the grid row being examined in the loop in fp_ApplyBatchChange;
    ''' it is used only as a scratch value inside that loop.
    ''' </summary>
    Private ls_Checked As Boolean
    ''' <summary>
    ''' Upper bound of the inclusive module loop in fp_SecuritySave, so the "Default" template
    ''' resets module IDs 0 through 72, which is 73 modules.
    ''' </summary>
    Public Const GI_TOTAL_SEC_MODULES As Short = 72

#Region "Event Section"
    ''' <summary>
    ''' Setup runs only on the first request; postbacks rely on view state to keep the grid ticks,
    ''' dropdown items and checkbox choices.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Page.IsPostBack = False Then
            fp_ApplyCustomLabels()
            fp_FillEmpSecurity()
            mdlWebUI.gp_AddGlobalClientVar(Page)
            ' Copies the session's decimal-place setting into a hidden field so client scripts can
            ' format amounts.
            txtDecPlaces.Value = Current.Session("DecimalPlacesForAmounts")
            ' This must run before fp_FillVendorForDD, because that method picks its query from
            ' the Session permission flags that this call may set to True.
            fp_SecurityCheckVendor()
            fp_FillVendorForDD()
            ' Calling the handler directly with Nothing makes individual-vendor mode the starting
            ' state.
            optEmps_CheckedChanged(Nothing, Nothing)
            fp_SetMaxLength()
            ' Runs after the grid is bound so it can tick rows by ID, and it replaces the
            ' selection summary text that fp_FillVendorForDD wrote.
            fp_GetBatchVendorIDs()
            ' Caches the vendor groups in Session under the key that the group textbox's
            ' autocomplete script names in fp_ControlAttributes.
            fp_GetVendorGroups()
            mdlAP.gp_fillAccountsCombo(ddAccountsPayable, 0, "", False, False)
            mdlGProc.gp_FillTermsCombo(ddPaymentTerm, True, True)
        End If

    End Sub

    ''''' <summary>
    ''''' To fill the Employee security DropDowns from Tempalte table
    ''''' </summary>
    ''''' <remarks></remarks>
    Private Sub fp_FillEmpSecurity()
        Dim mDaFillSecTable As OleDb.OleDbDataAdapter
        Dim mlsSql As String = ""

        mDaFillSecTable = Nothing

        'Vendor Security Template Dropdown
        mlsSql = "SELECT DISTINCT SettingName FROM EmpSecurityTemplate WHERE SettingName <>'Billing and AP';"
        Dim dt_SecTemp As DataTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDb.OleDbConnection), mlsSql, True)

        ddEmpSecurity.DataTextField = "SettingName"
        ddEmpSecurity.DataValueField = "SettingName"
        ddEmpSecurity.DataSource = Nothing
        ddEmpSecurity.DataSource = dt_SecTemp
        ddEmpSecurity.DataBind()
    End Sub

    ''' <summary>
    ''' Chooses one Employee query from the user ID and the Session permission flags, binds the
    ''' result to the vendor grid, writes a selection summary, and fills the vendor type dropdown
    ''' from the VendorType enum.
    ''' </summary>
    Private Sub fp_FillVendorForDD()

        Dim daVendor As OleDb.OleDbDataAdapter = Nothing
        Dim Sql As String = ""
        Dim dsVendors As New DataSet

        Try
            ' Only the supervisor query also admits rows whose IsSub is NULL; the other queries
            ' filter on IsSub <> 0.
            If UCase(Session("gs_UserID")) = "SUPERVISOR" Then
                Sql = "SELECT EmployeeID,EmpLName,EmpFName, EmpTitle,0 AS SEL FROM Employee WHERE (IsSub = -1  or IsSub Is NULL) "
            Else
                If Session("AllowRead_Vendor") = True And UCase(Session("gs_UserID")) <> "SUPERVISOR" Then
                    Sql = "SELECT EmployeeID,EmpLName,EmpFName, EmpTitle,0 AS SEL FROM Employee WHERE IsSub <>  0  "
                End If
                If Session("AllowReadUpdate_Vendor_whomIManage") = True And Session("AllowReadUpdateDel_For_Emp") = False Then
                    ' Single quotes in the user ID are doubled so the ID stays inside the SQL
                    ' string literal.
                    Sql = "SELECT EmployeeID,EmpLName,EmpFName, EmpTitle,0 AS SEL FROM Employee WHERE IsSub <> 0 AND (EmpManager='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' OR Employee.EmployeeID ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')"
                End If
                If Session("AllowReadUpdateDel_For_Emp") = True Then
                    Sql = "SELECT EmployeeID,EmpLName,EmpFName, EmpTitle,0 AS SEL FROM Employee WHERE  IsSub <> 0  "
                End If
                If Session("AllowReadUpdateDel_For_Emp") = False And Session("AllowReadUpdate_Vendor_whomIManage") = False Then
                    Sql = "SELECT EmployeeID,EmpLName,EmpFName, EmpTitle,0 AS SEL FROM Employee WHERE Employee.EmployeeID ='" & Replace(CStr(Session("gs_UserID")), "'", "''") & "' AND IsSub <> 0  "
                End If
            End If

            daVendor = New OleDb.OleDbDataAdapter(Sql, CType(Session("cnGlobal"), OleDb.OleDbConnection))

            If dsVendors.Tables("EmployeeMgr") IsNot Nothing Then
                dsVendors.Tables("EmployeeMgr").Rows.Clear()
            End If


            daVendor.Fill(dsVendors, "EmployeeMgr")

            ' The grid is bound only when rows come back; with zero rows it keeps whatever it held
            ' before.
            If dsVendors.Tables("EmployeeMgr").Rows.Count > 0 Then
                gridEmployee.DataSource = dsVendors.Tables("EmployeeMgr")
                gridEmployee.DataBind()

            End If
            ' The number of rows whose SEL is not False decides between the "Not Set" text and a
            ' "<count> ... Selelcted" summary, which also goes into the hidden count field.
            If dsVendors.Tables("EmployeeMgr").Select("Sel <> False").Length = 0 Then
                txtSelectEmp.Text = "Not Set"
            Else
                txtSelectEmp.Text = dsVendors.Tables("EmployeeMgr").Select("Sel <> False").Length & " " & Session("VNDRCustonLabel") & " Selelcted"
                CountHiddenField.Value = dsVendors.Tables("EmployeeMgr").Select("Sel <> False").Length
            End If

            ' Builds a Text/Value table from the enum: each name has underscores shown as spaces,
            ' and its value is the enum's integer. A name written A_B would display as "A B".
            Dim tempDT As New DataTable
            Dim text As String
            tempDT.Columns.Add("Text")
            tempDT.Columns.Add("Value", Type.GetType("System.Int32"))

            For Each text In [Enum].GetNames(GetType(VendorType))
                tempDT.Rows.Add(text.ToString.Replace("_", " "), [Enum].Parse(GetType(VendorType), text))
            Next

            ddVendorType.DataSource = tempDT
            ddVendorType.DataTextField = "Text"
            ddVendorType.DataValueField = "Value"
            ddVendorType.DataBind()

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the page still renders with whatever controls
            ' were filled before the failure.
            gp_LogExceptionHandler(ex, False, "")

        Finally
            daVendor.Dispose()
            dsVendors.Dispose()


        End Try
    End Sub

    ''' <summary>
    ''' A supervisor, or a session with security off, gets every vendor permission flag set to True
    ''' in Session before returning. For anyone else, the existing flags only disable controls here.
    ''' </summary>
    Private Sub fp_SecurityCheckVendor()
        If Session("gs_UserID").Trim.ToUpper = "SUPERVISOR" Or Session("gb_SecurityOn") = False Then
            Session("AllowRead_Vendor") = True
            Session("AllowUpdate_Vendor") = True
            Session("AllowDelete_Vendor") = True
            Session("AllowAddNew_Vendor") = True
            Session("AllowReadUpdateDel_For_Emp") = True
            Session("AllowGroupToUse_Vendor") = True
            Session("AllowGroupUpdate_Vendor") = True
            Session("AllowGroupDelete_Vendor") = True
            Session("AllowReminders_Vendor") = True
            Session("AllowReadRate_Vendor") = True
            Session("AllowReadUpdate_Vendor_whomIManage") = True
            Exit Sub
        End If
        ' Controls are restricted only inside this block, so when AllowRead_Vendor is not True
        ' nothing here is disabled.
        If Session("AllowRead_Vendor") = True Then 'If Allow Read is True
            ' Group mode is disabled if either the group-update flag or the group-use flag is
            ' False.
            If Session("AllowGroupUpdate_Vendor") = False Then
                optEmpGrp.Enabled = False
                txtVendorGroups.Enabled = False
            End If
            If Session("AllowGroupToUse_Vendor") = False Then
                optEmpGrp.Enabled = False
                txtVendorGroups.Enabled = False
            End If
            ' Without update rights, the Save link and the security template controls are
            ' disabled, so no batch change can be submitted from the page.
            If Session("AllowUpdate_Vendor") = False Then
                chkSecurity.Enabled = False
                ddEmpSecurity.Enabled = False
                lnkSave.Enabled = False
            End If
            If Session("AllowReadRate_Vendor") = False Then
                txtBillRate.Enabled = False
                txtCostRate.Enabled = False
                txtEmpOHF.Enabled = False
            End If

            If Session("gs_UserID").ToString.ToUpper <> "SUPERVISOR" Then
                ddEmpSecurity.Enabled = CBool(Session("MainSecurity_SECURITY"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called from PreRender, so these client-side handlers are added on every request, postbacks
    ''' included. They cover help, lookups, autocomplete, input filtering, rate editing and closing
    ''' the window.
    ''' </summary>
    Private Sub fp_ControlAttributes()
        lnkHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/vendor_batch_change.htm',false);return false;")
        imgListMangr.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=1&ReqObj=0&reqtextbxName=txtMangr&flts=True','divFullList','txtMangr');")
        txtMangr.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','EmpManagerData','false');")
        txtMangr.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtMangr')")
        txtMangr.Attributes.Add("autocomplete", "off")
        ' 'VendorGroupDataTable' matches the Session key that fp_GetVendorGroups fills, so the
        ' engine page can read the cached group list.
        txtVendorGroups.Attributes.Add("onkeyup", "javascript:GetItemsGeneral(this,event,'../TimeExpense/Script/EmpVen_Engine.aspx?','VendorGroupDataTable','false');")
        txtVendorGroups.Attributes.Add("autocomplete", "off")
        txtVendorGroups.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtVendorGroups');")
        imgListGroups.Attributes.Add("OnClick", "javascript:GetFullList('txtBx=26&ReqObj=0&reqtextbxName=txtVendorGroups&flts=True','divFullList','txtVendorGroups');")
        txtEmpTitle.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtEmpTitle.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtEmpCity.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtEmpCity.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtEmpState.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtEmpState.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtEmpCountry.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtEmpCountry.Attributes.Add("onblur", "javascript:CleanString(this)")
        txtEmpMemo.Attributes.Add("onblur", "javascript:CleanStringMemoNotes(this)")
        txtStanHrsDaily.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtStanHrsDaily.Attributes.Add("onblur", "javascript:RatesEdited('txtStanHrsDaily')")
        txtStanHrsWeekly.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtStanHrsWeekly.Attributes.Add("onblur", "javascript:RatesEdited('txtStanHrsWeekly')")
        ' Each rate field gets focus, blur and keyup handlers; the keyup handler validates that
        ' the entry is numeric.
        txtBillRate.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtBillRate.Attributes.Add("onblur", "javascript:RatesEdited('txtBillRate');")
        txtBillRate.Attributes.Add("onkeyup", "javascript:return ValidateForNumerical('txtBillRate')")
        txtCostRate.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtCostRate.Attributes.Add("onblur", "javascript:RatesEdited('txtCostRate');")
        txtCostRate.Attributes.Add("onkeyup", "javascript:return ValidateForNumerical('txtCostRate')")
        txtEmpOHF.Attributes.Add("onfocus", "javascript:Focused(this)")
        txtEmpOHF.Attributes.Add("onblur", "javascript:RatesEdited('txtEmpOHF')")
        txtEmpOHF.Attributes.Add("onkeyup", "javascript:return ValidateForNumerical('txtEmpOHF')")
        lnkClose.Attributes.Add("onclick", "javascript:window.close()")

        txtEmpPhone.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        ' Looks up the Vendor Phone mask and stores it in Session before applying it to the phone
        ' box.
        Session("VenPhoneBatch") = mdlWebUI.gf_chkMask("Vendor", "Phone")
        Dim blnIsExecuted As Boolean

        blnIsExecuted = mdlWebUI.gf_SetMaskAttributes(txtEmpPhone, Session("VenPhoneBatch"))

        ' If the mask could not be applied, the key-filter handler is set again. Attributes.Add on
        ' an existing key replaces its value, so only one onkeypress handler remains.
        If blnIsExecuted = False Then
            txtEmpPhone.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If
    End Sub

    ''' <summary>
    ''' Validates the selection, builds a SELECT of the target Employee rows, edits each row in
    ''' memory, and then writes every modified row with one Update call through a command builder.
    ''' </summary>
    Private Sub fp_ApplyBatchChange()
        If optEmps.Checked = True Then
            If txtSelectEmp.Text.Trim = "Not Set" Then
                Alert.Show("Please select " & Session("VNDRCustonLabel") & "(s) to be changed", "", False, "", Me.Page.Title)
                Exit Sub
            End If
        Else
            If txtVendorGroups.Text.Trim = "" Then
                Alert.Show("Please select " & Session("VNDRCustonLabel") & " Group to be changed", "", False, "", Me.Page.Title)
                Exit Sub
            End If
        End If
        Dim ls_SqlSELECT As String = String.Empty
        Dim daQueryData As OleDb.OleDbDataAdapter = Nothing
        Dim ls_Sql As New StringBuilder
        Dim dt As New DataTable
        Dim li_i As Short = 0

        Try
            ls_Sql.Append("SELECT Employee.* FROM Employee WHERE EmployeeID IN(")
            If optEmps.Checked = True Then
                For li_i = 0 To gridEmployee.Items.Count - 1
                    ' The checkbox is taken from the first cell of the row.
                    ls_Checked = CType(gridEmployee.Items(li_i).Cells(0).Controls(1), CheckBox).Checked
                    If ls_Checked = True Then
                        ls_Sql.Append("'" & gridEmployee.Items(li_i).Cells(1).Text.Trim.Replace("'", "''") & "'" & ",")
                    End If
                Next
                ' If no row was ticked, nothing was appended and the text still ends with the
                ' opening parenthesis.
                If ls_Sql.ToString.EndsWith("(") Then
                    Alert.Show("Please select " & Session("VNDRCustonLabel") & "(s) to be changed", "", False, "", Me.Page.Title)
                    Exit Sub
                End If
                ls_SqlSELECT = ls_Sql.ToString.Substring(0, ls_Sql.ToString.Length - 1) & ")"
            Else
                ' In group mode, a subquery goes into the IN list. The final ")))" closes IN('x',
                ' the WHERE parenthesis and the outer IN(. The whole group textbox text is used as
                ' one EGID value.
                ls_Sql.Append("SELECT EmployeeGroupDetail.EmployeeID")
                ls_Sql.Append(" FROM EmployeeGroupDetail")
                ls_Sql.Append(" WHERE (EmployeeGroupDetail.EGID IN('" & txtVendorGroups.Text.Trim.Replace("'", "''") & "')))")
                ls_SqlSELECT = ls_Sql.ToString
            End If

            daQueryData = New OleDb.OleDbDataAdapter(ls_SqlSELECT, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            ' The builder derives the UPDATE from SELECT Employee.*, so the table needs a primary
            ' key. OverwriteChanges makes the generated WHERE use only the key, so edits made by
            ' others since the read are overwritten instead of raising a concurrency error.
            Dim bldr As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(daQueryData)
            bldr.ConflictOption = ConflictOption.OverwriteChanges
            daQueryData.SelectCommand.CommandText = ls_SqlSELECT

            ' Brackets quote the column names in the generated SQL.
            bldr.QuotePrefix = "["
            bldr.QuoteSuffix = "]"
            daQueryData.Fill(dt)

            ' Each field changes only when its checkbox is ticked and its input is non-empty;
            ' fields that are not ticked keep their stored values.
            For li_i = 0 To dt.Rows.Count - 1
                If chkEmpStatus.Checked = True And ddEmpStatus.SelectedIndex <> -1 Then
                    dt.Rows(li_i).Item("Status") = ddEmpStatus.SelectedItem.Text
                End If
                If chkEmpMgr.Checked = True And txtMangr.Text.Trim <> "" Then
                    ' The manager is set only when gf_IsEmployeeExists accepts the typed ID;
                    ' otherwise it is skipped without a message. The check runs once per row.
                    If gf_IsEmployeeExists(txtMangr.Text.Trim) = True Then
                        dt.Rows(li_i).Item("EmpManager") = txtMangr.Text.Trim
                    End If
                End If
                If chkEmpTitle.Checked = True And txtEmpTitle.Text.Trim <> "" Then
                    dt.Rows(li_i).Item("EmpTitle") = txtEmpTitle.Text.Trim
                End If
                If chkEmpRole.Checked = True And ddEmpRole.SelectedItem.Text <> "" Then
                    ' EmpRole and SubmitTo store the dropdown's SelectedIndex, not its text or
                    ' value, so item order matters: the third item stores 2.
                    dt.Rows(li_i).Item("EmpRole") = ddEmpRole.SelectedIndex
                End If
                If chkEmpSubmitTo.Checked = True And ddSubmitTo.SelectedItem.Text <> "" Then
                    dt.Rows(li_i).Item("SubmitTo") = ddSubmitTo.SelectedIndex
                End If
                If chkEmpCity.Checked = True And txtEmpCity.Text.Trim <> "" Then
                    dt.Rows(li_i).Item("EmpCity") = txtEmpCity.Text.Trim
                End If
                If chkEmpCountry.Checked = True And txtEmpCountry.Text.Trim <> "" Then
                    dt.Rows(li_i).Item("EmpCountry") = txtEmpCountry.Text.Trim
                End If
                If chkEmpState.Checked = True And txtEmpState.Text.Trim <> "" Then
                    dt.Rows(li_i).Item("EmpState") = txtEmpState.Text.Trim
                End If
                If chkEmpZIP.Checked = True And txtEmpZip.Text.Trim <> "" Then
                    dt.Rows(li_i).Item("EmpZip") = txtEmpZip.Text.Trim
                End If
                If chkEmpConName.Checked = True And txtContactName.Text <> "" Then
                    dt.Rows(li_i).Item("EmpContact") = txtContactName.Text.Trim
                End If
                If chkEmpConRelation.Checked = True And txtContactRelationship.Text <> "" Then
                    dt.Rows(li_i).Item("EmpContactRelation") = txtContactRelationship.Text.Trim
                End If
                If chkEmpPhone.Checked = True And txtEmpPhone.Text <> "" Then
                    dt.Rows(li_i).Item("EmpContactPhone") = txtEmpPhone.Text.Trim
                End If
                If chkStanHrsDaily.Checked = True And txtStanHrsDaily.Text <> "" Then
                    dt.Rows(li_i).Item("StandardDayHours") = txtStanHrsDaily.Text.Trim
                End If
                If chkEmpStanHrsWeekly.Checked = True And txtStanHrsWeekly.Text <> "" Then
                    dt.Rows(li_i).Item("StandardHours") = txtStanHrsWeekly.Text.Trim
                End If
                If chkAutoApproveTime.Checked = True Then
                    ' In VB, CType(True, Integer) is -1, so a ticked box stores -1. This batch can
                    ' set AutoApproveTime, AutoApproveExpense and AutoOTCheck but cannot clear
                    ' them.
                    dt.Rows(li_i).Item("AutoApproveTime") = CType(chkAutoApproveTime.Checked, Integer)
                End If
                If chkAutoApproveExp.Checked = True Then
                    dt.Rows(li_i).Item("AutoApproveExpense") = CType(chkAutoApproveExp.Checked, Integer)
                End If

                If chkAutoOT.Checked = True Then       'existed
                    dt.Rows(li_i).Item("AutoOTCheck") = -1
                End If
                If chkSecurity.Checked = True And ddEmpSecurity.SelectedItem.Text.Trim <> "" Then
                    Try
                        fp_SecuritySave(dt.Rows(li_i).Item("EmployeeID").ToString.Trim)
                        dt.Rows(li_i).Item("EmpNSS") = ddEmpSecurity.SelectedItem.Text.Trim
                    Catch ex As Exception
                        gp_LogExceptionHandler(ex, False, "")
                    End Try
                End If
                If chkEmpCostRate.Checked = True And txtCostRate.Text <> "" Then
                    ' Parses with Currency style under the current culture, so in an en-US culture
                    ' "$1,234.50" becomes 1234.50. A non-numeric entry throws to the outer Catch
                    ' before Update, so no Employee rows are saved.
                    dt.Rows(li_i).Item("EmpCostRate") = Decimal.Parse(txtCostRate.Text.Trim, NumberStyles.Currency)
                End If
                If chkEmpBillRate.Checked = True And txtBillRate.Text <> "" Then
                    dt.Rows(li_i).Item("EmpBillRate") = Decimal.Parse(txtBillRate.Text.Trim, NumberStyles.Currency)
                End If
                If chkEmpOHF.Checked = True And txtEmpOHF.Text <> "" Then
                    ' The overhead value is assigned as text; the DataRow converts it to the
                    ' column's type, or throws to the outer Catch.
                    dt.Rows(li_i).Item("OverheadFactor") = txtEmpOHF.Text.Trim
                End If
                If chkVendorType.Checked = True And ddVendorType.SelectedValue <> "" Then
                    dt.Rows(li_i).Item("VendorType") = ddVendorType.SelectedItem.Value
                End If
                If chkCompany.Checked = True And txtCompany.Text <> "" Then
                    dt.Rows(li_i).Item("EmpCompany") = gf_ValidateConstraints(txtCompany.Text.Trim, "String")
                End If
                If chkAcctPayable.Checked = True And ddAccountsPayable.SelectedValue <> "" Then
                    dt.Rows(li_i).Item("APAccountID") = ddAccountsPayable.SelectedItem.Value
                End If
                If chkPaymentTerm.Checked = True And ddPaymentTerm.SelectedValue <> "" Then
                    dt.Rows(li_i).Item("TermID") = ddPaymentTerm.SelectedItem.Value
                End If
                If chkMemo.Checked = True And txtEmpMemo.Text <> "" Then
                    Dim ls_MergedMemo As String = ""
                    ' "Append Bottom" gives existing + " " + new, and "Overwrite" replaces the
                    ' memo. Any other option gives new + " " + existing. With "Old" stored and
                    ' "New" typed, these are "Old New", "New", and "New Old". A NULL stored memo
                    ' is treated as "".
                    If MemoTextOptions.SelectedItem.Text = "Append Bottom" Then
                        ls_MergedMemo = fp_MergeMemos(IIf(dt.Rows(li_i).Item("EmpMemo") Is DBNull.Value, "", dt.Rows(li_i).Item("EmpMemo")), " " & gf_CleanString(txtEmpMemo.Text.Trim))
                        dt.Rows(li_i).Item("EmpMemo") = gf_CleanString(ls_MergedMemo)

                    ElseIf MemoTextOptions.SelectedItem.Text = "Overwrite" Then
                        dt.Rows(li_i).Item("EmpMemo") = gf_CleanString(txtEmpMemo.Text.Trim)
                    Else
                        ls_MergedMemo = fp_MergeMemos(txtEmpMemo.Text.Trim & " ", IIf(dt.Rows(li_i).Item("EmpMemo") Is DBNull.Value, "", dt.Rows(li_i).Item("EmpMemo")))
                        dt.Rows(li_i).Item("EmpMemo") = gf_CleanString(ls_MergedMemo)
                    End If
                End If

                ' LastUpdated is set on every fetched row even when no field box is ticked, and
                ' each row is written to the event log.
                dt.Rows(li_i).Item("LastUpdated") = DateTime.UtcNow
                WriteToEventLogFile(Session("gs_UserID").Trim.ToUpper & "~" & "Employee" & "~" & "Modify" & "~" & dt.Rows(li_i).Item("EmployeeID"), "Employee Batch Update", "Update", dt.Rows(li_i).Item("EmployeeID"))
            Next
            ' Update writes only rows in the Modified state; because LastUpdated was set, every
            ' fetched row qualifies.
            daQueryData.UpdateCommand = bldr.GetUpdateCommand
            daQueryData.Update(dt)
            ' Records the current UTC time in the GENERAL/G_DTEMPLOYEE setting at the session's
            ' settings path; this is reached only after the Update succeeds.
            TimeLockRegLic.ff_WriteSettings("GENERAL", "G_DTEMPLOYEE", Now.ToUniversalTime, System.Web.HttpContext.Current.Session("gs_SettingPath"))
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(VendorBatchChange), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Changes applied successfully','MID'); </script>")
            If gridEmployee.Visible = True Then
                gridEmployee.Visible = False
            End If

        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Plain concatenation; callers supply the separating space.
    ''' </summary>
    Private Function fp_MergeMemos(ByVal pExistingString As String, ByVal pNewString As String) As String
        Return pExistingString & pNewString
    End Function

    ''''' <summary>
    ''''' To fill the custom labels
    ''''' </summary>
    ''''' <remarks></remarks>
    Private Sub fp_ApplyCustomLabels()
        ' The page title and option label use the custom vendor label held in Session.
        Page.Title = Session("VNDRCustonLabel") & " Batch Change"
        optEmps.Text = Session("VNDRCustonLabel") & "(s):"

        ' The Zip mask follows the same pattern as the phone mask: look it up, store it in
        ' Session, and fall back to the key filter if it cannot be applied.
        Session("Ven_Zip") = mdlWebUI.gf_chkMask("Vendor", "Zip")

        Dim blnIsExecuted As Boolean

        blnIsExecuted = mdlWebUI.gf_SetMaskAttributes(txtEmpZip, Session("Ven_Zip"))

        If blnIsExecuted = False Then
            txtEmpZip.Attributes.Add("onkeypress", "javascript:return checkPhoneFax(event)")
        End If

    End Sub

    ''''' <summary>
    ''''' To set max length for text boxes
    ''''' </summary>
    ''''' <remarks></remarks>
    Private Sub fp_SetMaxLength()
        ' These set the HTML maxlength, which caps what the browser lets the user type into each
        ' box.
        txtEmpState.MaxLength = 3
        txtEmpCity.MaxLength = 45
        txtEmpCountry.MaxLength = 35
        txtEmpTitle.MaxLength = 30
        txtContactName.MaxLength = 50
        txtContactRelationship.MaxLength = 22
        txtStanHrsWeekly.MaxLength = 8
        txtStanHrsDaily.MaxLength = 8
        txtCostRate.MaxLength = 16
        txtBillRate.MaxLength = 16
        txtEmpOHF.MaxLength = 16

    End Sub

    ''' <summary>
    ''' Writes security settings for one vendor through gf_setSecuritySettings. It either resets
    ''' modules 0 to 72 to defaults or copies each module row of the chosen template.
    ''' </summary>
    Private Sub fp_SecuritySave(ByVal pEmpID As String)
        Dim strSqlEmpSecurity As String = ""

        Dim lsSecurity As String = ""
        Dim lsSecurityArchive As String = ""
        Dim ds_EmpSec As DataTable

        Dim liModuleID As Integer
        Dim daSec As OleDb.OleDbDataAdapter

        Dim lsEmpTemplateSecurity As String
        Dim pos As Integer

        ' The "Default" name and an empty name both take the reset path.
        Select Case ddEmpSecurity.SelectedItem.Text
            Case "Default", ""
                ' remove sercurity settings on all modules
                For liModuleID = 0 To GI_TOTAL_SEC_MODULES
                    'gf_getDefaultSecuritySettings  removes security settings and only set $$ or H
                    lsSecurity = gf_getDefaultSecuritySettings(DoEncrypt(pEmpID), "H", liModuleID)
                    ' The default string for each module is built from the encrypted vendor ID;
                    ' lsSecurityArchive is passed as "" on both paths.
                    gf_setSecuritySettings(liModuleID, pEmpID, lsSecurity, lsSecurityArchive)
                Next
            Case Else
                Dim lsTemplateSec As String = ""
                ds_EmpSec = New DataTable
                daSec = Nothing
                Try
                    gp_cnGlobal(True)
                    ' Reads this vendor's current module-0 settings so the part before the first
                    ' "|" can be kept.
                    strSqlEmpSecurity = "SELECT Settings FROM SecurityTable WHERE ModuleID = 0 AND EmployeeID = '" & pEmpID.Trim.Replace("'", "''") & "'"
                    lsTemplateSec = gf_ExecuteQueryScalar(strSqlEmpSecurity, CType(Session("cnGlobal"), OleDb.OleDbConnection))

                    ' With an empty result, the prefix becomes DoEncrypt(pEmpID) followed by "|";
                    ' otherwise it is the existing text up to and including the first "|".
                    If lsTemplateSec.Trim = "" Then
                        lsTemplateSec = DoEncrypt(pEmpID) & "|"
                    Else
                        Dim ls_temp() As String
                        ls_temp = Split(lsTemplateSec, "|")
                        lsTemplateSec = ls_temp(0) & "|"
                    End If

                    strSqlEmpSecurity = "SELECT ModuleID, Settings From EmpSecurityTemplate Where SettingName='" & ddEmpSecurity.SelectedItem.Text.Trim.Replace("'", "''") & "';"
                    daSec = New OleDb.OleDbDataAdapter(strSqlEmpSecurity, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                    daSec.Fill(ds_EmpSec)

                    ' The loop counter walks template rows, not module IDs; the module ID comes
                    ' from column 0. Only modules present in the template are written, and others
                    ' stay unchanged.
                    For liModuleID = 0 To ds_EmpSec.Rows.Count - 1
                        ' Module 0 combines the vendor's prefix with the template's text after its
                        ' first "|". An existing "P|x" with template "T|y" gives "P|y".
                        If CShort(ds_EmpSec.Rows(liModuleID).Item(0)) = 0 Then
                            lsEmpTemplateSecurity = ds_EmpSec.Rows(liModuleID).Item(1) & ""
                            pos = lsEmpTemplateSecurity.IndexOf("|")
                            lsEmpTemplateSecurity = lsEmpTemplateSecurity.Substring(pos + 1)
                            lsSecurity = lsTemplateSec & lsEmpTemplateSecurity & ""
                        Else
                            lsSecurity = ds_EmpSec.Rows(liModuleID).Item(1) & ""
                        End If
                        gf_setSecuritySettings(ds_EmpSec.Rows(liModuleID).Item(0), pEmpID, lsSecurity, lsSecurityArchive)

                    Next
                Catch ex As Exception
                    gp_LogExceptionHandler(ex, False, "")
                Finally
                    daSec.Dispose()
                    daSec = Nothing
                    ds_EmpSec.Dispose()
                    ds_EmpSec = Nothing

                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Both radio states are set explicitly, so the pair stays exclusive even when Page_Load calls
    ''' this handler directly.
    ''' </summary>
    Protected Sub optEmps_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEmps.CheckedChanged
        txtVendorGroups.Enabled = False
        Image1.Enabled = True
        txtSelectEmp.Enabled = True
        imgListGroups.Visible = False
        txtSelectEmp.BackColor = Color.White
        optEmps.Checked = True
        optEmpGrp.Checked = False


    End Sub
    ''' <summary>
    ''' Switches to group mode by disabling the vendor selection box and enabling the group textbox
    ''' and its lookup icon.
    ''' </summary>
    Protected Sub optEmpGrp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optEmpGrp.CheckedChanged
        txtSelectEmp.Enabled = False
        Image1.Enabled = False
        txtVendorGroups.Enabled = True
        imgListGroups.Visible = True
        txtVendorGroups.BackColor = Color.White
        optEmpGrp.Checked = True
        optEmps.Checked = False

    End Sub

    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_ApplyBatchChange()
    End Sub
#End Region

    ''' <summary>
    ''' PreRender runs on every request, after the click handlers, so the client attributes are
    ''' present on each rendered page.
    ''' </summary>
    Private Sub EmployeeBatchChange_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        fp_ControlAttributes()
    End Sub

    Private Sub fp_GetBatchVendorIDs()
        Dim IDArray() As String
        ' The VIDs value is URL-decoded, its first character is dropped, and the rest is split on
        ' the character with code 254. For example, a leading character followed by "A", that
        ' separator, and "B" gives A and B, a count of 2.
        Dim ls_AllIDs As String = HttpUtility.UrlDecode(Request.QueryString("VIDs"))
        ls_AllIDs = ls_AllIDs.Remove(0, 1)
        Dim li_O, li_I As Integer
        IDArray = ls_AllIDs.Split(Chr(254))
        ' The count is the number of IDs received, even if some of them match no grid row.
        CountHiddenField.Value = IDArray.Length
        txtSelectEmp.Text = Convert.ToString(IDArray.Length) & " Selected"
        ' Nested loop over IDs and grid rows; each row whose ID cell equals an ID has its checkbox
        ' ticked.
        For li_O = 0 To IDArray.Length - 1
            For li_I = 0 To gridEmployee.Items.Count - 1
                If IDArray(li_O) = gridEmployee.Items(li_I).Cells(1).Text Then
                    CType(gridEmployee.Items(li_I).Cells(0).Controls(1), CheckBox).Checked = True
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Builds one display string per vendor group, joining the ID, name and inactive flag with " |.
    ''' ". The list is limited to groups with IsVendorGroup = -1 and is cached in Session for
    ''' autocomplete.
    ''' </summary>
    Private Sub fp_GetVendorGroups()
        Dim ldt_Group As DataTable
        Dim ls_Sql As String = String.Empty

        ' SQL Server joins with + and needs COALESCE so a NULL name does not void the string; the
        ' other provider joins with &.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ls_Sql = "SELECT  EGID + ' |. ' +coalesce(EGName,'') + ' |. ' + (CASE WHEN EmployeeGroup.IsInActive= '-1' THEN '-1' ELSE '0' END) AS ID, EGName AS NAME from EmployeeGroup where IsVendorGroup=-1;"
        Else
            ls_Sql = "SELECT  EGID & "" |. ""  & EGName& "" |. ""  & IsInActive AS ID, EGName AS NAME from EmployeeGroup where IsVendorGroup=-1;"
        End If

        Try
            ' On failure the error is logged and the Session key keeps any earlier value.
            ldt_Group = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), ls_Sql, 0, 100, Session("MaximumRecords"), False)
            Session("VendorGroupDataTable") = ldt_Group
        Catch ex As Exception
            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try

    End Sub

End Class
