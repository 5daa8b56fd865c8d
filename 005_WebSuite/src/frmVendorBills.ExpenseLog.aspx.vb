#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.DataGrid
Imports System.Math
Imports System.Text.RegularExpressions

#End Region

Partial Public Class frmVendorBills
    Inherits BasePage

    ''' <summary>
    ''' Saves the bill's current item form into ExpenseLog. If an entry already exists for the bill,
    ''' a provider-specific UPDATE is built and run, and the method returns. Otherwise a new row is
    ''' filled and inserted through a data adapter, after which the previous-bills grid is refreshed
    ''' and the edit panel hidden.
    ''' </summary>
    Private Sub fp_AddNew2EL(Optional ByVal lb_IsEntryBilled As Boolean = False)
        Dim ls_classID As String = ""
        Dim lb_IsEntryTaxFlag As Boolean = False
        Dim ls_autoapprove As String
        Dim li_Reimburse As Integer
        Dim ld_PurchaseTaxRate As Double
        Dim ld_EntryPurchaseTaxRate As Double
        Dim ld_Tax1Perc, ld_Tax2Perc, ld_Tax3Perc As Double
        Dim ld_AmtReimb As Double
        Dim ls_ExpAcct As String = ""
        Dim ls_IncAcct As String = ""
        Dim ld_ELCost, ld_ELUnits, ld_ELMarkup As Double
        Dim ld_DefaultCost, ld_DefaultUnits As Double
        Dim ld_MulTax1, ld_MulTax2, ld_MulTax3 As Double
        Dim ls_CurrentELID As String = ""
        Dim isTaxExempted As Boolean = False
        Dim ls_AutoApproveFromVendor As String = String.Empty
        Dim ls_CleanELID, ls_CleanGridGuid As String

        ' When a grid row is selected and the entry is marked as billed, the selection is cleared
        ' and the add handler runs instead; nothing below executes.
        If gridVendorBillsItems.SelectedIndex <> -1 Then
            If lb_IsEntryBilled = True Then
                'Fix BRINOMEX-9973 - Memo issue in VB
                gridVendorBillsItems.SelectedIndex = -1
                btnAdd_Click(Nothing, Nothing)
                Return 'Stop the rest of the procedure
            End If
        End If

        ' Only a user without the update privilege who is not in new mode is blocked. New bills
        ' can still be saved without update rights.
        If Session("giVB_AllowUpdate") = False AndAlso Not (Session("NewMode") = True) Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(frmVendorBills), "Alert Message", "<script language=Javascript> BRINOMEXShowModalAlert('Vendor Bill','You do not have  permission to Update Record, Please contact your System Administrator.'); </script>") 'No permission,inform user
            HideControls("Hide Edit Panel")
            Return ' Exit out if user has no permission to save
        End If

        Dim li_Reimbursbable As Integer = 0
        Dim ls_ClassCode As String = ""
        Dim ld_ChAmt As Double
        Dim ld_Mul As Double = 0.0
        Dim ld_VBMul As Double
        Dim ls_Field2Update As String
        Dim ls_Activity As String = ""
        Dim ls_EntryActivy As String = ""
        Dim ls_sql As String = ""
        Dim ls_uneditedRate As String = "0"
        Dim cbAdapter As OleDbCommandBuilder
        Dim daAdapter As OleDbDataAdapter
        Dim drNew As DataRow
        Dim dtMasterQueryAsDataTable As DataTable
        Dim dtAddNewRowDataTable As DataTable

        Try
            ' The cleaned GUIDs are taken before the Session values are wrapped below, so the
            ' lookup query uses the plain forms.
            ls_CleanELID = mdlGProc.gf_IsGuidMalformed(Session("ls_GridVBGuid"))
            ls_CleanGridGuid = mdlGProc.gf_IsGuidMalformed(Session("ls_GridGuid"))

            ' The wrapped values are written back to Session. On JET both IDs get braces;
            ' otherwise the bill GUID is quoted and the grid GUID is quoted with braces. The
            ' UPDATE's WHERE clause later uses Session("ls_GridGuid") in this wrapped form.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                If Session("ls_GridVBGuid") IsNot Nothing Then
                    Session("ls_GridVBGuid") = "{" & Session("ls_GridVBGuid").ToString & "}"
                    If Session("ls_GridGuid") IsNot Nothing Then
                        Session("ls_GridGuid") = "{" & Session("ls_GridGuid").ToString & "}"
                    End If
                End If
            ElseIf Session("ls_GridVBGuid") IsNot Nothing Then
                Session("ls_GridVBGuid") = "'" & Session("ls_GridVBGuid").ToString & "' "
                If Session("ls_GridGuid") IsNot Nothing Then
                    Session("ls_GridGuid") = "'{" & Session("ls_GridGuid").ToString & "}' "
                End If
            End If

            ' This choice decides the branch. If an ExpenseLog row exists for the bill, the UPDATE
            ' path runs; otherwise ls_sql ends as a WHERE 1=2 query whose empty result provides
            ' the schema for the insert. An empty cleaned ID skips the lookup and leads straight
            ' to the insert.
            If ls_CleanELID <> "" Then
                ls_sql = "SELECT ELID FROM ExpenseLog WHERE VendorBillID="
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_sql = ls_sql & "'{" & ls_CleanELID & "}';"
                Else
                    ls_sql = ls_sql & "{guid {" & ls_CleanELID & "}};"
                End If
                ls_CurrentELID = gf_ExecuteQueryScalar(ls_sql, CType(Session("cnGlobal"), OleDbConnection))
                If ls_CurrentELID.Trim <> "" Then  'If the ELID is already available then Edit the record
                    ls_sql = "SELECT * FROM ExpenseLog WHERE VendorBillID="
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ls_sql = ls_sql & "'{" & ls_CleanELID & "}';"
                    Else
                        ls_sql = ls_sql & "{guid {" & ls_CleanELID & "}};"
                    End If
                Else  'Else Add a new record
                    ls_sql = "SELECT * FROM ExpenseLog WHERE 1 = 2 ;"
                End If
            Else
                ls_sql = "SELECT * FROM ExpenseLog WHERE 1=2;"
            End If

            'Override text values to match proper casing in Database:GP 564
            If txtProj.Text.Length > 0 And txtProj.Text.IndexOf(" |. ") > 0 Then
                ' Keeps only the text before " |. ", so a picker value "P100 |. Name" becomes
                ' "P100". A separator at position 0 is not stripped, because IndexOf must be
                ' greater than 0.
                txtProj.Text = txtProj.Text.Substring(0, txtProj.Text.IndexOf(" |. "))
            End If

            If txtActivity.Text.Length > 0 And txtActivity.Text.IndexOf("|.") > 0 Then
                ' The activity separator has no surrounding spaces, so "A1 |. Name" becomes "A1 "
                ' with a trailing space. Most later uses trim it, but the insert path stores the
                ' trimmed text.
                txtActivity.Text = txtActivity.Text.Substring(0, txtActivity.Text.IndexOf("|."))
            End If
            ' The shared field ls_VBdate holds the raw date text here. The update path wraps it as
            ' a SQL literal, while the insert path parses it with CDate.
            ls_VBdate = txtDate.Text.Trim

            ' The project's auto-approve value is read as a string. The update path compares it
            ' with "-1", and the insert path compares it with "0".
            ls_autoapprove = gf_ExecuteQueryScalar("SELECT AutoApproveEL FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

            ' A blank purchase tax box falls back to the expense type's rate. Typed text is
            ' converted implicitly, so non-numeric input throws and the save is only logged.
            If txtPurchaseTax.Text.Trim = String.Empty Then
                ld_PurchaseTaxRate = fp_getELMarkup("PurchaseTaxRate", "Expense", "ExpID", txtActivity.Text)
            Else
                ld_PurchaseTaxRate = txtPurchaseTax.Text
            End If

            If ls_CurrentELID.Trim <> "" Then     'If the ELID is already available then Edit the record

                ' The bill date becomes a #...# literal on JET and a quoted literal elsewhere, in
                ' the US format produced by MakeUSDATE.
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_VBdate = " #" & MakeUSDATE(CDate(ls_VBdate), False) & "# "
                Else
                    ls_VBdate = "'" & MakeUSDATE(CDate(ls_VBdate), False) & "'"
                End If

                'get dafault rates
                gp_GetCorrectExpenseRates(Me.txtProj.Text.Trim, Me.txtVendorID.Text.Trim, Me.txtActivity.Text.Trim, ld_DefaultCost, ld_DefaultUnits, ld_ELMarkup, ld_Tax1Perc, ld_Tax2Perc, ld_Tax3Perc, li_Reimbursbable, ls_ClassCode, ls_EntryActivy)

                ' The entry's default rates, taxes, reimbursable flag and class code come back
                ' through the ByRef arguments of the call above.
                li_Reimburse = li_Reimbursbable

                '*******************************Multiple Taxes********************************
                ld_MulTax1 = ld_Tax1Perc
                ld_MulTax2 = ld_Tax2Perc
                ld_MulTax3 = ld_Tax3Perc

                ' Markup is a percentage turned into a multiplier. For example, 15 gives 1.15, and
                ' a blank markup leaves 0, so the multiplier is 1.
                If txtMarkUp.Text <> "" Then
                    ld_VBMul = CDec(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(Me.txtMarkUp.Text)))
                End If
                ld_VBMul = 1 + ld_VBMul / 100

                ' Blank rate or units leave 0, which makes the charge amount 0.
                If txtrate.Text <> "" Then
                    ld_ELCost = CDec(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(Me.txtrate.Text)))
                End If

                If txtUnits.Text <> "" Then
                    ld_ELUnits = CDec(mdlGProc.gf_ConvertUSNumToGlobalDecimal(mdlGProc.gf_ConvertNumToUSDecimal(Me.txtUnits.Text)))
                End If

                'Add 1 to include it in calculation.
                ld_Mul = ld_MulTax1 + ld_MulTax2 + ld_MulTax3
                ' Tax percentages become a multiplier. For example, 5, 2 and 0 give 1 + 7/100 =
                ' 1.07. The non-exempt branch recomputes the same value.
                ld_Mul = 1 + ld_Mul / 100
                ' The charge is cost times units with the purchase tax removed, rounded to the
                ' session's decimal places, then times markup, then rounded again. For example,
                ' cost 100, units 2, purchase tax 10 and markup 15 give 200/1.10 = 181.82 and then
                ' 209.09 for an exempt project. With taxes of 1.07 the result is 223.73 instead.
                ' Exempt projects also get zero tax percentages.
                If (ff_IsProjectTaxExempted(txtProj.Text)) Then
                    ld_MulTax1 = 0
                    ld_MulTax2 = 0
                    ld_MulTax3 = 0
                    'We dont need tax computed, as it is tax exempt
                    ld_AmtReimb = Decimal.Round(ld_ELCost * ld_ELUnits / (1 + ld_PurchaseTaxRate / 100), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero) * ld_VBMul
                    ld_AmtReimb = Decimal.Round(ld_AmtReimb, HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)
                    isTaxExempted = True
                Else
                    'Yes Tax Computed
                    ld_MulTax1 = ld_Tax1Perc
                    ld_MulTax2 = ld_Tax2Perc
                    ld_MulTax3 = ld_Tax3Perc
                    ld_Mul = ld_MulTax1 + ld_MulTax2 + ld_MulTax3
                    ld_Mul = 1 + ld_Mul / 100
                    ld_AmtReimb = Decimal.Round(ld_ELCost * ld_ELUnits / (1 + ld_PurchaseTaxRate / 100), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero) * ld_VBMul * ld_Mul
                    ld_AmtReimb = Decimal.Round(ld_AmtReimb, HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)
                    isTaxExempted = False
                End If

                'Update the record if exist
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ls_sql = "UPDATE ExpenseLog SET "
                    ls_sql = ls_sql & "EmployeeID = '" & Me.txtVendorID.Text.Replace("'", "''") & "', "
                    ls_sql = ls_sql & "ELDescription = '" & gf_CleanString(Me.TxtDescription.Text) & "', "
                    ls_sql = ls_sql & "ExpID = '" & gf_CleanString(Me.txtActivity.Text) & "', "

                    ' A rate is written only when it is non-blank, non-zero and not "Infinity",
                    ' and a blank or zero rate writes ELCost 0. Comparing the text with 0 converts
                    ' it to a number, so non-numeric text throws. ls_uneditedRate keeps the
                    ' written rate for ELCostForeign later.
                    If Me.txtrate.Text.Trim <> "" AndAlso Me.txtrate.Text <> 0 And Me.txtrate.Text <> "Infinity" Then
                        If IsNumeric(CDec(Me.txtrate.Text)) = True Then
                            ls_uneditedRate = gf_ConvertNumToUSDecimal(CStr(CDec(Me.txtrate.Text.Trim)))

                            ls_sql = ls_sql & "ELCost = " & ls_uneditedRate & ", "

                        End If

                    ElseIf Me.txtrate.Text.Trim = "" OrElse Me.txtrate.Text = 0 Then
                        ls_uneditedRate = "0"
                        ls_sql = ls_sql & "ELCost = 0 , "
                    End If

                    ' The previous activity is the grid's ItemID cell up to "|.". The cell must
                    ' contain that separator, or Substring throws and the save is only logged.
                    ls_Activity = Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim.Substring(0, Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim.IndexOf("|.")).Trim
                    ls_sql = ls_sql & "ELBillable = " & IIf(Me.chkBillable.Checked = True, -1, 0) & ", "
                    ls_sql = ls_sql & "ELUnits = '" & gf_ConvertNumToUSDecimal(gf_CleanString(Me.txtUnits.Text)) & "', "
                    ls_sql = ls_sql & "ELDate = " & ls_VBdate & ", "
                    ls_sql = ls_sql & "isSub ='" & "-1" & "',"
                    ls_sql = ls_sql & "VendorBillID = " & gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID")) & ", "

                    ls_sql = ls_sql & "ExpType ='" & "0" & "',"
                    ls_sql = ls_sql & "ProjectID = '" & txtProj.Text.Replace("'", "''") & "', "
                    ' The check returns a code that decides which tax columns change.
                    ' "ExemptTaxReimbChrgAmnt" and "ReimbChrgAmnt" write the reimbursable flag and
                    ' all three taxes. "ExemptTax" writes the taxes only when the project changed,
                    ' and "" writes neither. lb_IsEntryTaxFlag is still False at this point.
                    ls_Field2Update = Me.fp_CheckAllowUpdateTheseFileds(lb_IsEntryTaxFlag, Me.txtProj.Text.Trim, Me.txtActivity.Text.Trim, Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim, ls_Activity, isTaxExempted)

                    If ls_Field2Update = "ExemptTaxReimbChrgAmnt" Or ls_Field2Update = "ReimbChrgAmnt" Then
                        ls_sql = ls_sql & "Reimbursable = " & li_Reimburse & ", "
                        ls_sql = ls_sql & "ELTax1 = " & ld_MulTax1 & ", "
                        ls_sql = ls_sql & "ELTax2 = " & ld_MulTax2 & ", "
                        ls_sql = ls_sql & "ELTax3 = " & ld_MulTax3 & ", "

                    ElseIf ls_Field2Update = "ExemptTax" Then
                        Dim ls_CurProj As String = Me.txtProj.Text.Trim
                        If ls_CurProj <> Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim Then
                            ls_sql = ls_sql & "ELTax1 = " & ld_MulTax1 & ", "
                            ls_sql = ls_sql & "ELTax2 = " & ld_MulTax2 & ", "
                            ls_sql = ls_sql & "ELTax3 = " & ld_MulTax3 & ", "
                        End If
                    ElseIf ls_Field2Update = "" Then
                        'Allow not to update Reimbursible and taxes!
                    End If

                    ' ELChgAmt is written on every update, whichever tax columns were changed.
                    ls_sql = ls_sql & "ELChgAmt = " & gf_ConvertNumToUSDecimal(ld_AmtReimb) & ", "

                    ' A zero purchase tax rate leaves the stored rate unchanged instead of
                    ' clearing it.
                    If ld_PurchaseTaxRate <> 0 Then
                        ls_sql = ls_sql & "PurchaseTaxRate = " & ld_PurchaseTaxRate & ", "
                    End If
                    If Me.txtMarkUp.Text.Trim <> "" Then
                        ls_sql = ls_sql & "ELMarkup = " & gf_ConvertNumToUSDecimal(Me.txtMarkUp.Text) & ", "
                    End If

                    'If Not autoApprove the time card Then
                    If ls_autoapprove.Trim = "-1" Then
                        ' do not save in db - ApprovalStatus =" & 1 & ", "
                    Else
                        ' Reached only when the project does not auto-approve ("-1" leaves the
                        ' approval columns alone). A blank grid status (after removing &nbsp;) or
                        ' "0" resets the entry to status 0, not posted, with the project's
                        ' EmployeeID as approver. Any other status is kept.
                        If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).Text.Trim.Replace("&nbsp;", "") <> "" Then
                            If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).Text.Trim <> "0" Then
                                'do nt insert ApprovalStatus and ELPosted which is set to No
                            Else
                                ls_sql = ls_sql & "ApprovalStatus ='" & "0" & "',"
                                ls_sql = ls_sql & "ApprovedBy = '" & gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection)) & "', "
                                ls_sql = ls_sql & "ELPosted ='" & "0" & "',"
                            End If
                        Else
                            ls_sql = ls_sql & "ApprovalStatus ='" & "0" & "',"
                            ls_sql = ls_sql & "ApprovedBy = '" & gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection)) & "', "
                            ls_sql = ls_sql & "ELPosted ='" & "0" & "',"
                        End If
                    End If

                    ' On JET a blank memo is stored as NULL, while the SQL branch stores an empty
                    ' string. The memo flag is -1 or 0.
                    If Me.txtNewMemo.Text.Trim <> "" Then
                        ls_sql = ls_sql & "ELMemo = '" & Me.txtNewMemo.Text.Replace("'", "''") & "', "
                        ls_sql = ls_sql & "ELMemoFlag ='" & "-1" & "',"
                    Else
                        ls_sql = ls_sql & "ELMemo = NULL, "
                        ls_sql = ls_sql & "ELMemoFlag ='" & "0" & "',"
                    End If

                    ' CInt of a Boolean gives -1 for True and 0 for False, so ELXtra is stored as
                    ' '-1' or '0'.
                    ls_sql = ls_sql & "ELXtra = '" & CInt(chkXtra.Checked) & "', "

                    If ls_Activity <> Me.txtActivity.Text.Trim Then
                        ' Other1 to Other6 are recopied from the expense type only when the
                        ' activity changed, so values already on the entry survive otherwise.
                        ls_sql = ls_sql & "Other1 = '" & fp_getELMarkup("Other1", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other2 = '" & fp_getELMarkup("Other2", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other3 = '" & fp_getELMarkup("Other3", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other4 = '" & fp_getELMarkup("Other4", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other5 = '" & fp_getELMarkup("Other5", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other6 = '" & fp_getELMarkup("Other6", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                    End If

                    ' Classification is rewritten only when the project or activity changed. Typed
                    ' text comes first, then the class code from the rates lookup, then
                    ' gf_GetClassification for the project and vendor.
                    If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> Me.txtProj.Text.Trim Or ls_Activity <> Me.txtActivity.Text.Trim Then
                        If Me.txtClassification.Text.Trim = "" Then
                            'Fix 1265:Update Classification derived from the project only
                            If ls_ClassCode = "" Then

                                ls_sql = ls_sql & "Classification = '" & gf_GetClassification("", Me.txtProj.Text, Me.txtVendorID.Text) & "', "

                            Else
                                ls_sql = ls_sql & "Classification = '" & ls_ClassCode & "', "
                            End If
                        Else
                            ls_sql = ls_sql & "Classification = '" & Me.txtClassification.Text.Replace("'", "''") & "', "
                        End If
                    End If

                    ' ELCostForeign is computed by the database from the row's stored
                    ' CurrencyMultiplier. For example, a multiplier of 1.3 and a rate of 100 give
                    ' 130.
                    ls_sql = ls_sql & "ELCostForeign = CurrencyMultiplier*" & ls_uneditedRate & ","

                    If ls_Activity <> Me.txtActivity.Text.Trim Then

                        ' When the activity changed, each account is taken from the project first,
                        ' then from the expense type, and is set to NULL if neither has one.
                        ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID = '" & Me.txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

                        ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM PROJECT WHERE ProjectID = '" & Me.txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

                        If ls_IncAcct <> "" Then
                            ls_sql = ls_sql & " IncomeAccountID = '" & ls_IncAcct & "',"
                        Else
                            ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_IncAcct <> "" Then
                                ls_sql = ls_sql & " IncomeAccountID = '" & ls_IncAcct & "',"
                            Else
                                'by default: set as Null
                                ls_sql = ls_sql & " IncomeAccountID=NULL,"
                            End If
                        End If

                        If ls_ExpAcct <> "" Then
                            ls_sql = ls_sql & " ExpenseAccountID = '" & ls_ExpAcct & "',"
                        Else
                            ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_ExpAcct <> "" Then
                                ls_sql = ls_sql & " ExpenseAccountID = '" & ls_ExpAcct & "',"
                            Else
                                'by default: set as Null
                                ls_sql = ls_sql & " ExpenseAccountID=NULL,"
                            End If
                        End If
                    End If

                    'Default Classification is no change - default to project or activity but don't override the entry classification!

                    If Me.ddClassList.SelectedValue = String.Empty Then


                        ' With no class picked, ClassID follows the project, then the expense
                        ' type, then NULL. A picked value is normalized to the hyphenated GUID
                        ' form, so a non-GUID value makes the Guid constructor throw.
                        ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & Me.txtProj.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                        If ls_classID <> "" Then
                            If UCase(Session("gs_DataProvider")) = "JET" Then
                                ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                            Else
                                ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                            End If
                        Else
                            ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_classID <> "" Then
                                If UCase(Session("gs_DataProvider")) = "JET" Then
                                    ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                                Else
                                    ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                                End If
                            Else
                                ls_sql = ls_sql & " ClassID=NULL,"
                            End If
                        End If

                    Else
                        ls_classID = New Guid(Me.ddClassList.SelectedValue).ToString("D")
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                        Else
                            ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                        End If
                    End If

                    ' LastUpdated is a quoted UTC string on both providers. On JET the WHERE
                    ' clause quotes the Session grid GUID, which was already wrapped in braces
                    ' above.
                    ls_sql = ls_sql & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                    ls_sql = ls_sql & " WHERE ELID ='" & Session("ls_GridGuid").ToString & "';"

                Else 'SQL SERVER
                    ' The SQL Server branch mirrors the JET one. It differs in that the rate is
                    ' converted from the raw text, a blank memo becomes an empty string, and the
                    ' ID goes through gf_GetBackendCompatibleGuidString.
                    ls_sql = "UPDATE ExpenseLog SET "
                    ls_sql = ls_sql & "EmployeeID = '" & Me.txtVendorID.Text.Replace("'", "''") & "', "
                    ls_sql = ls_sql & "ELDescription = '" & gf_CleanString(Me.TxtDescription.Text) & "', "
                    ls_sql = ls_sql & "ExpID = '" & gf_CleanString(Me.txtActivity.Text) & "', "


                    If Me.txtrate.Text.Trim <> "" AndAlso Me.txtrate.Text <> 0 And Me.txtrate.Text <> "Infinity" Then
                        If IsNumeric(CDec(Me.txtrate.Text)) = True Then
                            ' Unlike the JET branch, the rate is not passed through CDec first, so
                            ' its text is converted as typed.
                            ls_uneditedRate = gf_ConvertNumToUSDecimal(CStr(txtrate.Text.Trim))
                            ls_sql = ls_sql & "ELCost = " & ls_uneditedRate & ", "
                        End If
                    ElseIf Me.txtrate.Text.Trim = "" OrElse Me.txtrate.Text = 0 Then
                        ls_uneditedRate = "0"
                        ls_sql = ls_sql & "ELCost = 0 , "
                    End If

                    ls_Activity = Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim.Substring(0, Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ItemID")).Text.Trim.IndexOf("|.")).Trim
                    ls_sql = ls_sql & "ELBillable = " & IIf(Me.chkBillable.Checked = True, -1, 0) & ", "
                    ls_sql = ls_sql & "ELUnits = '" & gf_ConvertNumToUSDecimal(gf_CleanString(Me.txtUnits.Text)) & "', "
                    ls_sql = ls_sql & "ELDate = " & ls_VBdate & ", "
                    ls_sql = ls_sql & "isSub ='" & "-1" & "',"
                    ls_sql = ls_sql & "VendorBillID = " & gf_GetBackendCompatibleGuidString(ViewState("VendorBillGuidID")) & ", "

                    ls_sql = ls_sql & "ExpType ='" & "0" & "',"

                    ls_sql = ls_sql & "ProjectID = '" & txtProj.Text.Replace("'", "''") & "', "
                    ls_Field2Update = Me.fp_CheckAllowUpdateTheseFileds(lb_IsEntryTaxFlag, Me.txtProj.Text.Trim, Me.txtActivity.Text.Trim, Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim, ls_Activity, isTaxExempted)

                    If ls_Field2Update = "ExemptTaxReimbChrgAmnt" Or ls_Field2Update = "ReimbChrgAmnt" Then
                        ls_sql = ls_sql & "Reimbursable = " & li_Reimburse & ", "
                        ls_sql = ls_sql & "ELTax1 = " & ld_MulTax1 & ", "
                        ls_sql = ls_sql & "ELTax2 = " & ld_MulTax2 & ", "
                        ls_sql = ls_sql & "ELTax3 = " & ld_MulTax3 & ", "

                    ElseIf ls_Field2Update = "ExemptTax" Then
                        Dim ls_CurProj As String = Me.txtProj.Text.Trim
                        If ls_CurProj <> Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim Then
                            ls_sql = ls_sql & "ELTax1 = " & ld_MulTax1 & ", "
                            ls_sql = ls_sql & "ELTax2 = " & ld_MulTax2 & ", "
                            ls_sql = ls_sql & "ELTax3 = " & ld_MulTax3 & ", "
                        End If
                    ElseIf ls_Field2Update = "" Then
                        'Allow not to update Reimbursible and taxes!
                    End If

                    ls_sql = ls_sql & "ELChgAmt = " & gf_ConvertNumToUSDecimal(ld_AmtReimb) & ", "

                    If ld_PurchaseTaxRate <> 0 Then
                        ls_sql = ls_sql & "PurchaseTaxRate = " & ld_PurchaseTaxRate & ", "
                    End If
                    If Me.txtMarkUp.Text.Trim <> "" Then
                        ls_sql = ls_sql & "ELMarkup = " & gf_ConvertNumToUSDecimal(Me.txtMarkUp.Text) & ", "
                    End If

                    'If Not autoApprove the time card Then
                    If ls_autoapprove.Trim = "-1" Then
                        ' do not save in db - ApprovalStatus =" & 1 & ", "
                    Else
                        If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).Text.Trim.Replace("&nbsp;", "") <> "" Then
                            If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ApprovalStatus")).Text.Trim <> "0" Then
                                'do nt insert ApprovalStatus and ELPosted which is set to No
                            Else
                                ls_sql = ls_sql & "ApprovalStatus ='" & "0" & "',"
                                ls_sql = ls_sql & "ApprovedBy = '" & gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection)) & "', "
                                ls_sql = ls_sql & "ELPosted ='" & "0" & "',"
                            End If
                        Else
                            ls_sql = ls_sql & "ApprovalStatus ='" & "0" & "',"
                            ls_sql = ls_sql & "ApprovedBy = '" & gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection)) & "', "
                            ls_sql = ls_sql & "ELPosted ='" & "0" & "',"
                        End If
                    End If

                    If Me.txtNewMemo.Text.Trim <> "" Then
                        ls_sql = ls_sql & "ELMemo = '" & Me.txtNewMemo.Text.Replace("'", "''") & "', "
                        ls_sql = ls_sql & "ELMemoFlag ='" & "-1" & "',"
                    Else
                        ls_sql = ls_sql & "ELMemo = '', "
                        ls_sql = ls_sql & "ELMemoFlag ='" & "0" & "',"
                    End If

                    ls_sql = ls_sql & "ELXtra = '" & CInt(chkXtra.Checked) & "', "

                    If ls_Activity <> Me.txtActivity.Text.Trim Then
                        ls_sql = ls_sql & "Other1 = '" & fp_getELMarkup("Other1", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other2 = '" & fp_getELMarkup("Other2", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other3 = '" & fp_getELMarkup("Other3", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other4 = '" & fp_getELMarkup("Other4", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other5 = '" & fp_getELMarkup("Other5", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                        ls_sql = ls_sql & "Other6 = '" & fp_getELMarkup("Other6", "Expense", "ExpID", Me.txtActivity.Text) & "', "
                    End If

                    If Me.gridVendorBillsItems.SelectedItem.Cells(gp_GetCellIndex(gridVendorBillsItems, "ProjectID")).Text.Trim <> Me.txtProj.Text.Trim Or ls_Activity <> Me.txtActivity.Text.Trim Then
                        If Me.txtClassification.Text.Trim = "" Then
                            'Fix 1265:Update Classification derived from the project only
                            If ls_ClassCode = "" Then

                                ls_sql = ls_sql & "Classification = '" & gf_GetClassification("", Me.txtProj.Text, Me.txtVendorID.Text) & "', "

                            Else
                                ls_sql = ls_sql & "Classification = '" & ls_ClassCode & "', "
                            End If
                        Else
                            ls_sql = ls_sql & "Classification = '" & Me.txtClassification.Text.Replace("'", "''") & "', "
                        End If
                    End If

                    ls_sql = ls_sql & "ELCostForeign = CurrencyMultiplier*" & ls_uneditedRate & ","

                    If ls_Activity <> Me.txtActivity.Text.Trim Then
                        ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID = '" & Me.txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                        ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM PROJECT WHERE ProjectID = '" & Me.txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

                        If ls_IncAcct <> "" Then
                            ls_sql = ls_sql & " IncomeAccountID = '" & ls_IncAcct & "',"
                        Else
                            ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_IncAcct <> "" Then
                                ls_sql = ls_sql & " IncomeAccountID = '" & ls_IncAcct & "',"
                            Else
                                'by default: set as Null
                                ls_sql = ls_sql & " IncomeAccountID=NULL,"
                            End If
                        End If

                        If ls_ExpAcct <> "" Then
                            ls_sql = ls_sql & " ExpenseAccountID = '" & ls_ExpAcct & "',"
                        Else
                            ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_ExpAcct <> "" Then
                                ls_sql = ls_sql & " ExpenseAccountID = '" & ls_ExpAcct & "',"
                            Else
                                'by default: set as Null
                                ls_sql = ls_sql & " ExpenseAccountID=NULL,"
                            End If
                        End If
                    End If

                    'default to the Project ClassID but not on the Entry ClassID!

                    If Me.ddClassList.SelectedValue = String.Empty Then
                        ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & Me.txtProj.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                        If ls_classID <> "" Then
                            If UCase(Session("gs_DataProvider")) = "JET" Then
                                ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                            Else
                                ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                            End If
                        Else
                            ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                            If ls_classID <> "" Then
                                If UCase(Session("gs_DataProvider")) = "JET" Then
                                    ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                                Else
                                    ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                                End If

                            Else
                                ls_sql = ls_sql & " ClassID=NULL,"
                            End If
                        End If
                    Else
                        ls_classID = New Guid(Me.ddClassList.SelectedValue).ToString("D")

                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            ls_sql = ls_sql & " ClassID = {guid {" & ls_classID & "}},"
                        Else
                            ls_sql = ls_sql & " ClassID = '" & ls_classID & "',"
                        End If
                    End If

                    ls_sql = ls_sql & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "'"
                    ' Session("ls_GridGuid") already holds the quoted, braced form from the start
                    ' of the method when it reaches the formatter.
                    ls_sql = ls_sql & " WHERE ELID =" & mdlGProc.gf_GetBackendCompatibleGuidString(Session("ls_GridGuid").ToString) & ";"

                End If

                ' The update is one statement, and the method then returns, so the grid refresh
                ' and panel hiding at the end run only after an insert.
                gf_ExecuteQuery(CType(Session("cnGlobal"), OleDbConnection), ls_sql)

                Return
            End If

            'Insert the record using the dataset.
            'Load the dataset
            daAdapter = New OleDbDataAdapter(ls_sql, CType(Session("cnGlobal"), OleDbConnection))
            dtMasterQueryAsDataTable = New DataTable
            dtAddNewRowDataTable = New DataTable

            cbAdapter = New OleDbCommandBuilder(daAdapter)
            'Fill the dataset.
            daAdapter.Fill(dtMasterQueryAsDataTable)
            'Load the data into the table
            drNew = dtMasterQueryAsDataTable.NewRow()

            ' Each inserted entry gets a new ELID.
            drNew.Item("ELID") = Guid.NewGuid

            ''MC : Store the Currency Multiplier for this Expense Log with the entry (ie new row)...
            Dim ls_CurrencyID_sql As String = gf_ExecuteQueryScalar("SELECT CurrencyID FROM Employee WHERE EmployeeID='" & Me.txtVendorID.Text.Trim.Replace("'", "''") & "'", CType(Session("cnGlobal"), OleDbConnection)) & ""

            'if not USE Home Currency ID
            If (ls_CurrencyID_sql = "") Then

                ' An employee without a currency is stored with a multiplier of 1. Otherwise the
                ' currency's current multiplier is looked up, and a blank result also falls back
                ' to 1. Appending "" turns a Nothing result into an empty string before the
                ' checks.
                drNew("CurrencyMultiplier") = 1

            Else

                drNew("CurrencyID") = ls_CurrencyID_sql

                Dim ls_CurrencyMultiplier_sql As String = "SELECT CurrentMultiplier FROM CurrencyMultiplier WHERE "

                If Session("gs_DataProvider").ToUpper = "JET" Then
                    ls_CurrencyMultiplier_sql &= "CurrencyID={guid {" & ls_CurrencyID_sql & "}}"
                Else
                    ls_CurrencyMultiplier_sql &= "CurrencyID='{" & ls_CurrencyID_sql & "}'"
                End If


                ''Store the Currency Multipier with this record as Real Value
                Dim ls_CurrencyMultiplier_Value As String = gf_ExecuteQueryScalar(ls_CurrencyMultiplier_sql, CType(Session("cnGlobal"), OleDbConnection)) & ""

                If ls_CurrencyMultiplier_Value.Trim = "" Then
                    ls_CurrencyMultiplier_Value = 1
                End If
                drNew("CurrencyMultiplier") = CDbl(ls_CurrencyMultiplier_Value)
            End If

            drNew.Item("EmployeeID") = Me.txtVendorID.Text.Trim
            drNew.Item("ExpID") = Me.txtActivity.Text.Trim
            drNew.Item("ELDescription") = TxtDescription.Text.Trim

            drNew.Item("ELCost") = CDec(txtrate.Text)
            drNew.Item("ELBillable") = IIf(chkBillable.Checked = True, -1, 0)
            ' ls_VBdate is still the raw text on this path, because only the update path wrapped
            ' it, so CDate can parse it.
            drNew.Item("ELDate") = CDate(Me.ls_VBdate)
            drNew.Item("ELUnits") = CDec(Me.txtUnits.Text)
            drNew.Item("isSub") = -1


            ' The bill link comes from the string form of the bill ID kept in ViewState.
            drNew.Item("VendorBillID") = Me.ViewState("VendorBillGuidID_AsString")

            drNew.Item("ExpType") = 0
            drNew.Item("ProjectID") = Me.txtProj.Text

            drNew.Item("LastUpdated") = Date.UtcNow

            drNew.Item("PurchaseTaxRate") = ld_PurchaseTaxRate
            ' The rate is read back from the row after the column's own type conversion and is
            ' used in the charge formula below.
            ld_EntryPurchaseTaxRate = drNew.Item("PurchaseTaxRate")

            '*******************************Multiple Taxes********************************
            'Use ELBilled as a pointer to multiple taxes and computing taxes.
            'All Billable entries have N as default.
            drNew.Item("ELBilled") = "N"

            ' The vendor's auto-approve setting is checked first and only counts for an active
            ' vendor with IsSub -1. Any value other than empty or "0" approves the entry with
            ' status 2, the current user as approver, and ELPosted -1.
            ls_AutoApproveFromVendor = gf_ExecuteQueryScalar("select AutoApproveExpense from employee WHERE employeeID='" & Me.txtVendorID.Text.Replace("'", "''") & "' and Employee.IsSub=-1 AND Employee.Status='Active';", CType(Session("cnGlobal"), OleDbConnection))

            If (ls_AutoApproveFromVendor <> "" AndAlso ls_AutoApproveFromVendor <> "0") Then
                drNew.Item("ApprovalStatus") = 2
                drNew.Item("ApprovedBy") = Session("gs_UserID")
                drNew.Item("ELPosted") = -1
            ElseIf ls_autoapprove <> "0" Then
                drNew.Item("ApprovalStatus") = 2
                drNew.Item("ApprovedBy") = Session("gs_UserID")
                drNew.Item("ELPosted") = -1
            Else
                drNew.Item("ApprovalStatus") = 0
                drNew.Item("ApprovedBy") = gf_ExecuteQueryScalar("SELECT EmployeeID FROM Project WHERE ProjectID='" & txtProj.Text.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                drNew.Item("ELPosted") = 0
            End If
            If Me.txtNewMemo.Text.Trim <> "" Then
                drNew.Item("ELMemo") = Me.txtNewMemo.Text
                drNew.Item("ELMemoFlag") = -1
            Else
                drNew.Item("ELMemoFlag") = 0
            End If
            ' The expense type's own type replaces the 0 assigned earlier.
            drNew.Item("ExpType") = Me.fp_getExpenseType(Me.txtActivity.Text)

            Try
                ' Any failure setting ELXtra is ignored, and the rest of the row is still saved.
                drNew.Item("ELXtra") = IIf(chkXtra.Checked = True, -1, 0)

            Catch ex As Exception

            End Try

            ' All six Other fields are copied from the expense type of the new entry.
            drNew.Item("Other1") = Me.fp_getELMarkup("Other1", "Expense", "ExpID", drNew.Item("ExpID"))
            drNew.Item("Other2") = Me.fp_getELMarkup("Other2", "Expense", "ExpID", drNew.Item("ExpID"))
            drNew.Item("Other3") = Me.fp_getELMarkup("Other3", "Expense", "ExpID", drNew.Item("ExpID"))
            drNew.Item("Other4") = Me.fp_getELMarkup("Other4", "Expense", "ExpID", drNew.Item("ExpID"))
            drNew.Item("Other5") = Me.fp_getELMarkup("Other5", "Expense", "ExpID", drNew.Item("ExpID"))
            drNew.Item("Other6") = Me.fp_getELMarkup("Other6", "Expense", "ExpID", drNew.Item("ExpID"))

            'get dafault rates
            gp_GetCorrectExpenseRates(Me.txtProj.Text.Trim, drNew.Item("EmployeeID") & "", drNew.Item("ExpID") & "", ld_DefaultCost, ld_DefaultUnits, ld_ELMarkup, ld_Tax1Perc, ld_Tax2Perc, ld_Tax3Perc, li_Reimbursbable, ls_ClassCode, ls_EntryActivy)

            ' The defaults fetched again for the new row set the reimbursable flag, the three tax
            ' percentages and a starting markup.
            drNew.Item("Reimbursable") = li_Reimbursbable

            drNew.Item("ELTax1") = ld_Tax1Perc
            drNew.Item("ELTax2") = ld_Tax2Perc
            drNew.Item("ELTax3") = ld_Tax3Perc
            drNew.Item("ELMarkup") = ld_ELMarkup

            Dim ls_ExistingMarkup As String = ld_ELMarkup

            ' A typed markup that differs from the default replaces it; a blank markup box makes
            ' CDbl throw and the insert is only logged. When the postback came from lnkOk, the
            ' default markup is restored at the end regardless.
            If CDbl(ls_ExistingMarkup) <> CDbl(Me.txtMarkUp.Text) Then
                drNew.Item("ELMarkup") = CDec(gf_ConvertUSNumToGlobalDecimal(Me.txtMarkUp.Text))

            Else
                drNew.Item("ELMarkup") = ls_ExistingMarkup
            End If
            If Request(postEventSourceID) IsNot Nothing Then
                If Request(postEventSourceID).Equals("lnkOk") = True Then
                    drNew.Item("ELMarkup") = ld_ELMarkup
                End If
            End If

            ' The final markup becomes a multiplier. For example, 15 gives 1.15.
            ld_VBMul = CDbl(drNew.Item("ELMarkup"))

            ld_VBMul = 1 + ld_VBMul / 100

            ld_ELCost = CDbl(drNew.Item("ELCost"))
            ld_ELUnits = CDbl(drNew.Item("ELUnits"))


            Dim ld_ChAmt2 As Double

            ld_ChAmt2 = drNew.Item("ELTax1") + drNew.Item("ELTax2") + drNew.Item("ELTax3")
            ld_ChAmt2 = 1 + ld_ChAmt2 / 100


            '*******************************Multiple Taxes********************************
            If drNew.Item("VendorBillID") IsNot DBNull.Value Then
                ' An entry whose bill ID differs from VendorGuid has its ELID added to
                ' fs_SystemELIDs.
                If CType(drNew.Item("VendorBillID"), Guid) <> VendorGuid Then
                    fs_SystemELIDs.Add(drNew.Item("ELID").ToString)
                End If
            End If

            ' This uses the same formula as the update path. For example, cost 50, units 3, no
            ' purchase tax, no markup and taxes of 5, 0 and 0 give 150 times 1.05, which is
            ' 157.50. Exempt projects zero the three tax columns and skip the tax multiplier.
            If (ff_IsProjectTaxExempted(Me.txtProj.Text)) Then
                drNew.Item("ELTax1") = 0
                drNew.Item("ELTax2") = 0
                drNew.Item("ELTax3") = 0
                ld_ChAmt = Decimal.Round(ld_ELCost * ld_ELUnits / (1 + ld_EntryPurchaseTaxRate / 100), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero) * ld_VBMul
                ld_ChAmt = Decimal.Round(ld_ChAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)
                drNew.Item("ELChgAmt") = ld_ChAmt

            Else
                ' DBNull taxes count as 0, so a missing percentage does not break the sum.
                ld_ChAmt2 = IIf(drNew.Item("ELTax1") Is DBNull.Value, 0, drNew.Item("ELTax1")) _
                                        + IIf(drNew.Item("ELTax2") Is DBNull.Value, 0, drNew.Item("ELTax2")) _
                                        + IIf(drNew.Item("ELTax3") Is DBNull.Value, 0, drNew.Item("ELTax3"))

                ld_ChAmt2 = 1 + ld_ChAmt2 / 100
                ld_ChAmt = Decimal.Round(ld_ELCost * ld_ELUnits / (1 + ld_EntryPurchaseTaxRate / 100), HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero) * ld_VBMul * ld_ChAmt2
                ld_ChAmt = Decimal.Round(ld_ChAmt, HttpContext.Current.Session("DecimalPlacesForAmounts"), MidpointRounding.AwayFromZero)
                drNew.Item("ELChgAmt") = ld_ChAmt
            End If

            drNew.Item("PurchaseTaxRate") = ld_PurchaseTaxRate
            drNew.Item("ELFlag1") = 0
            drNew.Item("ELFlag2") = 0
            drNew.Item("ELFlag3") = 0

            ' Memo visibility comes from company settings, whose fallback values are "-1" for
            ' invoices and "0" for journals. The result is used as a Boolean and stored as -1 or
            ' 0.
            If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARDMEMO_MEMOONINVOICES", "-1", False, "", False) Then
                drNew.Item("ShowMemoOnInvoice") = -1
            Else
                drNew.Item("ShowMemoOnInvoice") = 0
            End If
            If gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "FRMTIMECARDMEMO_MEMOONJOURNAL", "0", False, "", False) Then
                drNew.Item("ShowMemoOnJournal") = -1
            Else
                drNew.Item("ShowMemoOnJournal") = 0
            End If
            'Fix 1265:Update Classification derived from the project only
            If Me.txtClassification.Text = "" Then
                ' Typed classification wins; otherwise the class code from the rates lookup is
                ' used, then gf_GetClassification for the project and vendor.
                If ls_ClassCode = "" Then
                    drNew.Item("Classification") = gf_GetClassification("", drNew.Item("ProjectID") & "", Me.txtVendorID.Text)
                Else
                    drNew.Item("Classification") = ls_ClassCode
                End If
            Else

                drNew.Item("Classification") = Me.txtClassification.Text
            End If

            ' Each account follows the project first and the expense type second, and is stored as
            ' DBNull when neither has one.
            ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM PROJECT WHERE ProjectID = '" & drNew.Item("ProjectID").ToString.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
            ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM PROJECT WHERE ProjectID = '" & drNew.Item("ProjectID").ToString.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

            If ls_IncAcct <> "" Then
                drNew.Item("IncomeAccountID") = ls_IncAcct
            Else
                ls_IncAcct = gf_ExecuteQueryScalar("SELECT IncomeAccountID FROM Expense WHERE ExpID = '" & CStr(drNew.Item("ExpID") & "").Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))


                If ls_IncAcct = "" Then
                    drNew.Item("IncomeAccountID") = DBNull.Value
                Else
                    drNew.Item("IncomeAccountID") = ls_IncAcct
                End If
            End If

            If ls_ExpAcct <> "" Then
                drNew.Item("ExpenseAccountID") = ls_ExpAcct
            Else
                ls_ExpAcct = gf_ExecuteQueryScalar("SELECT ExpenseAccountID FROM Expense WHERE ExpID = '" & CStr(drNew.Item("ExpID") & "").Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))

                If ls_ExpAcct = "" Then
                    drNew.Item("ExpenseAccountID") = DBNull.Value
                Else
                    drNew.Item("ExpenseAccountID") = ls_ExpAcct
                End If
            End If

            'If Not clicked on Service then classid is not in the DataGrid
            If Me.ddClassList.SelectedValue = String.Empty Then

                ' With no class picked, ClassID follows the project, then the expense type, then
                ' DBNull. A picked value is stored as it comes from the dropdown, without the GUID
                ' normalization used on the update path.
                ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Project WHERE ProjectID = '" & Me.txtProj.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                If ls_classID <> "" Then
                    drNew.Item("ClassID") = ls_classID
                Else
                    ls_classID = gf_ExecuteQueryScalar("SELECT ClassID FROM Expense WHERE ExpID = '" & Me.txtActivity.Text.Trim.Replace("'", "''") & "';", CType(Session("cnGlobal"), OleDbConnection))
                    If ls_classID <> "" Then
                        drNew.Item("ClassID") = ls_classID
                    Else
                        drNew.Item("ClassID") = DBNull.Value
                    End If
                End If

            Else
                ls_classID = Me.ddClassList.SelectedValue
                drNew.Item("ClassID") = ls_classID
            End If

            ' The foreign cost is the currency multiplier times the cost. For example, 1.3 times
            ' 100 gives 130.
            drNew.Item("ELCostForeign") = drNew.Item("CurrencyMultiplier") * drNew.Item("ELCost")


            'New Entry
            drNew.Item("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
            ' New entries start unpaid with the tax and product flags at 0, WUD set to 1 and no
            ' linked files.
            drNew.Item("ELPaid") = 0

            drNew.Item("ELTaxFlag") = 0
            drNew.Item("IsProduct") = 0
            drNew.Item("WUD") = 1

            drNew.Item("HasLinkedFiles") = 0

            dtMasterQueryAsDataTable.Rows.Add(drNew)

            ' Update sends the single added row as an INSERT, after which the adapter and table
            ' are disposed.
            daAdapter.Update(dtMasterQueryAsDataTable)
            daAdapter.Dispose()
            dtMasterQueryAsDataTable.Dispose()

            ' Refreshes the previous-bills grid at page 0 with 10 rows, not the ddRows choice,
            ' resets the tab counter and hides the edit panel.
            fp_fillGridPreviousVendorBill(0, "", 10)
            Me.ViewState("CheckPreviousTab_IsClickedFirstTime") = 0
            HideControls("Hide Edit Panel")
        Catch ex As Exception
            ' Any failure is only logged. If it happens before Update, no row is inserted and the
            ' edit panel stays open.
            gp_LogExceptionHandler(ex, False, "")
        End Try
    End Sub

End Class
