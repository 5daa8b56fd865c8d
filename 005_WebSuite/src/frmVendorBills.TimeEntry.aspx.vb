#Region " Imports "
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Data.OleDb
#End Region

Partial Public Class frmVendorBills
    Inherits BasePage

#Region "fp_AddNew2TE"
    ''' <summary>
    ''' Saves the line item being edited on a vendor bill as a TimeEntry row with isSub = -1. When
    ''' any TimeEntry already exists for the bill, it builds a provider-specific UPDATE keyed on
    ''' Session("ls_GridGuid"). Otherwise it adds a row to a DataTable filled through an
    ''' OleDbDataAdapter, and the attached command builder generates the INSERT. Rates, taxes,
    ''' classification, income and expense accounts and class come from gp_GetCorrectRates and from
    ''' lookups on Project, then Activity. Any exception is logged and the save is abandoned.
    ''' </summary>
    Private Sub fp_AddNew2TE(Optional ByVal lb_IsEntryBilled As Boolean = False)
        Try
            Dim ldblCurrentCRate As Double
            Dim ldblCurrentBRate As Double
            Dim ldec_BTaxRate1, ldec_BTaxRate2, ldec_BTaxRate3 As Decimal
            Dim lb_ResetBTax As Boolean
            Dim ls_Sql As String
            Dim lbln_IsProjAutoApproveTE As String
            Dim lcmdCommandBuilder As OleDbCommandBuilder
            Dim ls_SelectCmd As String
            Dim lcmd_SelectCmd As OleDbDataAdapter
            Dim lrowGnRow As DataRow
            Dim ldt_AppFrom As DataTable
            Dim ls_OldActID, ls_AcctNo, ls_ClassID As String
            Dim ls_NewTEID, ls_VendorBillID, ls_ExistingTEID, ls_AutoApproveTime, ls_ExpenseAccountID, ls_IncomeAccountID As String
            Dim lstr_Class As String
            Dim li_Status As Short

            Dim li_AppStatus As Short

            ' When a grid row is selected and the caller says the entry is billed, the selection
            ' is cleared and btnAdd_Click takes over. This method therefore does not modify a
            ' billed entry.
            If gridVendorBillsItems.SelectedIndex <> -1 Then
                If lb_IsEntryBilled = True Then
                    gridVendorBillsItems.SelectedIndex = -1
                    btnAdd_Click(Nothing, Nothing)
                    Exit Sub
                End If
            End If

            ' This permission check runs before the insert/update split, so it also blocks new
            ' entries. Saving goes on only when giVB_AllowUpdate is true or the session is in
            ' NewMode.
            If Session("giVB_AllowUpdate") = False AndAlso Not (Session("NewMode") = True) Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have  permission to Update Record, Please contact your System Administrator.'); </script>")
                HideControls("Hide Edit Panel")
                Exit Sub
            End If

            ls_Sql = ""
            lb_ResetBTax = False
            ls_OldActID = ""
            lstr_Class = ""
            ls_SelectCmd = String.Empty
            ls_ExistingTEID = ""
            ls_IncomeAccountID = ""
            ls_ExpenseAccountID = ""
            ls_AcctNo = ""
            ls_ClassID = String.Empty

            ' Both keys are read before the session values are rewrapped below. The update WHERE
            ' clause later uses the rewrapped Session("ls_GridGuid"), not ls_NewTEID.
            ls_VendorBillID = mdlGProc.gf_IsGuidMalformed(Session("ls_GridVBGuid"))
            ls_NewTEID = mdlGProc.gf_IsGuidMalformed(Session("ls_GridGuid"))

            ' The session keys are rewrapped only when the bill key is non-empty. For JET, a bill
            ' key k becomes " {k} " and the entry key becomes "{key}". For other providers they
            ' become "'k' " and "'{key}' ".
            If UCase(Session("gs_DataProvider")) = "JET" Then
                If Not Session("ls_GridVBGuid") Is Nothing Then
                    If Session("ls_GridVBGuid") <> "" Then
                        Session("ls_GridVBGuid") = " {" & (Session("ls_GridVBGuid").ToString()) & "} "
                        If Not Session("ls_GridGuid") Is Nothing Then
                            Session("ls_GridGuid") = "{" & (Session("ls_GridGuid").ToString()) & "}"
                        End If
                    End If
                End If
            Else
                If Not Session("ls_GridVBGuid") Is Nothing Then
                    If Session("ls_GridVBGuid") <> "" Then
                        Session("ls_GridVBGuid") = "'" & (Session("ls_GridVBGuid").ToString()) & "' "
                        If Not Session("ls_GridGuid") Is Nothing Then
                            Session("ls_GridGuid") = "'{" & (Session("ls_GridGuid").ToString()) & "}' "
                        End If
                    End If
                End If
            End If

            ' The result is kept as text. The update path skips approval changes only for "-1".
            ' The insert path treats any value other than "0", including an empty result, as
            ' auto-approve. This lookup runs before the " |. " suffix is trimmed from txtProj.
            ls_Sql = "SELECT AutoApproveTE FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';"
            lbln_IsProjAutoApproveTE = mdlGDataAccess.gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"))
            ' Boxes may show "ID|.description", and the text is cut at the first "|.". For
            ' example, "ACT1|.Design" becomes "ACT1". IndexOf > 0 leaves the text alone when the
            ' separator is absent or at position 0. The project box uses " |. " with spaces.
            If txtActivity.Text.Length > 0 And txtActivity.Text.IndexOf("|.") > 0 Then
                txtActivity.Text = txtActivity.Text.Substring(0, txtActivity.Text.IndexOf("|."))
            End If
            If txtProj.Text.Length > 0 And txtProj.Text.IndexOf(" |. ") > 0 Then
                txtProj.Text = txtProj.Text.Substring(0, txtProj.Text.IndexOf(" |. "))
            End If
            ls_VBdate = txtDate.Text.Trim()
            ' Only the provider value "SQL" gets the quoted '{key}' form. Every other provider
            ' gets the {guid {key}} literal.
            If ls_VendorBillID <> "" Then
                ls_Sql = "SELECT TEID from TimeEntry WHERE VendorBillID="
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_Sql = ls_Sql & "'{" & ls_VendorBillID & "}';"
                Else
                    ls_Sql = ls_Sql & "{guid {" & ls_VendorBillID & "}};"
                End If

                ls_ExistingTEID = mdlGDataAccess.gf_ExecuteQueryScalar(ls_Sql, Session("cnGlobal"))
                ' With an existing entry, all entries of the bill are loaded. Otherwise 1=2
                ' returns no rows but still gives the table schema. NewRow needs that schema, and
                ' the command builder uses it to generate the INSERT.
                If ls_ExistingTEID.Trim() <> "" Then
                    ls_Sql = "SELECT * FROM TimeEntry WHERE VendorBillID="
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_Sql = ls_Sql & "'{" & ls_VendorBillID & "}';"
                    Else
                        ls_Sql = ls_Sql & "{guid {" & ls_VendorBillID & "}};"
                    End If
                Else
                    ls_Sql = "SELECT * FROM TimeEntry WHERE 1=2;"
                End If
            Else
                ls_Sql = "SELECT * FROM TimeEntry WHERE 1 = 2 ;"

            End If

            ' The command builder is tied to the adapter. Update at the end of the insert path
            ' then turns added rows into INSERT statements derived from this SELECT.
            lcmd_SelectCmd = New OleDbDataAdapter(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))
            ldt_AppFrom = New DataTable
            lcmdCommandBuilder = New OleDbCommandBuilder(lcmd_SelectCmd)

            lcmd_SelectCmd.Fill(ldt_AppFrom)
            ' The branch is chosen by whether the bill has any TimeEntry. It does not depend on
            ' whether a grid row is selected. The update itself targets the selected row's TEID
            ' from the session.
            If ls_ExistingTEID.Trim() <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' Only the update path wraps the date as a literal here. The insert path
                    ' passes CDate of the raw box text straight into the row.
                    ls_VBdate = " #" & mdlGProc.MakeUSDATE(CDate(ls_VBdate), False) & "# "
                Else
                    ls_VBdate = "'" & mdlGProc.MakeUSDATE(CDate(ls_VBdate), False) & "'"
                End If
                ' The JET and non-JET statements differ in places. JET writes only Other1-3, and
                ' it falls back to activity tax rates when all three rates are -9999. The other
                ' branch writes Other1-6 and always writes the three tax columns. They also quote
                ' the WHERE key differently.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_Sql = "UPDATE TimeEntry SET "
                    ls_Sql = ls_Sql & "EmployeeID = '" & txtVendorID.Text.Replace("'", "''") & "', "
                    ls_Sql = ls_Sql & "TEDescription = '" & mdlGProc.gf_CleanString(TxtDescription.Text) & "', "
                    ls_Sql = ls_Sql & "ActivityID = '" & mdlGProc.gf_CleanString(txtActivity.Text) & "', "
                    'TE cost rate update 
                    If txtrate.Text.Trim() <> "" AndAlso Not CDbl(txtrate.Text) = 0 AndAlso Not txtrate.Text = "Infinity" Then
                        If IsNumeric(CDec(txtrate.Text)) Then
                            ls_Sql = ls_Sql & "TECostRate = " & mdlGProc.gf_ConvertNumToUSDecimal(txtrate.Text) & ", "
                        End If
                    ElseIf txtrate.Text.Trim() = "" OrElse CDbl(txtrate.Text) = 0 Then
                        ls_Sql = ls_Sql & "TECostRate = 0 , "
                    End If

                    ' This step requires a selected grid row whose ItemID cell contains "|.".
                    ' Otherwise SelectedItem or Substring throws into the Catch. The trimmed
                    ' prefix is the previous activity ID, which the later checks compare with the
                    ' activity box.
                    ls_OldActID = gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim().Substring(0, gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim().IndexOf("|.")).Trim()
                    ' Booleans are stored as -1 and 0. In the same way, CInt(True) below yields -1
                    ' for TEXtraWork.
                    ls_Sql += "TEBill = " & IIf(chkBillable.Checked = True, -1, 0) & ", "
                    ls_Sql = ls_Sql & "aHours = '" & mdlGProc.gf_ConvertNumToUSDecimal(mdlGProc.gf_CleanString(txtUnits.Text)) & "', "
                    ls_Sql = ls_Sql & "TEDate = " & ls_VBdate & ", "

                    ls_Sql = ls_Sql & "isSub ='-1',"
                    ls_Sql = ls_Sql & "TEXtraWork ='" & CInt(chkXtra.Checked = True) & "',"

                    ls_Sql = ls_Sql & "VendorBillID = " & mdlGProc.gf_GetBackendCompatibleGuidString(Me.ViewState("VendorBillGuidID")) & ","
                    ls_Sql = ls_Sql & "ProjectID = '" & txtProj.Text.Replace("'", "''") & "', "
                    ls_Sql = ls_Sql & "ProjectName = '" & (mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ProjectName FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal")) & "").Replace("'", "''") & "', "
                    ' If the project auto-approves ("-1"), the approval columns are not touched.
                    ' Otherwise they are reset only when the row's status cell is blank (rendered
                    ' as &nbsp;) or "0". For example, a cell of "&nbsp;" writes ApprovalStatus
                    ' '0', ApprovedBy = the project's EmployeeID and TEPosted 0. Other statuses
                    ' are kept.
                    li_AppStatus = mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")
                    If lbln_IsProjAutoApproveTE.Trim() = "-1" Then
                    ElseIf gridVendorBillsItems.SelectedItem.Cells(li_AppStatus).Text.Trim().Replace("&nbsp;", "") = "" OrElse _
               gridVendorBillsItems.SelectedItem.Cells(li_AppStatus).Text.Trim() = "0" Then
                        ls_Sql += "ApprovalStatus = '" & IIf(gridVendorBillsItems.SelectedItem.Cells(li_AppStatus).Text.Trim().Replace("&nbsp;", "") = "", 0, gridVendorBillsItems.SelectedItem.Cells(li_AppStatus).Text.Trim()) & "', "
                        ls_Sql = ls_Sql & "ApprovedBy = '" & mdlGDataAccess.gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal")) & "', "
                        ls_Sql = ls_Sql & "TEPosted = 0 , "
                    End If

                    If txtNewMemo.Text.Trim <> "" Then
                        ls_Sql = ls_Sql & "TEMemo = '" & txtNewMemo.Text.Replace("'", "''") & "', "
                        ls_Sql = ls_Sql & "TEMemoExists ='-1',"
                    Else
                        ls_Sql = ls_Sql & "TEMemo = '', "
                        ls_Sql = ls_Sql & "TEMemoExists ='0',"
                    End If

                    ' The rate lookup fills, by reference, the bill rate, class and three tax
                    ' rates used below. It runs once per path, after the earlier fields are in
                    ' place.
                    gp_GetCorrectRates(txtVendorID.Text.Trim(), mdlGProc.gf_CleanString(txtActivity.Text.Trim()), txtProj.Text.Trim(), False, ldblCurrentBRate, ldblCurrentCRate, ls_AcctNo, lstr_Class, "", "", 0, ldec_BTaxRate1, ldec_BTaxRate2, ldec_BTaxRate3)
                    If Not ldt_AppFrom Is Nothing Then
                        If ldt_AppFrom.Rows.Count > 0 Then
                            ' Only Rows(0) of the bill's entries is checked, and that row is not
                            ' filtered by TEID. The bill rate is replaced only when that row's
                            ' TEBillRate is null or "0".
                            If ldt_AppFrom.Rows(0).Item("TEBillRate") Is DBNull.Value OrElse ldt_AppFrom.Rows(0).Item("TEBillRate") & "" = "0" Then
                                ls_Sql = ls_Sql & "TEBillRate = " & mdlGProc.gf_ConvertNumToUSDecimal(ldblCurrentBRate) & ", "
                            End If
                        End If
                    End If
                    ' A tax-exempt project zeroes the taxes only when the project differs from the
                    ' one in the grid row. Otherwise the tax columns are left unchanged.
                    If ff_IsProjectTaxExempted(txtProj.Text) Then
                        If gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> txtProj.Text.Trim Then
                            ls_Sql = ls_Sql & "TETax1 = 0, "
                            ls_Sql = ls_Sql & "TETax2 = 0, "
                            ls_Sql = ls_Sql & "TETax3 = 0, "
                        End If
                    Else
                        ' A rate of -9999 is written as 0 as long as at least one rate differs
                        ' from it. For example, rates 5, -9999, -9999 give 5, 0, 0. When all three
                        ' are -9999 and the activity changed, each tax comes from the activity's
                        ' Tax rate.
                        If ldec_BTaxRate1 <> -9999 OrElse ldec_BTaxRate2 <> -9999 OrElse ldec_BTaxRate3 <> -9999 Then
                            ls_Sql = ls_Sql & "TETax1 = " & If(ldec_BTaxRate1 = -9999, 0D, ldec_BTaxRate1) & ", "
                            ls_Sql = ls_Sql & "TETax2 = " & If(ldec_BTaxRate2 = -9999, 0D, ldec_BTaxRate2) & ", "
                            ls_Sql = ls_Sql & "TETax3 = " & If(ldec_BTaxRate3 = -9999, 0D, ldec_BTaxRate3) & ", "

                        Else
                            If ls_OldActID <> txtActivity.Text.Trim Then
                                'Tax we always default since activity could have changed and the current activity prevails in that case
                                ls_Sql = ls_Sql & "TETax1 = " & fp_getELMarkup("Tax1_Rate", "Activity", "ActivityID", txtActivity.Text) & ", "
                                ls_Sql = ls_Sql & "TETax2 = " & fp_getELMarkup("Tax2_Rate", "Activity", "ActivityID", txtActivity.Text) & ", "
                                ls_Sql = ls_Sql & "TETax3 = " & fp_getELMarkup("Tax3_Rate", "Activity", "ActivityID", txtActivity.Text) & ", "
                            End If
                        End If

                    End If
                    ' The Other fields are refreshed from the Activity table only when the
                    ' activity changed. Otherwise the stored values are kept.
                    If ls_OldActID <> txtActivity.Text.Trim Then
                        ls_Sql = ls_Sql & "Other1 = '" & fp_getELMarkup("Other1", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other2 = '" & fp_getELMarkup("Other2", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other3 = '" & fp_getELMarkup("Other3", "Activity", "ActivityID", txtActivity.Text) & "', "
                    End If

                    ' Classification is recomputed only when the project or activity changed. The
                    ' order of preference is the typed classification, then the class from
                    ' gp_GetCorrectRates, then gf_GetClassification.
                    If (gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> txtProj.Text.Trim) Or (ls_OldActID <> txtActivity.Text.Trim) Then
                        If txtClassification.Text.Trim = "" Then
                            If lstr_Class = "" Then
                                ls_Sql = ls_Sql & "Classification = '" & mdlTimeExpense.gf_GetClassification("", txtProj.Text, txtVendorID.Text) & "', "
                            Else
                                ls_Sql = ls_Sql & "Classification = '" & lstr_Class & "', "
                            End If
                        Else
                            ls_Sql = ls_Sql & "Classification = '" & txtClassification.Text.Replace("'", "''") & "', "
                        End If
                    End If

                    ' Accounts are reassigned only when the activity changed. Each account is
                    ' taken from the project first, then from the activity, and written as NULL
                    ' when both lookups are empty.
                    If ls_OldActID <> txtActivity.Text.Trim Then
                        'Income account logic; first tries the project. If if fails then the current activity
                        ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID = '" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))

                        'expense account logic is the same as income
                        ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM PROJECT WHERE ProjectID = '" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))
                        'IncomeAccountID
                        If ls_IncomeAccountID <> "" Then
                            ls_Sql = ls_Sql & " IncomeAccountID = '" & ls_IncomeAccountID & "',"
                        Else
                            ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_IncomeAccountID <> "" Then
                                ls_Sql = ls_Sql & " IncomeAccountID = '" & ls_IncomeAccountID & "',"
                            Else
                                ls_Sql = ls_Sql & " IncomeAccountID=NULL,"
                            End If
                        End If

                        'ExpenseAccountID
                        If ls_ExpenseAccountID <> "" Then
                            ls_Sql = ls_Sql & " ExpenseAccountID = '" & ls_ExpenseAccountID & "',"
                        Else
                            ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_ExpenseAccountID <> "" Then
                                ls_Sql = ls_Sql & " ExpenseAccountID = '" & ls_ExpenseAccountID & "',"
                            Else
                                ls_Sql = ls_Sql & " ExpenseAccountID=NULL,"
                            End If
                        End If
                    End If
                    'classId
                    If ddClassList.SelectedValue = "" Then
                        ' ClassID is always rewritten. The dropdown value is used first. Failing
                        ' that, it is the project's ClassID, then the activity's, else NULL.
                        ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & txtProj.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                        If ls_ClassID <> "" Then
                            If UCase(Session("gs_DataProvider")) = "JET" Then
                                ls_Sql = ls_Sql & " ClassID = {guid {" & ls_ClassID & "}},"
                            Else
                                ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID & "',"
                            End If
                        Else
                            ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_ClassID <> "" Then
                                If UCase(Session("gs_DataProvider")) = "JET" Then
                                    ls_Sql = ls_Sql & " ClassID = {guid {" & ls_ClassID & "}},"
                                Else
                                    ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID & "',"
                                End If
                            Else
                                ls_Sql = ls_Sql & " ClassID=NULL,"
                            End If
                        End If
                    Else
                        ls_ClassID = ddClassList.SelectedValue
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            ' Guid.Parse throws if the dropdown value is not a GUID. The update is
                            ' then abandoned.
                            ls_Sql = ls_Sql & " ClassID = {guid {" & Guid.Parse(ls_ClassID).ToString() & "}},"
                        Else
                            ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID.Replace("'", "''") & "',"
                        End If
                    End If

                    ' Every earlier fragment ends with a comma, so LastUpdated, which has none,
                    ' must stay the last SET item before the WHERE clause.
                    ls_Sql = ls_Sql & "LastUpdated = '" & mdlGProc.MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
                    ' For JET, Session("ls_GridGuid") was rewrapped as "{key}", so the quotes
                    ' added here give '{key}'.
                    ls_Sql = ls_Sql & " WHERE TEID ='" & Session("ls_GridGuid").ToString() & "';"
                Else
                    ' This is the non-JET statement. Its field order and fallbacks differ slightly
                    ' from the JET branch above.
                    ls_Sql = "UPDATE TimeEntry SET "
                    ls_Sql = ls_Sql & "EmployeeID = '" & txtVendorID.Text.Replace("'", "''") & "', "
                    ls_Sql = ls_Sql & "TEDescription = '" & mdlGProc.gf_CleanString(TxtDescription.Text) & "', "
                    ls_Sql = ls_Sql & "ActivityID = '" & mdlGProc.gf_CleanString(txtActivity.Text) & "', "
                    'TE cost rate update 
                    If txtrate.Text.Trim() <> "" AndAlso Not CDbl(txtrate.Text) = 0 AndAlso Not txtrate.Text = "Infinity" Then
                        If IsNumeric(CDec(txtrate.Text)) Then
                            ls_Sql = ls_Sql & "TECostRate = " & mdlGProc.gf_ConvertNumToUSDecimal(txtrate.Text) & ", "
                        End If
                    ElseIf txtrate.Text.Trim() = "" OrElse CDbl(txtrate.Text) = 0 Then
                        ls_Sql = ls_Sql & "TECostRate = 0 , "
                    End If

                    ls_OldActID = gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim().Substring(0, gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim().IndexOf("|.")).Trim()
                    ls_Sql += "TEBill = " & IIf(chkBillable.Checked = True, -1, 0) & ", "
                    ls_Sql = ls_Sql & "aHours = '" & mdlGProc.gf_ConvertNumToUSDecimal(mdlGProc.gf_CleanString(txtUnits.Text.Trim())) & "', "
                    ls_Sql = ls_Sql & "TEDate = " & ls_VBdate & ", "
                    ls_Sql = ls_Sql & "TEXtraWork ='" & CInt(chkXtra.Checked = True) & "',"
                    ls_Sql = ls_Sql & "isSub ='-1',"

                    ls_Sql = ls_Sql & "VendorBillID = " & mdlGProc.gf_GetBackendCompatibleGuidString(Me.ViewState("VendorBillGuidID")) & ", "
                    ls_Sql = ls_Sql & "ProjectID = '" & txtProj.Text.Replace("'", "''") & "', "
                    ls_Sql = ls_Sql & "ProjectName = '" & (mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ProjectName FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal")) & "").Replace("'", "''") & "', "
                    li_Status = mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")
                    If lbln_IsProjAutoApproveTE.Trim() = "-1" Then
                    ElseIf gridVendorBillsItems.SelectedItem.Cells(li_Status).Text.Trim().Replace("&nbsp;", "") = "" OrElse _
               gridVendorBillsItems.SelectedItem.Cells(li_Status).Text.Trim() = "0" Then
                        ls_Sql += "ApprovalStatus = '" & IIf(gridVendorBillsItems.SelectedItem.Cells(li_Status).Text.Trim().Replace("&nbsp;", "") = "", 0, gridVendorBillsItems.SelectedItem.Cells(li_Status).Text.Trim()) & "' , "
                        ls_Sql = ls_Sql & "ApprovedBy = '" & mdlGDataAccess.gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal")) & "', "
                        ls_Sql = ls_Sql & "TEPosted = 0 , "
                    End If

                    If txtNewMemo.Text.Trim <> "" Then
                        ls_Sql = ls_Sql & "TEMemo = '" & mdlGProc.gf_CleanString(txtNewMemo.Text) & "', "
                        ls_Sql = ls_Sql & "TEMemoExists ='-1',"
                    Else
                        ls_Sql = ls_Sql & "TEMemo = '', "
                        ls_Sql = ls_Sql & "TEMemoExists ='0',"
                    End If

                    gp_GetCorrectRates(txtVendorID.Text.Trim(), mdlGProc.gf_CleanString(txtActivity.Text.Trim()), txtProj.Text.Trim(), False, ldblCurrentBRate, ldblCurrentCRate, ls_AcctNo, lstr_Class, "", "", 0, ldec_BTaxRate1, ldec_BTaxRate2, ldec_BTaxRate3)

                    If Not ldt_AppFrom Is Nothing Then
                        If ldt_AppFrom.Rows.Count > 0 Then
                            If ldt_AppFrom.Rows(0).Item("TEBillRate") Is DBNull.Value OrElse ldt_AppFrom.Rows(0).Item("TEBillRate") & "" = "0" Then
                                ls_Sql = ls_Sql & "TEBillRate = " & mdlGProc.gf_ConvertNumToUSDecimal(ldblCurrentBRate) & ", "
                            End If
                        End If
                    End If
                    If ff_IsProjectTaxExempted(txtProj.Text) Then
                        If gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> txtProj.Text.Trim Then
                            ls_Sql = ls_Sql & "TETax1 = 0, "
                            ls_Sql = ls_Sql & "TETax2 = 0, "
                            ls_Sql = ls_Sql & "TETax3 = 0, "

                        End If
                    Else
                        ' Unlike JET, there is no activity fallback here. When all three rates are
                        ' -9999, the taxes are written as 0, 0, 0.
                        ls_Sql = ls_Sql & "TETax1 = " & If(ldec_BTaxRate1 = -9999, 0D, ldec_BTaxRate1) & ", "
                        ls_Sql = ls_Sql & "TETax2 = " & If(ldec_BTaxRate2 = -9999, 0D, ldec_BTaxRate2) & ", "
                        ls_Sql = ls_Sql & "TETax3 = " & If(ldec_BTaxRate3 = -9999, 0D, ldec_BTaxRate3) & ", "

                    End If
                    If ls_OldActID <> txtActivity.Text.Trim Then
                        ls_Sql = ls_Sql & "Other1 = '" & fp_getELMarkup("Other1", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other2 = '" & fp_getELMarkup("Other2", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other3 = '" & fp_getELMarkup("Other3", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ' This branch also refreshes Other4-6 when the activity changed.
                        ls_Sql = ls_Sql & "Other4 = '" & fp_getELMarkup("Other4", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other5 = '" & fp_getELMarkup("Other5", "Activity", "ActivityID", txtActivity.Text) & "', "
                        ls_Sql = ls_Sql & "Other6 = '" & fp_getELMarkup("Other6", "Activity", "ActivityID", txtActivity.Text) & "', "

                    End If

                    If (gridVendorBillsItems.SelectedItem.Cells(mdlWebUI.gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> txtProj.Text.Trim) Or (ls_OldActID <> txtActivity.Text.Trim) Then
                        If txtClassification.Text.Trim = "" Then
                            If lstr_Class = "" Then
                                ls_Sql = ls_Sql & "Classification = '" & mdlTimeExpense.gf_GetClassification("", txtProj.Text, txtVendorID.Text) & "', "
                            Else
                                ls_Sql = ls_Sql & "Classification = '" & lstr_Class & "', "
                            End If
                        Else
                            ls_Sql = ls_Sql & "Classification = '" & txtClassification.Text.Replace("'", "''") & "', "
                        End If
                    End If

                    If ls_OldActID <> txtActivity.Text.Trim Then
                        'Income account logic; first tries the project. If if fails then the current activity
                        ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID = '" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))

                        'expense account logic is the same as income
                        ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM PROJECT WHERE ProjectID = '" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))
                        'IncomeAccountID
                        If ls_IncomeAccountID <> "" Then
                            ls_Sql = ls_Sql & " IncomeAccountID = '" & ls_IncomeAccountID & "',"
                        Else
                            ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_IncomeAccountID <> "" Then
                                ls_Sql = ls_Sql & " IncomeAccountID = '" & ls_IncomeAccountID & "',"
                            Else
                                ls_Sql = ls_Sql & " IncomeAccountID=NULL,"
                            End If
                        End If

                        'ExpenseAccountID
                        If ls_ExpenseAccountID <> "" Then
                            ls_Sql = ls_Sql & " ExpenseAccountID = '" & ls_ExpenseAccountID & "',"
                        Else
                            ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_ExpenseAccountID <> "" Then
                                ls_Sql = ls_Sql & " ExpenseAccountID = '" & ls_ExpenseAccountID & "',"
                            Else
                                ls_Sql = ls_Sql & " ExpenseAccountID=NULL,"
                            End If
                        End If
                    End If
                    'classId
                    If ddClassList.SelectedValue = "" Then
                        ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & txtProj.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                        If ls_ClassID <> "" Then
                            If UCase(Session("gs_DataProvider")) = "JET" Then
                                ls_Sql = ls_Sql & " ClassID = {guid {" & ls_ClassID & "}},"
                            Else
                                ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID & "',"
                            End If
                        Else
                            ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                            If ls_ClassID <> "" Then
                                If UCase(Session("gs_DataProvider")) = "JET" Then
                                    ls_Sql = ls_Sql & " ClassID = {guid {" & ls_ClassID & "}},"
                                Else
                                    ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID & "',"
                                End If
                            Else
                                ls_Sql = ls_Sql & " ClassID=NULL,"
                            End If
                        End If
                    Else
                        ls_ClassID = ddClassList.SelectedValue
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            ls_Sql = ls_Sql & " ClassID = {guid {" & Guid.Parse(ls_ClassID).ToString() & "}},"
                        Else
                            ls_Sql = ls_Sql & " ClassID = '" & ls_ClassID.Replace("'", "''") & "',"
                        End If
                    End If

                    ls_Sql = ls_Sql & "LastUpdated = '" & mdlGProc.MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now()), True) & "'"
                    ' The session key already reads "'{key}' " from the rewrap at the start, so no
                    ' quotes are added here.
                    ls_Sql = ls_Sql & " WHERE TEID =" & Session("ls_GridGuid").ToString() & ";"
                End If

                ' The whole UPDATE runs as one statement. This path neither refreshes the
                ' previous-bill grid nor hides the edit panel, unlike the insert path.
                mdlGDataAccess.gf_ExecuteQuery(Session("cnGlobal"), ls_Sql)
            Else
                ' The new row takes its columns from the empty schema loaded by the 1=2 query.
                lrowGnRow = ldt_AppFrom.NewRow()
                lrowGnRow.Item("TEID") = System.Guid.NewGuid()
                lrowGnRow.Item("EmployeeID") = txtVendorID.Text
                If txtActivity.Text.Length > 0 And txtActivity.Text.IndexOf("|.") > 0 Then
                    txtActivity.Text = txtActivity.Text.Substring(0, txtActivity.Text.IndexOf("|."))
                End If
                lrowGnRow.Item("ActivityID") = txtActivity.Text
                lrowGnRow.Item("TEDescription") = TxtDescription.Text.Trim()
                ' TEBillRate is set from the typed rate, but the rate from gp_GetCorrectRates
                ' overwrites it further down. TECostRate keeps the typed text.
                lrowGnRow.Item("TEBillRate") = txtrate.Text.Trim()
                lrowGnRow.Item("TECostRate") = txtrate.Text.Trim()

                gp_GetCorrectRates(txtVendorID.Text.Trim(), mdlGProc.gf_CleanString(txtActivity.Text.Trim()), txtProj.Text.Trim(), False, ldblCurrentBRate, ldblCurrentCRate, ls_AcctNo, lstr_Class, "", "", 0, ldec_BTaxRate1, ldec_BTaxRate2, ldec_BTaxRate3)
                ' An exempt project always gets zero taxes on insert. Otherwise the same -9999
                ' rule applies as in the JET update, with the activity's Tax rates used when all
                ' three are -9999.
                If ff_IsProjectTaxExempted(txtProj.Text) Then
                    lrowGnRow.Item("TETax1") = 0
                    lrowGnRow.Item("TETax2") = 0
                    lrowGnRow.Item("TETax3") = 0
                Else
                    If ldec_BTaxRate1 <> -9999 OrElse ldec_BTaxRate2 <> -9999 OrElse ldec_BTaxRate3 <> -9999 Then
                        lrowGnRow.Item("TETax1") = If(ldec_BTaxRate1 = -9999, 0D, ldec_BTaxRate1)
                        lrowGnRow.Item("TETax2") = If(ldec_BTaxRate2 = -9999, 0D, ldec_BTaxRate2)
                        lrowGnRow.Item("TETax3") = If(ldec_BTaxRate3 = -9999, 0D, ldec_BTaxRate3)
                    Else
                        lrowGnRow.Item("TETax1") = fp_getELMarkup("Tax1_Rate", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                        lrowGnRow.Item("TETax2") = fp_getELMarkup("Tax2_Rate", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                        lrowGnRow.Item("TETax3") = fp_getELMarkup("Tax3_Rate", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                    End If

                End If

                lrowGnRow.Item("TEBillRate") = ldblCurrentBRate
                lrowGnRow.Item("TEBill") = IIf(chkBillable.Checked = True, -1, 0)

                lrowGnRow.Item("Other1") = fp_getELMarkup("Other1", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                lrowGnRow.Item("Other2") = fp_getELMarkup("Other2", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                lrowGnRow.Item("Other3") = fp_getELMarkup("Other3", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                lrowGnRow.Item("Other4") = fp_getELMarkup("Other4", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                lrowGnRow.Item("Other5") = fp_getELMarkup("Other5", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))
                lrowGnRow.Item("Other6") = fp_getELMarkup("Other6", "Activity", "ActivityID", lrowGnRow.Item("ActivityID"))

                ' CDate of the raw date box throws on invalid text, and then no row is added.
                lrowGnRow.Item("TEDate") = CDate(ls_VBdate)

                ' The typed units go into both aHours and TEHours.
                lrowGnRow.Item("aHours") = txtUnits.Text.Trim()
                lrowGnRow.Item("TEHours") = txtUnits.Text.Trim()
                lrowGnRow.Item("isSub") = -1

                ' The insert uses the string-form ViewState bill key, whereas the update path uses
                ' gf_GetBackendCompatibleGuidString.
                lrowGnRow.Item("VendorBillID") = Me.ViewState("VendorBillGuidID_AsString")
                lrowGnRow.Item("ProjectID") = txtProj.Text.Trim()
                lrowGnRow.Item("ProjectName") = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ProjectName FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))
                lrowGnRow.Item("LastUpdated") = DateTime.UtcNow
                lrowGnRow.Item("TEXtraWork") = CInt(chkXtra.Checked = True)
                lrowGnRow.Item("WUD") = 1

                lrowGnRow.Item("TEBillStatus") = "N"
                ' Approval order starts with the vendor's AutoApproveTime, looked up only for an
                ' active sub employee. A value that is non-empty and not "0" approves the entry
                ' (status 2, current user, posted -1). Failing that, a project value other than
                ' "0" approves it the same way. Otherwise the status is 0, ApprovedBy is the
                ' project's EmployeeID, and the entry is not posted.
                ls_AutoApproveTime = mdlGDataAccess.gf_ExecuteQueryScalar("select AutoApproveTime from employee WHERE employeeID='" & txtVendorID.Text.Replace("'", "''") & "' and Employee.IsSub=-1 AND Employee.Status='Active';", Session("cnGlobal"))
                If ls_AutoApproveTime <> "" AndAlso Not ls_AutoApproveTime = "0" Then
                    lrowGnRow.Item("ApprovalStatus") = 2
                    lrowGnRow.Item("ApprovedBy") = Session("gs_UserID")
                    lrowGnRow.Item("TEPosted") = -1
                ElseIf Not lbln_IsProjAutoApproveTE = "0" Then
                    lrowGnRow.Item("ApprovalStatus") = 2
                    lrowGnRow.Item("ApprovedBy") = Session("gs_UserID")
                    lrowGnRow.Item("TEPosted") = -1
                Else
                    'Get the employeeid assigned to the project
                    lrowGnRow.Item("ApprovalStatus") = 0
                    lrowGnRow.Item("ApprovedBy") = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", Session("cnGlobal"))
                    lrowGnRow.Item("TEPosted") = 0
                End If

                ' TEMemo is left unset when the memo is blank. Only the TEMemoExists flag records
                ' the absence.
                If txtNewMemo.Text.Trim <> "" Then
                    lrowGnRow.Item("TEMemo") = txtNewMemo.Text
                    lrowGnRow.Item("TEMemoExists") = -1
                Else
                    lrowGnRow.Item("TEMemoExists") = 0
                End If

                lrowGnRow.Item("TEOT") = 0
                lrowGnRow.Item("TEFlag1") = 0
                lrowGnRow.Item("TEFlag2") = 0
                lrowGnRow.Item("TEFlag3") = 0
                lrowGnRow.Item("TECompTime") = 0

                ' The settings default to "-1" for invoices and "0" for the journal. CBool turns
                ' "-1" into True, so memos show on invoices unless the setting says otherwise.
                If CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False)) = True Then
                    lrowGnRow.Item("ShowMemoOnInvoice") = -1
                Else
                    lrowGnRow.Item("ShowMemoOnInvoice") = 0
                End If

                If CBool(mdlGProc.gf_GetSettings(Session("cnGlobal"), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False)) = True Then
                    lrowGnRow.Item("ShowMemoOnJournal") = -1
                Else
                    lrowGnRow.Item("ShowMemoOnJournal") = 0
                End If

                ' The insert always assigns a classification, using the same order as the update:
                ' typed text, then the class from gp_GetCorrectRates, then gf_GetClassification.
                If txtClassification.Text = "" Then
                    If lstr_Class = "" Then
                        lrowGnRow.Item("Classification") = mdlTimeExpense.gf_GetClassification("", lrowGnRow.Item("ProjectID") & "", txtVendorID.Text)
                    Else
                        lrowGnRow.Item("Classification") = lstr_Class
                    End If
                Else
                    lrowGnRow.Item("Classification") = txtClassification.Text
                End If

                'Income account logic; first tries the project. If if fails then the current activity
                ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Project WHERE ProjectID = '" & txtProj.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                ' Each account is taken from the project first, then from the activity, and stored
                ' as DBNull when both lookups return empty text.
                If ls_IncomeAccountID <> "" Then
                    lrowGnRow.Item("IncomeAccountID") = ls_IncomeAccountID
                Else
                    ls_IncomeAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                    If ls_IncomeAccountID <> "" Then
                        lrowGnRow.Item("IncomeAccountID") = ls_IncomeAccountID
                    Else
                        lrowGnRow.Item("IncomeAccountID") = DBNull.Value
                    End If
                End If
                'expense account logic is the same as income
                ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Project WHERE ProjectID = '" & txtProj.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                If ls_ExpenseAccountID <> "" Then
                    lrowGnRow.Item("ExpenseAccountID") = ls_ExpenseAccountID
                Else
                    ls_ExpenseAccountID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                    If ls_ExpenseAccountID <> "" Then
                        lrowGnRow.Item("ExpenseAccountID") = ls_ExpenseAccountID
                    Else
                        lrowGnRow.Item("ExpenseAccountID") = DBNull.Value
                    End If
                End If

                'ClassID

                If ddClassList.SelectedValue = "" Then
                    ' The dropdown value wins. Otherwise the project's ClassID is used, then the
                    ' activity's, then DBNull.
                    ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & txtProj.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                    If ls_ClassID <> "" Then
                        lrowGnRow.Item("ClassID") = ls_ClassID
                    Else
                        ls_ClassID = mdlGDataAccess.gf_ExecuteQueryScalar("SELECT ClassID FROM Activity WHERE ActivityID = '" & txtActivity.Text.Trim.Replace("'", "''") & "';", Session("cnGlobal"))
                        If ls_ClassID <> "" Then
                            lrowGnRow.Item("ClassID") = ls_ClassID
                        Else
                            lrowGnRow.Item("ClassID") = DBNull.Value
                        End If
                    End If
                Else
                    ls_ClassID = ddClassList.SelectedValue
                    lrowGnRow.Item("ClassID") = ls_ClassID
                End If

                ' CreatedOn converts local time to UTC, while LastUpdated above uses
                ' DateTime.UtcNow directly.
                lrowGnRow.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now())
                ldt_AppFrom.Rows.Add(lrowGnRow)
                ' Update sends only the added row, as an INSERT built by the command builder. The
                ' rows loaded for the existing-entry check are not involved, because this path
                ' runs only when there are none.
                lcmd_SelectCmd.Update(ldt_AppFrom)

                ' After the insert, the previous-bill list is refreshed, its first-click flag is
                ' reset and the edit panel is hidden.
                fp_fillGridPreviousVendorBill(0, "", 10)
                Me.ViewState("CheckPreviousTab_IsClickedFirstTime") = 0
                HideControls("Hide Edit Panel")

            End If
            ' The adapter and table are disposed at the end of both paths once the save succeeds.
            lcmd_SelectCmd.Dispose()
            ldt_AppFrom.Dispose()
        Catch ex As Exception
            mdlGProc.gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub
#End Region
End Class
