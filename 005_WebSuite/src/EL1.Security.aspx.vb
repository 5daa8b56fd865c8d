' Loads a user's expense-log permissions and applies them to the page's controls.
' fp_GetExpenseLogUserSecurity first gives every flag a default in Session or ViewState. For users
' other than SUPERVISOR it then parses a pipe-delimited string of single-digit permission values
' and, when security is switched on, overrides the defaults from it. fp_SetSecurity later reads
' those same flags to enable, disable, show or hide links, check boxes, text boxes and grid
' columns, so it depends on the first method having run. Session flags carry across the session's
' pages, while ViewState flags live only with this page's postbacks.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Globalization.CultureInfo
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

#End Region

Partial Public Class EL1
    Inherits BasePage
    Implements System.Web.UI.ICallbackEventHandler

#Region "Dimensions "


    ''' <summary>
    ''' The controls declared here are driven by fp_SetSecurity, which sets their Enabled, ReadOnly,
    ''' Visible or inline style from the permission flags.
    ''' </summary>
    Protected WithEvents chkReimb As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkBillable As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtCurrencyMultiplier As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblForeignAmount As System.Web.UI.WebControls.Label
    Protected WithEvents txtForeignAmount As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblIncomeAcount As System.Web.UI.WebControls.Label
    Protected WithEvents txtIncomeAccount As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The lst* fields are images placed beside their text boxes, and fp_SetSecurity hides them
    ''' together with the matching text box and label.
    ''' </summary>
    Protected WithEvents lstIncomeAccount As System.Web.UI.WebControls.Image
    Protected WithEvents lblExpenseAccount As System.Web.UI.WebControls.Label
    Protected WithEvents txtExpenseAccount As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstExpenseAccount As System.Web.UI.WebControls.Image
    Protected WithEvents lblClassification As System.Web.UI.WebControls.Label
    Protected WithEvents txtClassification As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstClassification As System.Web.UI.WebControls.Image
    Protected WithEvents chkPaid As System.Web.UI.WebControls.CheckBox
    Protected WithEvents LblExpnsOthr1 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblExpnsOthr2 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblExpnsOthr3 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblExpnsOthr4 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblExpnsOthr5 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents LblExpnsOthr6 As System.Web.UI.WebControls.Label
    Protected WithEvents TxtCstm6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkELXtra As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Carries the cost-amount permission into the rendered page as the text "True" or "False". It
    ''' is only written when security is on and the user is not SUPERVISOR.
    ''' </summary>
    Protected WithEvents hdn_gi_ELShowCostAmount As System.Web.UI.WebControls.HiddenField

#End Region

#Region " Security "

    ''' <summary>
    ''' The UID argument is passed to the settings lookup, but the SUPERVISOR check uses
    ''' Session("gs_UserID") instead. A user denied the module gets the permission message and the
    ''' response is ended.
    ''' </summary>
    Private Function fp_GetExpenseLogUserSecurity(ByVal UID As String) As Boolean

        Dim j As Short
        ' Holds indexes 0 to 44, one slot per permission digit. Slot 11 is parsed but no test
        ' below reads it.
        Dim a_SecurityValue(44) As Byte
        Dim s_SecurityDefault As String = ""
        'Default the global securities that are not in SecurityData in the DB to allow full access
        Session("giAllowToUseEL") = True
        Session("giELAllowUpdate") = True
        Session("giELAllowDelete") = True
        Session("giELReadAllEmpData") = True
        Session("giELAccesTopEval") = True
        Session("giELAllowPrint") = True
        Session("giELAccesBillCol") = True
        Session("giELAllowChange") = True
        Session("giELAllowRemb") = True
        Session("giELAllowMarkPaid") = True
        Session("giELAllowPost") = True
        Session("giELAllowMemo") = True

        Session("gi_ELAllowBilledEdit") = True
        Session("gi_ELAllowPostedEdit") = True
        Session("giELAllowAddNew") = True
        ' Unlike most defaults, date adjustment and posting when the employee is a manager start
        ' as False. With security on, slots 13 and 5 then set them either way.
        Session("giELAllowAdjustDate") = False

        Session("giELPostWhenEmpIsMgr") = False
        Session("gi_ELAllowDescriptionEdit") = True
        Session("gi_ELAllow_RUD_EmpMNGR") = True
        Session("gi_ELShowSubmitoptionswhensubmitingExpense") = True
        Session("gi_ELAllowApproveMyExpenseEntries") = True
        Session("gi_ELAllowApproveOwnTime") = True
        Session("giEL_SkipEmployeeControl") = True

        Session("gi_ELShowMarkup") = True
        Session("gi_ELShowChargeAmount") = True
        Session("gi_ELShowCostAmount") = True
        Session("gi_ELShowCost") = True
        Session("gi_ELShowClassification") = True
        Session("gi_ELShowCustom_1") = True
        Session("gi_ELShowCustom_2") = True
        Session("gi_ELShowCustom_3") = True

        ' Storage is mixed: the ViewState entries are kept only for this page across postbacks,
        ' whereas Session entries are visible to other pages of the session.
        Session("Module_AllowToUse_EL_Only") = True
        ' Allow to use module as view only
        ViewState("gi_AllowToUse_SEL_Only") = True
        ' Allow to use module where employees can edit expenses from other employees
        ViewState("gi_ELEditCurrencyMultiplier") = True
        ' Allow to enter Con rate for every entry
        Session("giEL_ApplyPConEC") = True
        'apply project currencies on entering cost
        Session("giEL_SelfEditingOnly") = False
        ' Allow to use module where employees can only edit their own expenses
        ViewState("giEL_HideIncomeAccount") = False
        ' Show/Hide Income account field
        ViewState("giEL_HideExpenseAccount") = False
        ' Show/Hide Expense account field
        Session("gi_ELAllow_RUD_ProjMgrOnly") = False
        'Allow to read, update or delete expense entries of other employees

        Session("gi_ELShowCustom_4") = True
        Session("gi_ELShowCustom_5") = True
        Session("gi_ELShowCustom_6") = True
        Session("gi_TEAllowMarkExpenseAsXtra") = True
        'Allow User to Mark Expenses as Extra
        Session("giAllowClassificationEL") = True
        'Allow User to see the Classifications in EL

        Session("gi_AllowEditSubmittedEL") = True

        'Set the global securities if the user is not the Supervisor and Security On = TRUE
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then Exit Function

        ' Only users other than SUPERVISOR reach this point; SUPERVISOR keeps the defaults above.
        ' Every slot starts at 1, so any permission missing from the settings string counts as
        ' granted.
        Dim position As Short
        For position = 0 To a_SecurityValue.Length - 1
            a_SecurityValue(position) = CByte("1")
        Next

        ' Fetches the stored settings for area 10 and this user. The parsing below expects
        ' single-character values separated by one delimiter, for example "1|0|1".
        s_SecurityDefault = mdlGProc.gf_GetSecuritySettings(10, UID, Session("cnGlobal"), True, False)
        ' Fills each empty field between two pipes with 1. A single Replace pass cannot fill
        ' neighbouring empties because its matches don't overlap, so it runs three times: "0|||1"
        ' becomes "0|1||1" after the first pass and "0|1|1|1" after the second.
        s_SecurityDefault = s_SecurityDefault.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        ' Steps over every other character so only the value characters are read. For "1|0|1",
        ' positions 0, 2 and 4 give slots 0, 1 and 2 the values 1, 0 and 1.
        For position = 0 To Len(Trim(s_SecurityDefault)) - 1 Step 2
            ' Both steps swallow errors. Once j passes 44 the index is out of range and extra
            ' values are dropped, and a character that CByte cannot convert leaves its slot at 1.
            Try
                a_SecurityValue(j) = CByte("1")
            Catch ex As Exception
            End Try
            ' A digit above 1, such as "2", is stored as 2. The "= 0" tests below treat it as
            ' granted, while the "= 1" tests treat it as denied.
            Try
                a_SecurityValue(j) = CByte(s_SecurityDefault.Substring(position, 1))
            Catch ex As Exception
            End Try
            ' j counts values read, which is half the character position because of the
            ' delimiters.
            j += 1
        Next
        'SET THE indivitual securities.
        If Session("gb_SecurityOn") = True Then

            ' Parsed values only take effect when security is on; otherwise the defaults stand.
            ' Slots 0 to 4 and 6 to 21 can only revoke a default of True, since any nonzero value
            ' leaves the flag unchanged.
            If a_SecurityValue(0) = 0 Then
                'Disallow to use this module
                Session("giAllowToUseEL") = False
            End If

            If a_SecurityValue(1) = 0 Then
                'Disallow to Update Expense Entries
                Session("giELAllowUpdate") = False
            End If

            If a_SecurityValue(2) = 0 Then
                'Disallow to Delete expense entries
                Session("giELAllowDelete") = False
            End If

            If a_SecurityValue(3) = 0 Then
                'Disallow to add new
                Session("giELAllowAddNew") = False
            End If

            'Must Comment To Read All Employee data
            If a_SecurityValue(4) = 0 Then
                'Disallow to read other employees expense entries
                Session("giELReadAllEmpData") = False
            End If

            'Employee is a manager, allow to post.
            If a_SecurityValue(5) = 0 Then
                'Allow To Post Expense Entries when Employee is manager
                Session("giELPostWhenEmpIsMgr") = False
                'THERE ARE DIFFERENT VARIABLES FOR EL1,EL2 FOR ALLOW POSTING
            Else
                ' Any nonzero value in slot 5 allows posting when the employee is a manager,
                ' replacing the False default.
                Session("giELPostWhenEmpIsMgr") = True
            End If

            If a_SecurityValue(6) = 0 Then
                'Allow to Post Expense Entries using EL2
                Session("giELAllowPost") = False
            End If

            If a_SecurityValue(7) = 0 Then
                'Disallow to Access Billed Column
                Session("giELAccesBillCol") = False
            End If

            If a_SecurityValue(8) = 0 Then
                'Disallow to Change Expense Entries
                Session("giELAllowChange") = False
            End If

            If a_SecurityValue(9) = 0 Then
                'Disallow to Access Reimbursable Column
                Session("giELAllowRemb") = False
            End If

            If a_SecurityValue(10) = 0 Then
                'Disallow to Use Employee Paid Checkbox
                Session("giELAllowMarkPaid") = False
            End If

            If a_SecurityValue(12) = 0 Then
                'Disallow to acces the Level/Evaluation Entries
                Session("giELAccesTopEval") = False
            End If

            If a_SecurityValue(13) = 0 Then
                'Disallow to Allow use to adjust Transaction Date in EL
                Session("giELAllowAdjustDate") = False
            Else
                Session("giELAllowAdjustDate") = True
            End If

            ' Slots 14 to 21 follow the same revoke-only pattern, covering billed and posted
            ' edits, memo, print, description edits, gi_ELAllow_RUD_EmpMNGR, submit options and
            ' approving one's own expenses.
            If a_SecurityValue(14) = 0 Then
                Session("gi_ELAllowBilledEdit") = False
            End If
            If a_SecurityValue(15) = 0 Then
                Session("gi_ELAllowPostedEdit") = False
            End If
            If a_SecurityValue(16) = 0 Then
                Session("giELAllowMemo") = False
            End If
            If a_SecurityValue(17) = 0 Then
                Session("giELAllowPrint") = False
            End If
            If a_SecurityValue(18) = 0 Then
                Session("gi_ELAllowDescriptionEdit") = False
            End If
            If a_SecurityValue(19) = 0 Then
                Session("gi_ELAllow_RUD_EmpMNGR") = False
            End If
            If a_SecurityValue(20) = 0 Then
                Session("gi_ELShowSubmitoptionswhensubmitingExpense") = False
            End If
            If a_SecurityValue(21) = 0 Then
                Session("gi_ELAllowApproveMyExpenseEntries") = False
            End If
            ' Approving one's own time has no slot of its own and always mirrors the
            ' approve-my-expense flag.
            Session("gi_ELAllowApproveOwnTime") = Session("gi_ELAllowApproveMyExpenseEntries")


            ' From slot 23 on, each test sets its flag both ways and only the exact value 1
            ' grants. Any other value, including 0 or 2, denies.
            If a_SecurityValue(23) = 1 Then
                Session("gi_ELShowMarkup") = True
            Else
                Session("gi_ELShowMarkup") = False
            End If
            If a_SecurityValue(24) = 1 Then
                Session("gi_ELShowChargeAmount") = True
            Else
                Session("gi_ELShowChargeAmount") = False
            End If
            If a_SecurityValue(25) = 1 Then
                Session("gi_ELShowCostAmount") = True
                ' Assigning a Boolean to the string Value stores the text "True" or "False".
                hdn_gi_ELShowCostAmount.Value = True
            Else
                Session("gi_ELShowCostAmount") = False
                hdn_gi_ELShowCostAmount.Value = False
            End If
            If a_SecurityValue(26) = 1 Then
                Session("gi_ELShowCost") = True
            Else
                Session("gi_ELShowCost") = False
            End If
            If a_SecurityValue(27) = 1 Then
                Session("gi_ELShowClassification") = True
            Else
                Session("gi_ELShowClassification") = False
            End If
            If a_SecurityValue(28) = 1 Then
                Session("gi_ELShowCustom_1") = True
            Else
                Session("gi_ELShowCustom_1") = False
            End If
            If a_SecurityValue(29) = 1 Then
                Session("gi_ELShowCustom_2") = True
            Else
                Session("gi_ELShowCustom_2") = False
            End If
            If a_SecurityValue(30) = 1 Then
                Session("gi_ELShowCustom_3") = True
            Else
                Session("gi_ELShowCustom_3") = False
            End If
            If a_SecurityValue(31) = 1 Then
                Session("Module_AllowToUse_EL_Only") = True
            Else
                Session("Module_AllowToUse_EL_Only") = False
            End If
            If a_SecurityValue(32) = 1 Then
                Session("Module_AllowToUse_SEL_Only") = True
            Else
                Session("Module_AllowToUse_SEL_Only") = False
            End If

            ' Slots 33, 36 and 37 write to ViewState, so those results exist only for this page
            ' and its postbacks.
            If a_SecurityValue(33) = 1 Then
                ViewState("gi_ELEditCurrencyMultiplier") = True
            Else
                ViewState("gi_ELEditCurrencyMultiplier") = False
            End If
            If a_SecurityValue(34) = 1 Then
                Session("giEL_ApplyPConEC") = True
            Else
                Session("giEL_ApplyPConEC") = False
            End If
            If a_SecurityValue(35) = 1 Then
                Session("giEL_SelfEditingOnly") = True
            Else
                Session("giEL_SelfEditingOnly") = False
            End If
            If a_SecurityValue(36) = 1 Then
                ViewState("giEL_HideIncomeAccount") = True
            Else
                ViewState("giEL_HideIncomeAccount") = False
            End If
            If a_SecurityValue(37) = 1 Then
                ViewState("giEL_HideExpenseAccount") = True
            Else
                ViewState("giEL_HideExpenseAccount") = False
            End If
            If a_SecurityValue(38) = 1 Then
                Session("gi_ELAllow_RUD_ProjMgrOnly") = True
            Else
                Session("gi_ELAllow_RUD_ProjMgrOnly") = False
            End If
            If a_SecurityValue(39) = 1 Then
                Session("gi_ELShowCustom_4") = True
            Else
                Session("gi_ELShowCustom_4") = False
            End If
            If a_SecurityValue(40) = 1 Then
                Session("gi_ELShowCustom_5") = True
            Else
                Session("gi_ELShowCustom_5") = False
            End If
            If a_SecurityValue(41) = 1 Then
                Session("gi_ELShowCustom_6") = True
            Else
                Session("gi_ELShowCustom_6") = False
            End If
            If a_SecurityValue(42) = 1 Then
                Session("gi_TEAllowMarkExpenseAsXtra") = True
            Else
                Session("gi_TEAllowMarkExpenseAsXtra") = False
            End If
            ' For the BAS and LITE product flavors, employee control is always skipped and slot 22
            ' is ignored. For other flavors, any nonzero value in slot 22 skips it.
            If Session("gs_ProdFlavor") = "BAS" OrElse Session("gs_ProdFlavor") = "LITE" Then
                Session("giEL_SkipEmployeeControl") = True
            Else
                If a_SecurityValue(22) <> 0 Then
                    Session("giEL_SkipEmployeeControl") = True
                Else
                    Session("giEL_SkipEmployeeControl") = False
                End If
            End If

            ' Slots 43 and 44 return to revoke-only tests, where a nonzero value keeps the default
            ' True.
            If a_SecurityValue(43) = 0 Then
                'Allow User to see the Classifications in EL
                Session("giAllowClassificationEL") = False
            End If

            If a_SecurityValue(44) = 0 Then
                'Disallow to Edit Expense Entries
                Session("gi_AllowEditSubmittedEL") = False
            End If

            'Do not allow user in this page
            If Session("giAllowToUseEL") = False Then
                ' Response.End stops the request here, so later page processing does not run for a
                ' user denied the module.
                Response.Write(gs_SecurityPermissionMessage)
                Response.End()
            End If
        End If

    End Function

    ''' <summary>
    ''' Applies the flags set by fp_GetExpenseLogUserSecurity to the page's controls, so it must run
    ''' after that method. With security on, most controls are set explicitly in both directions.
    ''' With security off, only three controls are enabled and the rest keep their current state.
    ''' </summary>
    Private Sub fp_SetSecurity()
        Dim l_EmpName As String

        ' The Find link uses the main-level flag MainSecurity_Find rather than an expense-log
        ' flag.
        If Session("gb_SecurityOn") = True Then
            'Disable/Eneable Find link button
            If Session("MainSecurity_Find") = False Then
                lnkFind.Enabled = False
            Else
                lnkFind.Enabled = True
            End If
            'Disable/Eneable Delete link button
            If Session("giELAllowDelete") = False Then
                lnkDelete.Enabled = False
            Else
                lnkDelete.Enabled = True
            End If
            'Disable/Eneable Post Checkbox
            If cmbViewBy.SelectedIndex = 0 Or cmbViewBy.SelectedIndex = 2 Then
                ' The name used in the approval test comes from the field for the current view
                ' mode: txtEmpProj for indexes 0 and 2, txtEmpProj2 for index 1. The test
                ' therefore needs cmbViewBy at index 0, 1 or 2, the only ones that assign
                ' l_EmpName.
                l_EmpName = txtEmpProj.Text
            ElseIf cmbViewBy.SelectedIndex = 1 Then
                l_EmpName = txtEmpProj2.Text
            End If
            ' Approval is blocked when posting is denied, or when the logged-in user ID matches
            ' that name case-insensitively and approving one's own entries is denied. VB's Or does
            ' not short-circuit, so the name comparison runs even when posting is already denied.
            If Session("giELAllowPost") = False Or _
              (Session("gs_UserID").ToUpper = l_EmpName.ToUpper And Session("gi_ELAllowApproveMyExpenseEntries") = False) Then
                chkApproved.Enabled = False
                lnkApprove.Enabled = False
            ElseIf Session("giELAllowPost") = True Then
                chkApproved.Enabled = True
                lnkApprove.Enabled = True
            Else
                chkApproved.Enabled = False
                lnkApprove.Enabled = False
            End If
            'Disable/Eneable Billable checkbox
            If Session("giELAccesBillCol") = False Then
                chkBillable.Enabled = False
            Else
                chkBillable.Enabled = True
            End If
            'Disable/Eneable Print link button
            If Session("giELAllowPrint") = False Then
                ' Removing the onclick attributes stops client-side print script from firing on
                ' lnkPrint and lnkPrintEL2. The Else branch re-enables lnkPrint but does not
                ' restore the attributes.
                lnkPrint.Enabled = False
                lnkPrint.Attributes.Remove("onclick")
                lnkPrintEL2.Attributes.Remove("onclick")
            Else
                lnkPrint.Enabled = True
            End If
            'Disable/Eneable Memo Textbox
            If Session("giELAllowMemo") = False Then
                txtELMemo.Enabled = False
            Else
                txtELMemo.Enabled = True
            End If
            'Disable/Eneable New link button
            If Session("giELAllowAddNew") = False Then
                lnkNew.Enabled = False
            Else
                lnkNew.Enabled = True
            End If
            'Disable/Eneable Reimbursable checkbox
            If Session("giELAllowRemb") = False Then
                chkReimb.Enabled = False
            Else
                chkReimb.Enabled = True
            End If
            'Disable/Eneable Paid checkbox
            If Session("giELAllowMarkPaid") = False Then
                chkPaid.Enabled = False
            Else
                chkPaid.Enabled = True
            End If
            'Disable/Eneable Description Textbox
            If Session("gi_ELAllowDescriptionEdit") = False Then
                txtELDescription.ReadOnly = True
            Else
                txtELDescription.ReadOnly = False
            End If
            'Hide/Show markup text field
            If Session("gi_ELShowMarkup") = False Then
                lblmu.Visible = False
                ' Text boxes are hidden with CSS display and visibility rather than Visible =
                ' False, so they are still rendered into the page. Labels are simply not rendered.
                txtMU.Style.Add("display", "none")
                txtMU.Style.Add("visibility", "hidden")
            Else
                lblmu.Visible = True
                txtMU.Style.Add("display", "block")
                txtMU.Style.Add("visibility", "visible")
            End If
            'Hide/Show ChargeAmount and Foreign Amount text field
            If Session("gi_ELShowChargeAmount") = False Then
                lblchgAmt.Visible = False
                lblForeignAmount.Visible = False

                txtchgAmt.Style.Add("display", "none")
                txtchgAmt.Style.Add("visibility", "hidden")
                txtForeignAmount.Style.Add("display", "none")
                txtForeignAmount.Style.Add("visibility", "hidden")

                ' Columns 9 and 10 are addressed by fixed position, so reordering gridEL's columns
                ' would hide or show different ones. The foreign-amount column is found by its
                ' bound field name instead.
                gridEL.Columns(10).Visible = False
                gridEL.Columns(GetDataGridBoundColumnIndexByName(gridEL, "ForeignAmount")).Visible = False
            Else
                lblchgAmt.Visible = True
                txtchgAmt.Style.Add("display", "block")
                txtchgAmt.Style.Add("visibility", "visible")
                ' The foreign-amount label and text box reappear only when
                ' ViewState("ShowForeignAmount") is True. The ForeignAmount grid column, however,
                ' is shown whenever charge amounts are allowed.
                If ViewState("ShowForeignAmount") = True Then
                    lblForeignAmount.Visible = True
                    txtForeignAmount.Style.Add("display", "block")
                    txtForeignAmount.Style.Add("visibility", "visible")
                End If

                gridEL.Columns(10).Visible = True
                gridEL.Columns(GetDataGridBoundColumnIndexByName(gridEL, "ForeignAmount")).Visible = True
            End If
            'Hide/Show Cost and Foreign cost text fields
            If Session("gi_ELShowCost") = False Then
                ' Hiding cost hides the foreign-cost text box too, and grid column 9.
                gridEL.Columns(9).Visible = False

                lblCost.Visible = False
                txtCost.Style.Add("display", "none")
                txtCost.Style.Add("visibility", "hidden")
                txtForeignCost.Style.Add("display", "none")
                txtForeignCost.Style.Add("visibility", "hidden")
            Else
                gridEL.Columns(9).Visible = True

                lblCost.Visible = True
                txtCost.Style.Add("display", "block")
                txtCost.Style.Add("visibility", "visible")
                txtForeignCost.Style.Add("display", "block")
                txtForeignCost.Style.Add("visibility", "visible")
            End If
            'Hide/Show Classification textbox and drop down button
            If Session("gi_ELShowClassification") = False Then
                ' Two flags govern classification. gi_ELShowClassification shows or hides the
                ' whole field, while giAllowClassificationEL below makes it read-only and hides
                ' the image through SetVisibilityCssStyle.
                txtClassification.Style.Add("display", "none")
                txtClassification.Style.Add("visibility", "hidden")
                lblClassification.Style.Add("display", "none")
                lstClassification.Style.Add("display", "none")
            Else
                txtClassification.Style.Add("display", "block")
                txtClassification.Style.Add("visibility", "visible")
                lblClassification.Style.Add("display", "block")
                lstClassification.Style.Add("display", "block")
            End If
            'Allow user to see the Classifications in EL
            If Session("giAllowClassificationEL") = False Then
                txtClassification.ReadOnly = True
                SetVisibilityCssStyle(lstClassification, False)
            Else
                txtClassification.ReadOnly = False
                SetVisibilityCssStyle(lstClassification, True)
            End If
            'Hide/Show Custom fields Checkbox,Label and textbox
            If Session("gi_ELShowCustom_1") = False Then
                TxtCstm1.Visible = False
                LblExpnsOthr1.Visible = False
            Else
                ' A custom field shows only when both the permission and the user's preference in
                ' ViewState allow it. A missing preference converts from Nothing to False and
                ' hides the field, so preferences must be in ViewState before this runs.
                TxtCstm1.Visible = ViewState("ShowCustomEL_1_UserPref")
                LblExpnsOthr1.Visible = ViewState("ShowCustomEL_1_UserPref")
            End If

            If Session("gi_ELShowCustom_2") = False Then
                TxtCstm2.Visible = False
                LblExpnsOthr2.Visible = False
            Else
                TxtCstm2.Visible = ViewState("ShowCustomEL_2_UserPref")
                LblExpnsOthr2.Visible = ViewState("ShowCustomEL_2_UserPref")
            End If

            If Session("gi_ELShowCustom_3") = False Then
                TxtCstm3.Visible = False
                LblExpnsOthr3.Visible = False
            Else
                TxtCstm3.Visible = ViewState("ShowCustomEL_3_UserPref")
                LblExpnsOthr3.Visible = ViewState("ShowCustomEL_3_UserPref")
            End If

            If Session("gi_ELShowCustom_4") = False Then
                TxtCstm4.Visible = False
                LblExpnsOthr4.Visible = False
            Else
                TxtCstm4.Visible = ViewState("ShowCustomEL_4_UserPref")
                LblExpnsOthr4.Visible = ViewState("ShowCustomEL_4_UserPref")
            End If

            If Session("gi_ELShowCustom_5") = False Then
                TxtCstm5.Visible = False
                LblExpnsOthr5.Visible = False
            Else
                TxtCstm5.Visible = ViewState("ShowCustomEL_5_UserPref")
                LblExpnsOthr5.Visible = ViewState("ShowCustomEL_5_UserPref")
            End If

            If Session("gi_ELShowCustom_6") = False Then
                TxtCstm6.Visible = False
                LblExpnsOthr6.Visible = False
            Else
                TxtCstm6.Visible = ViewState("ShowCustomEL_6_UserPref")
                LblExpnsOthr6.Visible = ViewState("ShowCustomEL_6_UserPref")
            End If
            'Disable/Eneable Multicurrency Multiplier
            If ViewState("gi_ELEditCurrencyMultiplier") = False Then
                ' The flag is read from ViewState, so it is only present on this page after
                ' fp_GetExpenseLogUserSecurity has set it.
                txtCurrencyMultiplier.ReadOnly = True
            Else
                txtCurrencyMultiplier.ReadOnly = False
            End If

            ' Hide/Show Income Accounts
            If ViewState("giEL_HideIncomeAccount") = True Then
                ' The income and expense account flags are hide flags, so True hides the field,
                ' the reverse of the show flags above.
                txtIncomeAccount.Style.Add("display", "none")
                txtIncomeAccount.Style.Add("visibility", "hidden")
                lblIncomeAcount.Style.Add("display", "none")
                lstIncomeAccount.Style.Add("display", "none")
            Else
                txtIncomeAccount.Style.Add("display", "block")
                txtIncomeAccount.Style.Add("visibility", "visible")
                lblIncomeAcount.Style.Add("display", "block")
                lstIncomeAccount.Style.Add("display", "block")
            End If

            ' Marking an expense as extra uses a TE-prefixed flag, which the loader sets from slot
            ' 42.
            If Session("gi_TEAllowMarkExpenseAsXtra") = False Then
                chkELXtra.Enabled = False
            Else
                chkELXtra.Enabled = True
            End If

            ' Show/Hide Expense Accounts
            If ViewState("giEL_HideExpenseAccount") = True Then
                txtExpenseAccount.Style.Add("display", "none")
                txtExpenseAccount.Style.Add("visibility", "hidden")
                lblExpenseAccount.Style.Add("display", "none")
                lstExpenseAccount.Style.Add("display", "none")
            Else
                txtExpenseAccount.Style.Add("display", "block")
                txtExpenseAccount.Style.Add("visibility", "visible")
                lblExpenseAccount.Style.Add("display", "block")
                lstExpenseAccount.Style.Add("display", "block")
            End If
            'Disable/Enable LinkButton Change
            If Session("giELAllowChange") = False Then
                lnkChange.Enabled = False
            Else
                lnkChange.Enabled = True
            End If

        Else
            'Enable all print options
            lnkPrint.Enabled = True
            ' With security off, only print, submit and the approval check box are enabled here.
            ' Every other control keeps the state its markup or earlier code gave it.
            lnkSubmit.Enabled = True
            chkApproved.Enabled = True
        End If

    End Sub

#End Region

End Class
